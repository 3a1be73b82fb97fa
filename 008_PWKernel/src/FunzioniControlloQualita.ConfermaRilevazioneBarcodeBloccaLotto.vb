' Confirms barcode pick readings against a destination, deletes suspended readings, and moves lot
' stock into a blocking warehouse. Each operation comes as a pair of overloads. A wrapper opens a
' transactional connection plus a second read connection, calls the worker overload, and commits
' when the worker returns True. A worker takes the connections ByRef, so it can also run inside a
' transaction the caller already holds. Workers log exceptions and return False rather than
' throwing, so the caller must turn False into a rollback. Suspended readings are
' dt_lotti_prel_ril rows with STATO 'S', owned through USERINUSE by a session id.
Imports System.Data.Odbc

Imports TelnoVan

Imports System.Web

Partial Public Class FunzioniControlloQualita


#Region "Prelievi Lotti"

    ' gestione Prelievi da barcode 

    Public Function ConfermaRilevazioneBarcodeXPrelievo(ByVal TipoDestinazione As TipoDestinazionePrelievo, ByVal ChiaveDestinazione As Integer, ByVal Magazzino As String, ByVal ChiaveRiferimentoDestinazione As Integer) As Boolean

        ' DBdata owns the transaction that every write here joins. DBdataRead is a second
        ' connection to the same company database, handed to the worker and its callees for
        ' lookups outside that transaction.
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Dim DBdataRead As New OdbcConnection

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            DBdataRead.ConnectionString = Login.DBAziendaString
            DBdataRead.Open()

            'dbdataRead, dbData,dbDataTran
            If Not ConfermaRilevazioneBarcodeXPrelievo(DBdataRead, DBdata, DBdataTran, _
                                                       TipoDestinazione, ChiaveDestinazione, _
                                                        Magazzino, ChiaveRiferimentoDestinazione) Then
                ' A False from the worker is turned into an exception so the Catch rolls back
                ' every row the worker already wrote before it failed.
                Throw New Exception("er_ConfermaRilevazioneBarcodeXPrelievo")
            End If

            DBdataTran.Commit()
            DBdata.Close()
            DBdataRead.Close()

            Return True
        Catch ex As Exception
            ' DBdataTran is still Nothing when Open or BeginTransaction failed, and then there is
            ' nothing to roll back.
            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' Closes whichever connection the success path did not reach, for example after an
            ' exception or a rollback.
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
            If DBdataRead.State <> ConnectionState.Closed Then DBdataRead.Close()
        End Try
    End Function

    ''' <summary>
    ''' Reads the destination's readings and totals the suspended quantities per lot. For each lot
    ''' it inserts one pick and marks the lot's readings as confirmed. On any failure it logs and
    ''' returns False without rolling back; rollback is left to the transaction owner.
    ''' </summary>
    Public Function ConfermaRilevazioneBarcodeXPrelievo(ByRef DBdataRead As OdbcConnection, ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal TipoDestinazione As TipoDestinazionePrelievo, ByVal ChiaveDestinazione As Integer, ByVal Magazzino As String, ByVal ChiaveRiferimentoDestinazione As Integer) As Boolean
        Try
            Dim CodiceProdotto As String = ""

            ' The readings are read through DBdata and DBdataTran, so rows already written in the
            ' same transaction are visible.
            Dim RilevazioniPrelievo As System.Collections.ArrayList = RecuperaRilevazioneBarcodeXPrelievoSospeseDaChiaveDestinazione(DBdata, DBdataTran, TipoDestinazione, ChiaveDestinazione)
            Dim ColOk As New Hashtable
            'controllo che la rilevazione sia nello stato configurato
            For Each Riga As FunzioniControlloQualita.RilevazioneBarcodeXPrelievo In RilevazioniPrelievo

                ' Only readings still suspended ('S') are totalled. Readings in any other state
                ' are ignored and are not touched by the update below.
                If Riga.Stato = "S" Then
                    ' Example: readings of lot 15 for 3 and 2 units give ColOk(15) = 5, so lot 15
                    ' gets a single pick of 5 instead of two.
                    If ColOk.ContainsKey(Riga.ChiaveLottoPrelievo) Then
                        ColOk(Riga.ChiaveLottoPrelievo) += Riga.QuantitaPrelevata
                    Else
                        ColOk.Add(Riga.ChiaveLottoPrelievo, Riga.QuantitaPrelevata)
                    End If
                    ' Every pick inserted below uses this single code, which is the product of the
                    ' last suspended reading in the list.
                    CodiceProdotto = Riga.CodiceProdotto
                End If
            Next

            'verifico se ho parametro MAGAZZINOTRANSITOPRODUZIONE
            Dim MagazzinoProduzione As String = ""
            ' The production transit warehouse parameter must exist and be non-blank; & "" turns a
            ' missing value into "" before Trim. Without the parameter the whole confirmation
            ' fails, even when no lot needs it and even when nothing is suspended.
            If Login.ParametriAziendali.ContainsKey("MAGAZZINOTRANSITOPRODUZIONE") AndAlso (Login.ParametriAziendali("MAGAZZINOTRANSITOPRODUZIONE") & "").trim <> "" Then
                MagazzinoProduzione = Login.ParametriAziendali("MAGAZZINOTRANSITOPRODUZIONE")
            Else
                Throw New Exception("er_MAGAZZINOTRANSITOPRODUZIONE")
            End If



            'ciclo gli indici e inserisco movimento
            For Each Riga In ColOk
                ' Hashtable enumeration yields DictionaryEntry items; key and value are converted
                ' late-bound to Integer and Decimal.
                Dim ChiaveLottoPrelievo As Integer = Riga.key
                Dim QuantitaPrelevata As Decimal = Riga.value
                Dim FlagChiaveRetTestataLotto As Boolean = False 'gestione movimenti inventario


                Dim DestMag As FunzioniControlloQualita.TipoDestinazionePrelievo = TipoDestinazione
                Dim Giac As GiacenzaLotto = RecuperaGiacenzaLotto(DBdata, DBdataTran, ChiaveLottoPrelievo)
                ' Without a stock record for the lot, no pick can be placed, so the confirmation
                ' stops here.
                If Not Giac.Chiave > 0 Then Throw New Exception("er_RecuperaGiacenzaLotto")
                ' A production-order commitment becomes a concrete movement that depends on the
                ' lot. A fictitious lot, or stock held outside the transit warehouse, becomes a
                ' transfer. A real lot already in the transit warehouse becomes a load. Example:
                ' parameter "PT" and Giac.Magazzino "PT" on a real lot give
                ' DistintaOrdineProdCarico.
                If TipoDestinazione = TipoDestinazionePrelievo.DistintaOrdineProdImpegno Then
                    If Giac.TipoLotto = TipoLotto.Fittizio Then
                        DestMag = TipoDestinazionePrelievo.DistintaOrdineProdTrasferimento
                    Else
                        If Giac.Magazzino = MagazzinoProduzione Then
                            DestMag = TipoDestinazionePrelievo.DistintaOrdineProdCarico
                        Else
                            DestMag = TipoDestinazionePrelievo.DistintaOrdineProdTrasferimento
                        End If
                    End If
                Else
                    DestMag = TipoDestinazione
                End If

                ' A fictitious lot sets the flag passed to InserisciPrelievo; the flag's own
                ' comment ties it to inventory movements. This happens for any destination type,
                ' not only production orders.
                If Giac.TipoLotto = TipoLotto.Fittizio Then
                    FlagChiaveRetTestataLotto = True
                End If


                ' The pick date is today packed as an eight-digit yyyyMMdd integer. Magazzino is
                ' the caller's warehouse, not Giac.Magazzino.
                Dim ChiavePrelievo As Integer = InserisciPrelievo(DBdataRead, DBdata, DBdataTran, DestMag, ChiaveDestinazione, FlagChiaveRetTestataLotto, _
                                                                  ChiaveLottoPrelievo, CodiceProdotto, QuantitaPrelevata, CInt(Date.Now.ToString("yyyyMMdd")), _
                                                                  Magazzino, 0, 0, ChiaveRiferimentoDestinazione)
                ' A non-positive key means the insert failed, and no reading may be marked
                ' confirmed without its pick.
                If Not ChiavePrelievo > 0 Then Throw New Exception("er_InserisciPrelievo")

                ' Clearing STATO and storing CHIAVEPRELIEVO takes the readings out of suspension
                ' and links them to their pick, so a second confirmation cannot pick them again.
                ' The numeric keys are concatenated into the SQL. The user, program and session
                ' are ODBC positional parameters, bound in the order of the question marks and not
                ' by name.
                Dim Sql As String = "UPDATE dt_lotti_prel_ril"
                Sql &= " SET PWDATA=CURRENT_TIMESTAMP,"
                Sql &= " PWUTENTE=?,"
                Sql &= " PWPROGRAMMA=?,"
                Sql &= " CHIAVEPRELIEVO=" & ChiavePrelievo & ","
                Sql &= " STATO=''"
                Sql &= " WHERE CHIAVELOTTOPRELIEVO=" & ChiaveLottoPrelievo
                Sql &= " AND CHIAVEDESTINAZIONE=" & ChiaveDestinazione
                ' Matches on the requested TipoDestinazione, not on the resolved DestMag. Readings
                ' of a commitment are therefore found as 'II' even when their pick was recorded as
                ' a transfer or a load. A type not listed adds no type filter.
                Select Case TipoDestinazione
                    Case FunzioniControlloQualita.TipoDestinazionePrelievo.RigaDDTVenditaInTransito
                        Sql &= " AND TIPODESTINAZIONE='DT'"
                    Case FunzioniControlloQualita.TipoDestinazionePrelievo.RigaDDTVendita
                        Sql &= " AND TIPODESTINAZIONE='D'"
                    Case FunzioniControlloQualita.TipoDestinazionePrelievo.RigaAllestimento
                        Sql &= " AND TIPODESTINAZIONE='A'"
                    Case FunzioniControlloQualita.TipoDestinazionePrelievo.RigaFatturaVendita
                        Sql &= " AND TIPODESTINAZIONE='F'"
                    Case FunzioniControlloQualita.TipoDestinazionePrelievo.RigaDaMovimento
                        Sql &= " AND TIPODESTINAZIONE='M'"
                    Case FunzioniControlloQualita.TipoDestinazionePrelievo.RigaDDTTrasportoInTransito
                        Sql &= " AND TIPODESTINAZIONE='TT'"
                    Case FunzioniControlloQualita.TipoDestinazionePrelievo.RigaDDTTrasporto
                        Sql &= " AND TIPODESTINAZIONE='T'"
                    Case FunzioniControlloQualita.TipoDestinazionePrelievo.DistintaOrdineProdTrasferimento
                        Sql &= " AND TIPODESTINAZIONE='IT'"
                    Case FunzioniControlloQualita.TipoDestinazionePrelievo.DistintaOrdineProdPrelievo
                        Sql &= " AND TIPODESTINAZIONE='IP'"
                    Case FunzioniControlloQualita.TipoDestinazionePrelievo.DistintaOrdineProdImpegno
                        Sql &= " AND TIPODESTINAZIONE='II'"
                    Case FunzioniControlloQualita.TipoDestinazionePrelievo.DistintaOrdineProdCarico
                        Sql &= " AND TIPODESTINAZIONE='IC'"
                    Case FunzioniControlloQualita.TipoDestinazionePrelievo.OrdineProduzioneMovimentazione
                        Sql &= " AND TIPODESTINAZIONE='PM'"
                    Case FunzioniControlloQualita.TipoDestinazionePrelievo.ScaricoComponentiImpiegatiDaTerzista
                        Sql &= " AND TIPODESTINAZIONE='SC'"
                    Case FunzioniControlloQualita.TipoDestinazionePrelievo.ScaricoComponentiImpiegatiDaTerzistaInTransito
                        Sql &= " AND TIPODESTINAZIONE='ST'"
                    Case FunzioniControlloQualita.TipoDestinazionePrelievo.PrelievoDaTerzista
                        Sql &= " AND TIPODESTINAZIONE='P'"
                    Case FunzioniControlloQualita.TipoDestinazionePrelievo.PrelievoDaTerzistaInTransito
                        Sql &= " AND TIPODESTINAZIONE='PT'"
                End Select
                ' Restricts the update to rows owned by the current session and still suspended,
                ' the same set totalled above.
                Sql &= " AND USERINUSE=?"
                Sql &= " AND STATO='S'"
                Dim dbTran3 As New OdbcCommand(Sql, DBdata, DBdataTran)
                dbTran3.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
                dbTran3.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
                dbTran3.Parameters.AddWithValue("@USERINUSE", Login.SessionID & "")
                ' Zero rows updated means the lot's readings are no longer suspended for this
                ' session. The pick just inserted then has no readings behind it, so the whole
                ' confirmation is made to fail.
                If dbTran3.ExecuteNonQuery < 1 Then
                    Throw New Exception("er_ConfermaRilevazioneBarcodeXPrelievo")
                End If
            Next


            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The default literal "SessionID" means "use the current session". Passing any other value
    ''' targets that session instead.
    ''' </summary>
    Public Function EliminaRilevazioniBarcodeXPrelievoInSospeso(ByVal EliminaXInteroLogin As Boolean, Optional ByVal SessionID As String = "SessionID") As Boolean

        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Dim DBdataRead As New OdbcConnection

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            DBdataRead.ConnectionString = Login.DBAziendaString
            DBdataRead.Open()


            ' A False from the worker is converted into an exception, which makes this wrapper log
            ' and return False without committing.
            If Not EliminaRilevazioniBarcodeXPrelievoInSospeso(DBdataRead, DBdata, DBdataTran, EliminaXInteroLogin, SessionID) Then
                Throw New Exception("er_EliminaRilevazioniBarcodeXPrelievoInSospeso")
            End If

            DBdataTran.Commit()
            DBdata.Close()
            DBdataRead.Close()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
            If DBdataRead.State <> ConnectionState.Closed Then DBdataRead.Close()
        End Try
    End Function

    ''' <summary>
    ''' Selects the suspended readings either for one session or for every session of the login.
    ''' Each one is deleted through EliminaRilevazioneBarcodeXPrelievo, stopping at the first
    ''' failure with False.
    ''' </summary>
    Public Function EliminaRilevazioniBarcodeXPrelievoInSospeso(ByRef dbDataRead As OdbcConnection, ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal EliminaXInteroLogin As Boolean, Optional ByVal SessionID As String = "SessionID") As Boolean

        Try
            'elimino le rilevazioni in sospeso
            Dim Sql3 As String = "SELECT * FROM dt_lotti_prel_ril WHERE  STATO='S'"
            Dim UserInUse As String
            ' With EliminaXInteroLogin the LIKE pattern is the login id followed by %. It matches
            ' every USERINUSE value that begins with that id.
            If EliminaXInteroLogin Then
                Sql3 &= " AND USERINUSE LIKE ?"
                UserInUse = Login.IDLogin & "%"
            Else
                'SessionID
                Sql3 &= " AND USERINUSE=?"
                ' Only the literal default resolves to Login.SessionID; & "" turns a Nothing
                ' session into an empty string.
                If SessionID = "SessionID" Then
                    UserInUse = Login.SessionID & ""
                Else
                    UserInUse = SessionID & ""
                End If
            End If

            Dim dbComm3 As New OdbcCommand(Sql3, DBdata, DBdataTran)
            dbComm3.Parameters.AddWithValue("@USERINUSE", UserInUse)
            Dim dbAdapter3 As New OdbcDataAdapter(dbComm3)
            Dim dbTable3 As New DataTable
            ' The rows are loaded completely into a DataTable before any deletion, so deleting
            ' does not disturb the set being iterated.
            dbAdapter3.Fill(dbTable3)
            For Each Riga3 In dbTable3.Rows
                If Not EliminaRilevazioneBarcodeXPrelievo(dbDataRead, DBdata, DBdataTran, Riga3("CHIAVE"), False) Then
                    Throw New Exception("er_EliminaRilevazioneBarcodeXPrelievo")
                End If

            Next

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' ListaGiacenze is a comma-separated list of lot stock keys, all moved into MagazzinoBlocco in
    ''' one transaction.
    ''' </summary>
    Public Function BloccaLotto(ByVal ListaGiacenze As String, ByVal MagazzinoBlocco As String) As Boolean

        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Dim DBdataRead As New OdbcConnection

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            DBdataRead.ConnectionString = Login.DBAziendaString
            DBdataRead.Open()


            If Not BloccaLotto(DBdataRead, DBData, DBDataTran, ListaGiacenze, MagazzinoBlocco) Then
                Throw New Exception("er_BloccaLotto")
            End If


            DBDataTran.Commit()
            DBData.Close()
            DBdataRead.Close()

            Return True
        Catch ex As Exception
            If DBDataTran IsNot Nothing Then
                DBDataTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
            If DBdataRead.State <> ConnectionState.Closed Then DBdataRead.Close()
        End Try
    End Function

    ''' <summary>
    ''' For each stock key, it withdraws the full available quantity with the blocking unload
    ''' causal. The same quantity is loaded into the lot's stock in the blocking warehouse, which is
    ''' created when missing. Finally the lot header is marked Bloccato. Each step checks its
    ''' returned key, so a single failing row makes the whole call return False.
    ''' </summary>
    Public Function BloccaLotto(ByRef DBdataRead As OdbcConnection, ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal ListaGiacenze As String, ByVal MagazzinoBlocco As String) As Boolean

        ' ORA CONT CON MAGAZZINO STANDARD
        Try
            Dim FunMagaz As New FunzioniMagazzino(Login)
            Dim FunProdotto As New FunzioniProdotti(Login)
            Dim DatiRiga As New FunzioniControlloQualita.GiacenzaLotto
            Dim Prodotto As New FunzioniProdotti.Prodotto
            Dim GiacenzaOut As New FunzioniControlloQualita.GiacenzaLotto
            Dim TestataLotto As FunzioniControlloQualita.TestataLotto

            ' Each entry goes through Integer.Parse, so a blank or non-numeric entry throws and
            ' fails the call. For example "12,,14" fails, and so does an empty ListaGiacenze,
            ' which splits into one empty entry.
            Dim Liste() As String = ListaGiacenze.Split(",")

            For Each Riga In Liste
                ' The stock is read inside the transaction, so a row loaded by an earlier
                ' iteration is seen with its new quantity.
                DatiRiga = RecuperaGiacenzaLotto(DBData, DBDataTran, Integer.Parse(Riga))
                If DatiRiga.Chiave <= 0 Then
                    Throw New Exception("Er_RecuperaGiacenzaLotto_" & Riga)
                End If

                ' The product is fetched only for the first row. Its code and unit of measure are
                ' reused for every later row, whatever product that row's stock holds.
                If Prodotto.Codice = "" Then
                    Prodotto = FunProdotto.PrelevaProdotto(DBData, DBDataTran, DatiRiga.CodiceProdotto)
                    If Prodotto.Codice = "" Then
                        Throw New Exception("Er_PRelevaProdotto_" & DatiRiga.CodiceProdotto)
                    End If

                End If

                ' The unload causal is looked up on the read connection on every iteration. A
                ' missing causal for BloccoLottoScarico fails the whole block.
                Dim Causale As FunzioniMagazzino.CausaliMovimentoMagazzino = FunMagaz.RecuperaCausaleMovimentoDaComportamentoCausale(DBdataRead, FunzioniMagazzino.ComportamentoCausale.BloccoLottoScarico)
                If Causale.Codice = "" Then
                    Throw New Exception("Er_RecuperaCausaleMovimentoDaComportamentoCausale")
                End If

                'inserisco prelievo 
                Dim ChiavePrelievo As Integer = InserisciPrelievoPerMovimentoManuale(DBData, DBDataTran, False, DatiRiga.Chiave, DatiRiga.ChiaveTestataLotto, _
                                                                                     DatiRiga.Magazzino, Prodotto.Codice, Causale, Prodotto.UnitaMisura, _
                                                                                     DatiRiga.QuantitaDisponibile, 0, CInt(Date.Now.ToString("yyyyMMdd")), _
                                                                                     "", "", 0, 0, 0, 0, "", _
                                                                                     0, Nothing, 0, 0, "", _
                                                                                     0, Nothing, 0, 0, Nothing, _
                                                                                     "", 0, "", 0, 0, "", _
                                                                                     0, 0, "", "", "")

                ' The pick inserted above withdrew the row's entire QuantitaDisponibile from its
                ' own warehouse, using the unload causal. Its key is checked here and later passed
                ' to the load movement as the link between the two.
                If Not ChiavePrelievo > 0 Then
                    Throw New Exception("er_InserisciMovimentoMagazzinoConComportamentoCausale_Scarico")
                End If

                ' The target stock is resolved only once, from the first row's lot header. Later
                ' rows load into the same GiacenzaOut. Example: keys "12,14" of one lot held in
                ' two warehouses both end up in a single blocking-warehouse stock.
                If GiacenzaOut.Chiave <= 0 Then
                    'richiamo il magazzino
                    GiacenzaOut = RecuperaGiacenzeLottoDaChiaveTestataLottoMagazzino(DBData, DBDataTran, DatiRiga.ChiaveTestataLotto, MagazzinoBlocco)

                    'se non ho giacenze del magazzino riclassificato creo la giacenza 
                    If GiacenzaOut.Chiave <= 0 Then
                        ' A new stock row is created in MagazzinoBlocco, copying the lot type, the
                        ' internal and external lot and the product from the source. It is then
                        ' reread so GiacenzaOut holds its key and its header key.
                        Dim chiavegiacenza As Integer = InserisciGiacenzaLotto(DBData, DBDataTran, DatiRiga.ChiaveTestataLotto, DatiRiga.TipoLotto, DatiRiga.LottoInterno, DatiRiga.LottoEsterno, DatiRiga.CodiceProdotto, MagazzinoBlocco)
                        If Not chiavegiacenza > 0 Then
                            Throw New Exception("er_InserisciGiacenzaLotto")
                        End If
                        GiacenzaOut = RecuperaGiacenzaLotto(DBData, DBDataTran, chiavegiacenza)
                        If Not GiacenzaOut.Chiave > 0 Then
                            Throw New Exception("er_RecuperaGiacenzaLotto_" & chiavegiacenza)
                        End If
                    End If

                End If
                'movimento di carico
                Dim ChiaveMovCarico As Integer = FunMagaz.InserisciMovimentoMagazzinoConComportamentoCausale(DBdataRead, DBData, DBDataTran, _
                                                                                                              MagazzinoBlocco, _
                                                                                                              GiacenzaOut.CodiceProdotto, _
                                                                                                              FunzioniMagazzino.ComportamentoCausale.BloccoLottoCarico, _
                                                                                                              Prodotto.UnitaMisura, DatiRiga.QuantitaDisponibile, 0, CInt(Date.Now.ToString("yyyyMMdd")), _
                                                                                                              "", "", 0, 0, "", _
                                                                                                              0, Nothing, 0, _
                                                                                                              0, "", 0, _
                                                                                                              Nothing, 0, 0, Nothing, _
                                                                                                              "", 0, "", 0, _
                                                                                                              ChiavePrelievo, "", 0, _
                                                                                                             GiacenzaOut.Chiave, GiacenzaOut.ChiaveTestataLotto, _
                                                                                                              0, "", "", "", 0)

                If Not ChiaveMovCarico > 0 Then
                    Throw New Exception("er_InserisciMovimentoMagazzinoConComportamentoCausale_Carico")
                End If

            Next

            ' After the loop, only the lot header reached through GiacenzaOut is reread. It is the
            ' first row's header, because GiacenzaOut is set just once.
            TestataLotto = RecuperaTestataLotto(DBData, DBDataTran, GiacenzaOut.ChiaveTestataLotto)
            If Not TestataLotto.Chiave > 0 Then
                Throw New Exception("er_RecuperaTestataLotto_" & GiacenzaOut.ChiaveTestataLotto)
            End If

            ' The header's other fields are passed back as just read, and the usage state is set
            ' to Bloccato.
            If Not ModificaTestataLotto(DBData, DBDataTran, GiacenzaOut.ChiaveTestataLotto, TestataLotto.LottoEsterno, TestataLotto.DataLotto, _
                                    TestataLotto.DataScadenza, TestataLotto.DataScadenzaRiqualificata, FunzioniControlloQualita.StatoUtilizzo.Bloccato) Then
                Throw New Exception("er_ModificaTestataLotto_" & GiacenzaOut.ChiaveTestataLotto)
            End If


            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs the worker overload with the same arguments inside one transaction. It commits when the
    ''' worker returns True; otherwise it rolls back, logs and returns False.
    ''' </summary>
    Public Function SbloccaLotto(ByVal ChiaveTestataLotto As Integer, ByVal Quantita As Decimal, ByVal Magazzino As String, ByVal MagazzinoBlocco As String) As Boolean

        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Dim DBdataRead As New OdbcConnection

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            DBdataRead.ConnectionString = Login.DBAziendaString
            DBdataRead.Open()


            ' A False from the worker becomes an exception so the Catch rolls back any movements
            ' the worker already wrote.
            If Not SbloccaLotto(DBdataRead, DBData, DBDataTran, ChiaveTestataLotto, Quantita, Magazzino, MagazzinoBlocco) Then
                Throw New Exception("er_SbloccaLotto")
            End If


            DBDataTran.Commit()
            DBData.Close()
            DBdataRead.Close()

            Return True
        Catch ex As Exception
            If DBDataTran IsNot Nothing Then
                DBDataTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
            If DBdataRead.State <> ConnectionState.Closed Then DBdataRead.Close()
        End Try
    End Function

#End Region

End Class
