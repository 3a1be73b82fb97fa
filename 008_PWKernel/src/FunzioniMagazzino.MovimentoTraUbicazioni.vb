' Records stock movements between warehouse locations and keeps the per-location stock rows in
' step with them. MovimentoTraUbicazioni opens a write connection with a transaction and a
' separate read connection, loads the two transfer reasons, and calls the overload that does the
' work. The overload resolves the locations, the product, its quality-control parameters and the
' lot stock, using hashtables the caller can reuse across a batch. It then writes an unload
' movement at the origin and a load movement at the destination through
' InserisciMovimentoUbicazioni, and links the two rows. Every step runs inside the caller's
' transaction, so one failure rolls back the whole transfer.
Imports System.Web

Partial Public Class FunzioniMagazzino

#Region "Ubicazione"
    ''' <summary>
    ''' Inserts one row into dt_maga_ubi_mov and applies its quantity to the matching location stock
    ''' row. Returns the new row's key, or -1 after logging any error. Callers treat any value &lt;=
    ''' 0 as failure. DBdata/DBdataTran carry the write. DBMovUbi is a second connection, outside
    ''' the transaction, used only to read warehouse data on the "+" path. ObjGiacenzaOrigine is the
    ''' stock row the goods came from, and only the "+" branch reads it.
    ''' </summary>
    Public Function InserisciMovimentoUbicazioni(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Magazzino As String, ByVal Ubicazione As String, ByVal Prodotto As String, ByVal ChiaveLotto As Integer, ByVal ChiaveTestataLotto As Integer, ByVal Quantita As Decimal, ByVal Segno As String, ByVal Causale As String, ByVal Data As Integer, ByVal ChiaveOrigine As Integer, ByVal ChiaveRigaOrigine As Integer, ByVal ChiaveMovMaga As Integer, Optional ByVal ChiaveMovimentoCollegato As Integer = 0, Optional ByVal ObjGiacenzaOrigine As GiacenzaUbicazione = Nothing) As Integer
        Dim tmpCmd As Odbc.OdbcCommand
        Dim DBMovUbi As New Odbc.OdbcConnection
        Try
            ' This connection is opened here for every call and closed before returning, or in
            ' Finally on the error path.
            DBMovUbi.ConnectionString = Login.DBAziendaString
            DBMovUbi.Open()

            '-- insert dt_maga_ubi_mov
            Dim StrSql As String = "INSERT INTO dt_maga_ubi_mov (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,"
            StrSql += "CHIAVE,MAGAZZINO,UBICAZIONE,PRODOTTO,CHIAVELOTTO,CHIAVETESTATALOTTO,QUANTITA,"
            StrSql += "SEGNO,CAUSALE,DATA,CHIAVEORIGINE,CHIAVERIGAORIGINE,CHIAVEMOVMAGA,CHIAVEMOVIMENTOCOLLEGATO,UTENTECREAZIONE)"
            ' INUSE is written as 0 and PRGINUSE as empty. The ODBC "?" markers are positional, so
            ' the four parameters added below must keep this order: session, user, program,
            ' creating user.
            StrSql += " VALUES(0,?,'',"
            StrSql += "CURRENT_TIMESTAMP,?,?,"
            StrSql += "'" & Utility.ValidateString(Login.Azienda, TelnoVan.TelnoVan.MatchType.SqlString) & "','',"
            ' The key is computed inside the INSERT as the current maximum plus one. On an empty
            ' table COALESCE yields 1.
            StrSql += "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_maga_ubi_mov AS NEWK),"
            StrSql += "'" & Utility.ValidateString(Magazzino, TelnoVan.TelnoVan.MatchType.SqlString) & "',"
            StrSql += "'" & Utility.ValidateString(Ubicazione, TelnoVan.TelnoVan.MatchType.SqlString) & "',"
            StrSql += "'" & Utility.ValidateString(Prodotto, TelnoVan.TelnoVan.MatchType.SqlString) & "',"
            StrSql += ChiaveLotto & ","
            StrSql += ChiaveTestataLotto & ","
            ' Rounds to 6 decimals and turns a comma decimal separator into a dot, so the SQL
            ' literal is valid under a culture such as Italian. For example, 1,2345678 becomes
            ' 1.234568.
            StrSql += Math.Round(Quantita, 6).ToString.Replace(",", ".") & ","
            StrSql += "'" & Utility.ValidateString(Segno, TelnoVan.TelnoVan.MatchType.SqlString) & "',"
            StrSql += "'" & Utility.ValidateString(Causale, TelnoVan.TelnoVan.MatchType.SqlString) & "',"
            StrSql += Data & ","
            StrSql += ChiaveOrigine & ","
            StrSql += ChiaveRigaOrigine & ","
            StrSql += ChiaveMovMaga & ","
            StrSql += ChiaveMovimentoCollegato & ","

            StrSql += "?)"

            tmpCmd = New Odbc.OdbcCommand(StrSql, DBdata, DBdataTran)
            tmpCmd.Parameters.AddWithValue("@UserInUse", Login.SessionID & "")
            tmpCmd.Parameters.AddWithValue("@PwUtente", Login.Utente & "")
            tmpCmd.Parameters.AddWithValue("@PwProgramma", Login.ApplicazioneDelTab & "")
            tmpCmd.Parameters.AddWithValue("@UtenteCreazione", Login.Utente & "")
            ' Anything other than exactly one inserted row is treated as a failure.
            If tmpCmd.ExecuteNonQuery() <> 1 Then Throw New Exception("er_InserisciMovimentoUbicazioni")

            Dim KMov As Integer = 0
            ' Reads back the highest key written by this session's USERINUSE value, which is taken
            ' as the key of the row just inserted. If nothing comes back, KMov stays 0.
            StrSql = "SELECT MAX(CHIAVE) FROM dt_maga_ubi_mov WHERE USERINUSE=?"
            tmpCmd = New Odbc.OdbcCommand(StrSql, DBdata, DBdataTran)
            tmpCmd.Parameters.AddWithValue("@UserInUse", Login.SessionID & "")
            Dim tmpRs As String = tmpCmd.ExecuteScalar & ""
            If tmpRs <> "" Then KMov = Integer.Parse(tmpRs)

            '-- aggiorna dt_maga_ubi_giac
            Dim ObjGiacenzaDestinazione As GiacenzaUbicazione
            ' The stock row is read before it is updated, so the date logic below compares against
            ' the values held before this movement.
            ObjGiacenzaDestinazione = RecuperaGiacenzaUbicazione(DBdata, DBdataTran, Magazzino, Ubicazione, Prodotto, ChiaveLotto)
            ' Only "+" and "-" touch the stock. With any other sign, the movement row is still
            ' inserted and its key is returned.
            If Segno = "+" Then
                Dim ObjMagazzino As FunzioniMagazzino.Magazzino = RecuperaInformazioniMazzino(DBMovUbi, Magazzino)
                ' A blank warehouse code means the warehouse was not found, and the whole movement
                ' is aborted.
                If (ObjMagazzino.Codice & "").Trim = "" Then Throw New Exception("er_RecuperaInformazioniMazzino_" & Magazzino)

                Dim DataUltimaMovimentazioneIngresso As Integer = 0
                ' On the warehouse's default receiving location, the incoming stock takes the
                ' origin's last-entry date when that date is valid, and otherwise the movement
                ' date. If the destination already holds stock, the later of the two dates is
                ' kept. For example, an origin date of 120 against a destination date of 150 keeps
                ' 150.
                If Ubicazione = ObjMagazzino.UbicazioneDefaultRicezione Then
                    If ObjGiacenzaDestinazione.Quantita <= Decimal.Zero Then
                        If Utility.IsDate(ObjGiacenzaOrigine.DataUltimaMovimentazioneIngresso) = True Then
                            DataUltimaMovimentazioneIngresso = ObjGiacenzaOrigine.DataUltimaMovimentazioneIngresso
                        Else
                            DataUltimaMovimentazioneIngresso = Data
                        End If
                    Else
                        If Utility.IsDate(ObjGiacenzaOrigine.DataUltimaMovimentazioneIngresso) = True Then
                            DataUltimaMovimentazioneIngresso = Math.Max(ObjGiacenzaOrigine.DataUltimaMovimentazioneIngresso, ObjGiacenzaDestinazione.DataUltimaMovimentazioneIngresso)
                        Else
                            DataUltimaMovimentazioneIngresso = Math.Max(Data, ObjGiacenzaDestinazione.DataUltimaMovimentazioneIngresso)
                        End If
                    End If
                Else
                    ' If neither stock row exists yet (Chiave <= 0), the movement date is used.
                    If ObjGiacenzaDestinazione.Chiave <= 0 AndAlso ObjGiacenzaOrigine.Chiave <= 0 Then
                        DataUltimaMovimentazioneIngresso = Data
                    Else
                        ' If only the destination row is missing, the origin's last-entry date is
                        ' carried over as it stands, without checking that it is valid.
                        If ObjGiacenzaDestinazione.Chiave <= 0 Then
                            DataUltimaMovimentazioneIngresso = ObjGiacenzaOrigine.DataUltimaMovimentazioneIngresso
                        Else
                            If ObjGiacenzaDestinazione.Quantita <= Decimal.Zero Then
                                If Utility.IsDate(ObjGiacenzaOrigine.DataUltimaMovimentazioneIngresso) = True Then
                                    DataUltimaMovimentazioneIngresso = ObjGiacenzaOrigine.DataUltimaMovimentazioneIngresso
                                Else
                                    DataUltimaMovimentazioneIngresso = Data
                                End If
                            Else
                                ' When both rows hold stock, an invalid date on either side is
                                ' first replaced by Data. The earlier date then wins. For example,
                                ' a destination date of 150 and an invalid origin date with Data
                                ' 200 gives min(150, 200) = 150. This writes into the
                                ' ObjGiacenzaOrigine object received.
                                If Utility.IsDate(ObjGiacenzaOrigine.DataUltimaMovimentazioneIngresso) = False Then ObjGiacenzaOrigine.DataUltimaMovimentazioneIngresso = Data
                                If Utility.IsDate(ObjGiacenzaDestinazione.DataUltimaMovimentazioneIngresso) = False Then ObjGiacenzaDestinazione.DataUltimaMovimentazioneIngresso = Data
                                DataUltimaMovimentazioneIngresso = Math.Min(ObjGiacenzaDestinazione.DataUltimaMovimentazioneIngresso, ObjGiacenzaOrigine.DataUltimaMovimentazioneIngresso)
                            End If
                        End If
                    End If
                End If

                '-- non passare il tipo lotto che faccio la insert
                If AggiornaGiacenzaUbicazione(DBdata, DBdataTran, Magazzino, Ubicazione, Prodotto, ChiaveLotto, ChiaveTestataLotto, Quantita, DataUltimaMovimentazioneIngresso, 0) = False Then Throw New Exception("er_AggiornaGiacenzaUbicazione_" & Ubicazione & "_" & Prodotto)
            ElseIf Segno = "-" Then
                ' The exit date is passed only when this movement is newer than the stored exit
                ' date. Otherwise 0 is passed.
                Dim DataUltimaMovimentazioneUscita As Integer = 0
                ' The quantity is passed negated so that the same update routine subtracts stock.
                ' A value of 0 is passed as the entry date.
                If Data > ObjGiacenzaDestinazione.DataUltimaMovimentazioneUscita Then DataUltimaMovimentazioneUscita = Data

                '-- non passare il tipo lotto che faccio la insert
                If AggiornaGiacenzaUbicazione(DBdata, DBdataTran, Magazzino, Ubicazione, Prodotto, ChiaveLotto, ChiaveTestataLotto, -Quantita, 0, DataUltimaMovimentazioneUscita) = False Then Throw New Exception("er_AggiornaGiacenzaUbicazione_" & Ubicazione & "_" & Prodotto)
            End If

            ' The read connection is closed explicitly on success. Finally covers the exception
            ' path.
            DBMovUbi.Close()

            Return KMov
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Exceptions are logged and not rethrown. The caller sees only the -1 and must roll
            ' back its own transaction.
            Return -1
        Finally
            If DBMovUbi.State <> ConnectionState.Closed Then DBMovUbi.Close()
        End Try
    End Function

    ''' <summary>
    ''' Standalone entry point for a single transfer. It owns both connections and the transaction,
    ''' and returns True only after a commit.
    ''' </summary>
    Public Function MovimentoTraUbicazioni(ByVal ChiaveTestataLotto As Integer, ByVal CodiceProdotto As String, ByVal Quantita As Decimal, ByVal MagazzinoOrigine As String, ByVal MagazzinoDestinazione As String, ByVal UbicazioneOrigine As String, ByVal UbicazioneDestinazione As String, ByVal Data As Integer, ByVal ChiaveOrigine As Integer, ByVal ChiaveRigaOrigine As Integer) As Boolean
        Dim tmpDbMovimenti As New Odbc.OdbcConnection
        Dim tmpTranMovimenti As Odbc.OdbcTransaction = Nothing
        Dim DBDataRead As New Odbc.OdbcConnection

        Try
            tmpDbMovimenti.ConnectionString = Login.DBAziendaString
            tmpDbMovimenti.Open()
            ' Writes go through this transaction. Lookups use the separate DBDataRead connection,
            ' which does not take part in the transaction.
            tmpTranMovimenti = tmpDbMovimenti.BeginTransaction
            DBDataRead.ConnectionString = Login.DBAziendaString
            DBDataRead.Open()

            '-- recupera causali
            Dim ObjCausaleScarico As CausaliMovimentoMagazzino = RecuperaCausaleMovimentoDaComportamentoCausale(DBDataRead, ComportamentoCausale.TrasferimentoMagaScarico)
            If (ObjCausaleScarico.Codice & "").Trim = "" Then Throw New Exception("er_RecuperaCausaleMovimentoDaComportamentoCausale_" & ComportamentoCausale.TrasferimentoMagaScarico)
            Dim ObjCausaleCarico As CausaliMovimentoMagazzino = RecuperaCausaleMovimentoDaComportamentoCausale(DBDataRead, ComportamentoCausale.TrasferimentoMagaCarico)
            If (ObjCausaleCarico.Codice & "").Trim = "" Then Throw New Exception("er_RecuperaCausaleMovimentoDaComportamentoCausale_" & ComportamentoCausale.TrasferimentoMagaCarico)

            ' The caches start empty here, so they only deduplicate lookups within this single
            ' call. Batch callers can pass shared tables to the overload directly.
            Dim HashObjUbi As New Hashtable
            Dim HashObjProd As New Hashtable
            Dim HashObjCoQu As New Hashtable
            Dim HashGiacLotMag As New Hashtable

            '-- movimento
            If MovimentoTraUbicazioni(DBDataRead, tmpDbMovimenti, tmpTranMovimenti, ChiaveTestataLotto, CodiceProdotto, Quantita, MagazzinoOrigine, MagazzinoDestinazione, UbicazioneOrigine, UbicazioneDestinazione, Data, ChiaveOrigine, ChiaveRigaOrigine, ObjCausaleScarico, ObjCausaleCarico, HashObjUbi, HashObjProd, HashObjCoQu, HashGiacLotMag) = False Then Throw New Exception("er_MovimentoTraUbicazioni_" & ChiaveTestataLotto)

            tmpTranMovimenti.Commit()

            tmpDbMovimenti.Close()
            DBDataRead.Close()

            Return True
        Catch ex As Exception
            ' Rollback runs only if the transaction was started, since a failure in Open leaves
            ' tmpTranMovimenti as Nothing.
            If tmpTranMovimenti IsNot Nothing Then tmpTranMovimenti.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If tmpDbMovimenti.State <> ConnectionState.Closed Then tmpDbMovimenti.Close()
            If DBDataRead.State <> ConnectionState.Closed Then DBDataRead.Close()
        End Try
    End Function

    ''' <summary>
    ''' Performs the transfer inside the caller's transaction and returns False after logging any
    ''' error. Nothing is written when both location codes are empty or when they are equal, even if
    ''' the two warehouses differ. In those cases the function still returns True. Either location
    ''' may be empty, and then only the other side's movement is written. The four hashtables are
    ''' filled as lookups happen, so repeated calls with the same tables skip those reads.
    ''' </summary>
    Public Function MovimentoTraUbicazioni(ByRef dbDataRead As Odbc.OdbcConnection, ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveTestataLotto As Integer, ByVal CodiceProdotto As String, ByVal Quantita As Decimal, ByVal MagazzinoOrigine As String, ByVal MagazzinoDestinazione As String, ByVal UbicazioneOrigine As String, ByVal UbicazioneDestinazione As String, ByVal Data As Integer, ByVal ChiaveOrigine As Integer, ByVal ChiaveRigaOrigine As Integer, ByVal ObjCausaleScarico As CausaliMovimentoMagazzino, ByVal ObjCausaleCarico As CausaliMovimentoMagazzino, ByRef HashObjUbi As Hashtable, ByRef HashObjProd As Hashtable, ByRef HashObjCoQu As Hashtable, ByRef HashGiacLotMag As Hashtable) As Boolean
        Try
            ' The quality-control helper shares the same Login, and so the same company database
            ' and session.
            Dim ObjCtrlQlt As New FunzioniControlloQualita(Login)

            '-- se almeno una delle due ubicazioni e' valorizzata
            If UbicazioneOrigine <> "" OrElse UbicazioneDestinazione <> "" Then
                '-- se le due ubicazioni sono valorizzate ma diverse
                If UbicazioneOrigine <> UbicazioneDestinazione Then
                    '-- recupera oggetto ubicazione origine
                    Dim ObjUbicazioneOrigine As New Ubicazione
                    ' Unknown location codes throw, rather than writing a movement against a
                    ' missing location. Found objects are cached by their code exactly as passed.
                    If UbicazioneOrigine <> "" Then
                        If HashObjUbi.ContainsKey(UbicazioneOrigine) = True Then
                            ObjUbicazioneOrigine = HashObjUbi(UbicazioneOrigine)
                        Else
                            ObjUbicazioneOrigine = RecuperaUbicazione(dbDataRead, UbicazioneOrigine)
                            If (ObjUbicazioneOrigine.Codice & "").Trim = "" Then Throw New Exception("er_RecuperaUbicazione_" & UbicazioneOrigine)
                            HashObjUbi.Add(UbicazioneOrigine, ObjUbicazioneOrigine)
                        End If
                    End If

                    '-- recupera oggetto ubicazione destinazione
                    Dim ObjUbicazioneDestinazione As New Ubicazione
                    If UbicazioneDestinazione <> "" Then
                        If HashObjUbi.ContainsKey(UbicazioneDestinazione) = True Then
                            ObjUbicazioneDestinazione = HashObjUbi(UbicazioneDestinazione)
                        Else
                            ObjUbicazioneDestinazione = RecuperaUbicazione(dbDataRead, UbicazioneDestinazione)
                            If (ObjUbicazioneDestinazione.Codice & "").Trim = "" Then Throw New Exception("er_RecuperaUbicazione_" & UbicazioneDestinazione)
                            HashObjUbi.Add(UbicazioneDestinazione, ObjUbicazioneDestinazione)
                        End If
                    End If

                    '-- trova/inserisce giacenza lotto per movimento di uscita
                    Dim KGiacenzaLottoOrigine As FunzioniControlloQualita.GiacenzaLotto = Nothing
                    Dim KGiacenzaLottoDestinazione As Integer = 0

                    '-- recupera prodotto dati da gestire (dal codice)
                    Dim ObjFunProdotti As New FunzioniProdotti(Login)
                    Dim ObjProdotto As New FunzioniProdotti.Prodotto
                    ' The product is cached by the code as passed, while its quality-control
                    ' parameters are cached by the trimmed code read from the product.
                    If HashObjProd.ContainsKey(CodiceProdotto) = True Then
                        ObjProdotto = HashObjProd(CodiceProdotto)
                    Else
                        ObjProdotto = ObjFunProdotti.PrelevaProdotto(dbDataRead, CodiceProdotto, False, False)
                        If (ObjProdotto.Codice & "").Trim = "" Then Throw New Exception("er_PrelevaProdotto_" & CodiceProdotto)
                        HashObjProd.Add(CodiceProdotto, ObjProdotto)
                    End If

                    Dim ObjParamProdotto As FunzioniProdotti.ParametriControlloQualita
                    If HashObjCoQu.ContainsKey(ObjProdotto.Codice.Trim) = True Then
                        ObjParamProdotto = HashObjCoQu(ObjProdotto.Codice.Trim)
                    Else
                        ObjParamProdotto = ObjFunProdotti.RecuperaParametriControlloQualitaDaCodiceProdotto(dbDataRead, ObjProdotto.Codice.Trim)
                        HashObjCoQu.Add(ObjProdotto.Codice.Trim, ObjParamProdotto)
                    End If

                    '-- solo i prodotti in tracciabilita totale o parziale gestiscono anche i lotti
                    If ObjParamProdotto.Tracciabilita Then
                        '-- recupera testata lotto fittizio
                        If ChiaveTestataLotto = 0 Then
                            Dim ObjTestataLotto As FunzioniControlloQualita.TestataLotto = ObjCtrlQlt.RecuperaTestataLottoDaLottoEsterno(DBdata, DBdataTran, CodiceProdotto, FunzioniControlloQualita.TipoLotto.Fittizio, "", "")

                            '-- se non esiste lotto fittizio lo inserisce
                            If ObjTestataLotto.Chiave > 0 Then
                                ChiaveTestataLotto = ObjTestataLotto.Chiave
                            Else
                                ChiaveTestataLotto = ObjCtrlQlt.InserisciTestataLotto(DBdata, DBdataTran, FunzioniControlloQualita.TipoLotto.Fittizio, "", "", ObjProdotto.Codice, MagazzinoOrigine, Data, 0, Decimal.Zero, FunzioniControlloQualita.TipoRiferimentoOrigineLotto.Nessuno, 0, 0, "")
                                If ChiaveTestataLotto <= 0 Then Throw New Exception("er_InserisciTestataLotto_Fittizio_" & ObjProdotto.Codice & "_" & MagazzinoOrigine)
                            End If
                        End If

                        '-- trova/crea giacenza lotto origine
                        If HashGiacLotMag.ContainsKey(ChiaveTestataLotto & "," & MagazzinoOrigine) = True Then
                            KGiacenzaLottoOrigine = HashGiacLotMag(ChiaveTestataLotto & "," & MagazzinoOrigine)
                        Else
                            KGiacenzaLottoOrigine = ObjCtrlQlt.RecuperaGiacenzeLottoDaChiaveTestataLottoMagazzino(DBdata, DBdataTran, ChiaveTestataLotto, MagazzinoOrigine)
                            ' If no lot stock row exists in the origin warehouse, one is created
                            ' from the lot header's data. It is then read back, so the cached
                            ' object holds the stored values.
                            If KGiacenzaLottoOrigine.Chiave <= 0 Then
                                Dim ObjTestataLotto As FunzioniControlloQualita.TestataLotto = ObjCtrlQlt.RecuperaTestataLotto(DBdata, DBdataTran, ChiaveTestataLotto)
                                If ObjTestataLotto.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataLotto_AppenaCreato_" & ChiaveTestataLotto)
                                Dim KGiacenzaLottoOri As Integer = ObjCtrlQlt.InserisciGiacenzaLotto(DBdata, DBdataTran, ChiaveTestataLotto, ObjTestataLotto.TipoLotto, ObjTestataLotto.LottoInterno, ObjTestataLotto.LottoEsterno, ObjTestataLotto.CodiceProdotto, MagazzinoOrigine)
                                If KGiacenzaLottoOri <= 0 Then Throw New Exception("er_InserisciGiacenzaLotto_AppenaCreato_" & ChiaveTestataLotto & "_" & MagazzinoOrigine)
                                KGiacenzaLottoOrigine = ObjCtrlQlt.RecuperaGiacenzaLotto(DBdata, DBdataTran, KGiacenzaLottoOri)
                                If KGiacenzaLottoOrigine.Chiave <= 0 Then Throw New Exception("er_kGiacenzaLottoOri_" & ChiaveTestataLotto & "_" & MagazzinoOrigine)
                            End If
                            HashGiacLotMag.Add(ChiaveTestataLotto & "," & MagazzinoOrigine, KGiacenzaLottoOrigine)
                        End If

                        '-- trova/inserisce giacenza lotto destinazione (solo se diverso dal magazzino origine)
                        If MagazzinoOrigine <> MagazzinoDestinazione Then
                            Dim ObjGiacLottoDestinazione As FunzioniControlloQualita.GiacenzaLotto = Nothing
                            If HashGiacLotMag.ContainsKey(ChiaveTestataLotto & "," & MagazzinoDestinazione) = True Then
                                ObjGiacLottoDestinazione = HashGiacLotMag(ChiaveTestataLotto & "," & MagazzinoDestinazione)
                            Else
                                ObjGiacLottoDestinazione = ObjCtrlQlt.RecuperaGiacenzeLottoDaChiaveTestataLottoMagazzino(DBdata, DBdataTran, ChiaveTestataLotto, MagazzinoDestinazione)
                                If ObjGiacLottoDestinazione.Chiave <= 0 Then
                                    '-- inserimento giacenza lotto in destinazione (fittizio) 
                                    KGiacenzaLottoDestinazione = ObjCtrlQlt.InserisciGiacenzaLotto(DBdata, DBdataTran, KGiacenzaLottoOrigine.ChiaveTestataLotto, KGiacenzaLottoOrigine.TipoLotto, KGiacenzaLottoOrigine.LottoInterno, KGiacenzaLottoOrigine.LottoEsterno, KGiacenzaLottoOrigine.CodiceProdotto, MagazzinoDestinazione)
                                    If KGiacenzaLottoDestinazione <= 0 Then Throw New Exception("er_InserisciGiacenzaLotto_DaGiacOri_" & KGiacenzaLottoOrigine.Chiave)
                                    ObjGiacLottoDestinazione = ObjCtrlQlt.RecuperaGiacenzaLotto(DBdata, DBdataTran, KGiacenzaLottoDestinazione)
                                    If ObjGiacLottoDestinazione.Chiave <= 0 Then Throw New Exception("er_kGiacenzaLottoOri_" & ChiaveTestataLotto & "_" & MagazzinoOrigine)
                                Else
                                    KGiacenzaLottoDestinazione = ObjGiacLottoDestinazione.Chiave
                                End If
                                HashGiacLotMag.Add(ChiaveTestataLotto & "," & MagazzinoDestinazione, ObjGiacLottoDestinazione)
                            End If
                        Else
                            ' Within the same warehouse, the origin and destination share the same
                            ' lot stock row.
                            KGiacenzaLottoDestinazione = KGiacenzaLottoOrigine.Chiave
                        End If
                    End If

                    '-- recupera unita misura 
                    Dim TipoUnitaMisura As String = ""
                    ' The product's own unit of measure is preferred. If it is blank, the
                    ' UMNUMERICA company parameter must be set, or the transfer is aborted.
                    If ObjProdotto.UnitaMisura <> "" Then
                        TipoUnitaMisura = ObjProdotto.UnitaMisura
                    Else
                        If Login.ParametriAziendali.ContainsKey("UMNUMERICA") AndAlso (Login.ParametriAziendali("UMNUMERICA") & "").trim <> "" Then
                            TipoUnitaMisura = Login.ParametriAziendali("UMNUMERICA")
                        Else
                            Throw New Exception("er_UMNUMERICA")
                        End If
                    End If

                    '-- scrive movimento 
                    '-- solo se ubicazioneOrigine popolata
                    Dim KUbicazioneOrigine As Integer = 0
                    Dim ObjGiacenzaUbicazioneOrigine As New GiacenzaUbicazione
                    If UbicazioneOrigine <> "" Then
                        ' The unload movement uses the unload reason's sign and code. It gets an
                        ' empty GiacenzaUbicazione as its origin stock and 0 as its linked
                        ' movement.
                        KUbicazioneOrigine = InserisciMovimentoUbicazioni(DBdata, DBdataTran, MagazzinoOrigine, ObjUbicazioneOrigine.Codice, CodiceProdotto, KGiacenzaLottoOrigine.Chiave, KGiacenzaLottoOrigine.ChiaveTestataLotto, Quantita, ObjCausaleScarico.Segno, ObjCausaleScarico.Codice, Data, ChiaveOrigine, ChiaveRigaOrigine, 0, 0, New GiacenzaUbicazione)
                        If KUbicazioneOrigine <= 0 Then Throw New Exception("er_InserisciMovimentoUbicazioni_" & KGiacenzaLottoOrigine.Chiave & "_Scarico")

                        '-- recupera giacenza ubicazione origine updatata prima di scrivere movimento destinazione
                        ObjGiacenzaUbicazioneOrigine = RecuperaGiacenzaUbicazione(DBdata, DBdataTran, MagazzinoOrigine, ObjUbicazioneOrigine.Codice, CodiceProdotto, KGiacenzaLottoOrigine.Chiave)
                        If ObjGiacenzaUbicazioneOrigine.Chiave <= 0 Then Throw New Exception("er_RecuperaGiacenzaUbicazione_" & MagazzinoOrigine & "_" & ObjUbicazioneOrigine.Codice & "_" & CodiceProdotto & "_" & ChiaveTestataLotto)
                    End If

                    '-- solo se ubicazioneDestinazione popolata                                          
                    If UbicazioneDestinazione <> "" Then
                        ' The load movement records the origin movement's key as its linked
                        ' movement. That key is 0 when there is no origin location.
                        Dim KMovimentoUbicazioneDestinazione As Integer = InserisciMovimentoUbicazioni(DBdata, DBdataTran, MagazzinoDestinazione, ObjUbicazioneDestinazione.Codice, CodiceProdotto, KGiacenzaLottoDestinazione, ChiaveTestataLotto, Quantita, ObjCausaleCarico.Segno, ObjCausaleCarico.Codice, Data, ChiaveOrigine, ChiaveRigaOrigine, 0, KUbicazioneOrigine, ObjGiacenzaUbicazioneOrigine)
                        If KMovimentoUbicazioneDestinazione <= 0 Then Throw New Exception("er_InserisciMovimentoUbicazioni_" & KGiacenzaLottoDestinazione & "_Carico")

                        '-- setta chiavemovmutazionecollegato
                        If KUbicazioneOrigine > 0 Then
                            If SettaMovimentoUbicazioneCollegato(DBdata, DBdataTran, KUbicazioneOrigine, KMovimentoUbicazioneDestinazione, False) = False Then Throw New Exception("er_SettaMovimentoUbicazioneOrigine_" & KUbicazioneOrigine & "_" & KMovimentoUbicazioneDestinazione)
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

    '-- aggiorna chiavemovimentocollegato
    Public Function SettaMovimentoUbicazioneCollegato(ChiaveMovimento As Integer, ChiaveMovimentoCollegato As Integer, Optional AggiornaDataIngresso As Boolean = True) As Boolean
        Dim tmpCnn As New Odbc.OdbcConnection
        Dim tmpTran As Odbc.OdbcTransaction = Nothing
        Try
            tmpCnn.ConnectionString = Login.DBAziendaString
            tmpCnn.Open()
            tmpTran = tmpCnn.BeginTransaction
            ' The overload's False result is turned into an exception, so that the rollback and
            ' logging below run.
            If SettaMovimentoUbicazioneCollegato(tmpCnn, tmpTran, ChiaveMovimento, ChiaveMovimentoCollegato, AggiornaDataIngresso) = False Then Throw New Exception("er_SettaMovimentoUbicazioneCollegato_" & ChiaveMovimento & "_" & ChiaveMovimentoCollegato)
            tmpTran.Commit()
            tmpCnn.Close()
            Return True
        Catch ex As Exception
            ' Rollback runs only if BeginTransaction succeeded. The connection is closed in
            ' Finally either way.
            If tmpTran IsNot Nothing Then tmpTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If tmpCnn.State <> ConnectionState.Closed Then tmpCnn.Close()
        End Try
    End Function
#End Region
End Class
