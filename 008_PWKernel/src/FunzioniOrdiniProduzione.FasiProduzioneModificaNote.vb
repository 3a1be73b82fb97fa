' Creates, deletes and recalculates production phase rows in dt_ordprz_fasi, and adds or removes
' their notes in dt_ordprz_fasi_note. Most operations come in pairs: an outer overload opens a
' connection from Login.DBAziendaString, begins a transaction, calls the overload that takes a
' connection and transaction, and commits only if that call returns True. The inner overloads
' throw inside their own Try on any failed step, log through Utility.LogRecord and return False
' (or -1), leaving rollback to whoever owns the transaction. Deleting a phase removes its
' production programs, planned load and variants before the phase row, then may recompute the
' order's progress. The progress update totals quantities from subcontracting order rows or from
' non-forecast programs, derives a phase state and writes both back.
Imports System.Data.Odbc
Imports System.Web.HttpUtility
Imports System.Math


Partial Public Class FunzioniOrdiniProduzione

#Region "Variabili Private"

#End Region

#Region "Funzioni Pubbliche"

    ''' <summary>
    ''' Inserts one phase row inside the caller's transaction and returns its new key, or -1 on any
    ''' failure. It never commits or rolls back, so a caller that gets -1 must roll back itself.
    ''' Progress totals start at zero and STATOFASE starts as 'C';
    ''' AggiornaAvanzamentoFaseDiProduzione fills in the real values later.
    ''' </summary>
    Public Function InserisciFaseDiProduzione_Dati(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveOrdine As String, ByVal CodiceFase As String, ByVal CodiceProdotto As String,
                                          ByVal UnitaMisura As String, ByVal Quantita As Decimal, ByVal QuantitaProgrammata As Decimal, ByVal QuantitaProdotta As Decimal, ByVal QuantitaControllata As Decimal,
                                          ByVal QuantitaScarti As Decimal, ByVal QuantitaRecuperata As Decimal, ByVal QuantitaNonRecuperata As Decimal, ByVal QuantitaVersata As Decimal, ByVal Sequenza As Integer,
                                          ByVal CodiceCommessa As String, ByVal ChiaveComponente As Integer, ByVal VoceDiCosto As String, ByVal CentroDiLavoroPrevisto As String, ByVal DescrizioneOperazione As String,
                                          ByVal Attrezzatura As String, ByVal Istruzioni As String, ByVal NumeroOperai As Decimal, ByVal NumeroMacchine As Decimal, ByVal Avanzamento As String, ByVal OperazioneEsterna As Boolean,
                                          ByVal LineaProduzione As String, ByVal Reparto As String, ByVal DataInizioPrevista As Integer, ByVal DataFinePrevista As Integer, ByVal MagazzinoPrelievo As String,
                                          ByVal MagazzinoVersamento As String, ByVal SoggettaRilevazione As Boolean, ByVal TempoAttrezzaggioPrev As Decimal, ByVal TempoMacchinaPrev As Decimal,
                                          ByVal TempoManodoperaPrev As Decimal, ByVal TempoSovrapposizionePrev As Decimal, ByVal DataInizioProgr As Integer, ByVal DataFineProgr As Integer) As Integer

        Try
            'chiave fase
            Dim ChiaveFase As Integer = 1
            ' The new key is one more than the highest CHIAVE in the whole table, for every
            ' company. For example, a maximum of 41 gives 42. On an empty table MAX returns
            ' DBNull, which becomes "" after concatenation, so the key stays at 1.
            Dim CmdSQL As String = "SELECT MAX(CHIAVE) FROM dt_ordprz_fasi"
            Dim Comando As New OdbcCommand(CmdSQL, DBdata, DBdataTran)
            Dim Appolo As String = CStr(Comando.ExecuteScalar & "")
            If Appolo <> "" Then
                ChiaveFase = Integer.Parse(Appolo) + 1
            End If
            ' The column list must match the VALUES list one for one. The four '?' markers are
            ' filled by position, because ODBC ignores the names given to AddWithValue. The
            ' parameters added after the string is built must therefore stay in the order
            ' PWUTENTE, PWPROGRAMMA, UM, AVANZAMENTO.
            CmdSQL = "INSERT INTO dt_ordprz_fasi (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,"
            CmdSQL = CmdSQL & "CHIAVEORDINE,CODICEFASE,CODICEPRODOTTO,UM,QUANTITA,QUANTITAPROGRAMMATA,QUANTITAPRODOTTA,QUANTITACONTROLLATA,QUANTITASCARTI,QUANTITARECUPERATA,QUANTITANONRECUPERATA,QUANTITAVERSATA,SEQUENZA,"
            CmdSQL = CmdSQL & "CODICECOMMESSA,CHIAVECOMPONENTE,VOCEDICOSTO,CENTRODILAVOROPREVISTO,DESCRIZIONEOPERAZIONE,ATTREZZATURA,ISTRUZIONI,NUMEROOPERAI,NUMEROMACCHINE,AVANZAMENTO,"
            CmdSQL = CmdSQL & "OPERAZIONEESTERNA,TOTALEORE,TOTOREPAUSAOR,TOTOREPAUSAST,LINEAPRODUZIONE,REPARTO,DATAINIZIOPREVISTA,DATAFINEPREVISTA,STATOFASE,MAGAZZINOPRELIEVO,MAGAZZINOVERSAMENTO,SOGGETTARILEVAZIONE,"
            CmdSQL = CmdSQL & "TEMPOATTREZZAGGIOPREV,TEMPOMACCHINAPREV,TEMPOMANODOPERAPREV,TEMPOSOVRAPPOSIZIONEPREV,DATAINIZIOPROGR,DATAFINEPROGR)"
            ' INUSE is 0 and USERINUSE and PRGINUSE are empty, so the new row starts unlocked.
            ' PWDATA takes the database server's clock, not the application's.
            CmdSQL = CmdSQL & " VALUES(0,'','',"
            CmdSQL = CmdSQL & "CURRENT_TIMESTAMP,?,?,"
            CmdSQL = CmdSQL & "'" & Utility.ValidateString(Login.Azienda, TelnoVan.TelnoVan.MatchType.NothingAllowed) & "','',"
            CmdSQL = CmdSQL & ChiaveFase & ","
            ' ChiaveOrdine arrives as a string and is converted with CLng. A non-numeric value
            ' throws, is caught below, and the function returns -1.
            CmdSQL = CmdSQL & CLng(ChiaveOrdine) & ","
            CmdSQL = CmdSQL & "'" & Utility.ValidateString(CodiceFase, TelnoVan.TelnoVan.MatchType.NothingAllowed) & "',"
            CmdSQL = CmdSQL & "'" & Utility.ValidateString(CodiceProdotto, TelnoVan.TelnoVan.MatchType.NothingAllowed) & "',"
            CmdSQL = CmdSQL & "?,"
            ' Decimal quantities are rounded to 6 places, and any comma is swapped for a dot so
            ' that cultures using a decimal comma still produce a valid SQL literal. For example,
            ' 12,3456789 rounds to 12,345679 and is written as 12.345679. Math.Round rounds exact
            ' halves to the even digit.
            CmdSQL = CmdSQL & Round(Quantita, 6).ToString.Replace(",", ".") & ","
            CmdSQL = CmdSQL & Round(QuantitaProgrammata, 6).ToString.Replace(",", ".") & ","
            CmdSQL = CmdSQL & Round(QuantitaProdotta, 6).ToString.Replace(",", ".") & ","
            CmdSQL = CmdSQL & Round(QuantitaControllata, 6).ToString.Replace(",", ".") & ","
            CmdSQL = CmdSQL & Round(QuantitaScarti, 6).ToString.Replace(",", ".") & ","
            CmdSQL = CmdSQL & Round(QuantitaRecuperata, 6).ToString.Replace(",", ".") & ","
            CmdSQL = CmdSQL & Round(QuantitaNonRecuperata, 6).ToString.Replace(",", ".") & ","
            CmdSQL = CmdSQL & Round(QuantitaVersata, 6).ToString.Replace(",", ".") & ","
            CmdSQL = CmdSQL & Sequenza & ","
            CmdSQL = CmdSQL & "'" & Utility.ValidateString(CodiceCommessa, TelnoVan.TelnoVan.MatchType.NothingAllowed) & "',"
            CmdSQL = CmdSQL & "'" & Utility.ValidateString(ChiaveComponente, TelnoVan.TelnoVan.MatchType.NothingAllowed) & "',"
            CmdSQL = CmdSQL & "'" & Utility.ValidateString(VoceDiCosto, TelnoVan.TelnoVan.MatchType.NothingAllowed) & "',"
            CmdSQL = CmdSQL & "'" & Utility.ValidateString(CentroDiLavoroPrevisto, TelnoVan.TelnoVan.MatchType.NothingAllowed) & "',"
            CmdSQL = CmdSQL & "'" & Utility.ValidateString(DescrizioneOperazione & "", TelnoVan.TelnoVan.MatchType.NothingAllowed) & "',"
            CmdSQL = CmdSQL & "'" & Utility.ValidateString(Attrezzatura & "", TelnoVan.TelnoVan.MatchType.NothingAllowed) & "',"
            CmdSQL = CmdSQL & "'" & Utility.ValidateString(Istruzioni & "", TelnoVan.TelnoVan.MatchType.NothingAllowed) & "',"
            ' Operator and machine counts keep only 2 decimal places.
            CmdSQL = CmdSQL & Round(NumeroOperai, 2).ToString.Replace(",", ".") & ","
            CmdSQL = CmdSQL & Round(NumeroMacchine, 2).ToString.Replace(",", ".") & ","
            CmdSQL = CmdSQL & "?,"
            ' Booleans are stored as the text literals 'true' or 'false'.
            CmdSQL = CmdSQL & "'" & OperazioneEsterna.ToString.ToLower & "',"
            ' TOTALEORE, TOTOREPAUSAOR and TOTOREPAUSAST start at zero. They are later overwritten
            ' with the sums taken from the phase's production programs.
            CmdSQL = CmdSQL & "0,0,0,"
            CmdSQL = CmdSQL & "'" & Utility.ValidateString(LineaProduzione & "", TelnoVan.TelnoVan.MatchType.NothingAllowed) & "',"
            CmdSQL = CmdSQL & "'" & Utility.ValidateString(Reparto & "", TelnoVan.TelnoVan.MatchType.NothingAllowed) & "',"
            CmdSQL = CmdSQL & DataInizioPrevista & ","
            CmdSQL = CmdSQL & DataFinePrevista & ","
            CmdSQL = CmdSQL & "'C',"
            CmdSQL = CmdSQL & "'" & Utility.ValidateString(MagazzinoPrelievo & "", TelnoVan.TelnoVan.MatchType.NothingAllowed) & "',"
            CmdSQL = CmdSQL & "'" & Utility.ValidateString(MagazzinoVersamento & "", TelnoVan.TelnoVan.MatchType.NothingAllowed) & "',"
            CmdSQL = CmdSQL & "'" & SoggettaRilevazione.ToString.ToLower & "',"
            ' Planned times keep 8 decimal places, more than the 6 used for quantities.
            CmdSQL = CmdSQL & Round(TempoAttrezzaggioPrev, 8).ToString.Replace(",", ".") & ","
            CmdSQL = CmdSQL & Round(TempoMacchinaPrev, 8).ToString.Replace(",", ".") & ","
            CmdSQL = CmdSQL & Round(TempoManodoperaPrev, 8).ToString.Replace(",", ".") & ","
            CmdSQL = CmdSQL & Round(TempoSovrapposizionePrev, 8).ToString.Replace(",", ".") & ","
            CmdSQL = CmdSQL & DataInizioProgr & ","
            CmdSQL = CmdSQL & DataFineProgr & ")"

            Comando = New OdbcCommand(CmdSQL, DBdata, DBdataTran)
            Comando.Parameters.AddWithValue("@Utente", Login.Utente & "")
            Comando.Parameters.AddWithValue("@Programma", Login.ApplicazioneDelTab & "")
            Comando.Parameters.AddWithValue("@UnitaMisura", UnitaMisura & "")
            Comando.Parameters.AddWithValue("@Avanzamento", Avanzamento & "")

            ' Exactly one inserted row counts as success. Any other count throws, so the caller
            ' sees -1 instead of a key.
            If Comando.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_InserisciFaseDiProduzione_Dati")
            Else
                Return ChiaveFase
            End If

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try

    End Function

    ''' <summary>
    ''' Elimina una Fase di produzione e i programmi di produzione collegati, aggiornando l'ordine di produzione relativo.
    ''' Elimina anche l'eventuale carico di produzione associato.
    ''' </summary>
    Public Function EliminaFaseDiProduzione(ByVal ChiaveFase As Integer, ByVal AggOrdine As Boolean) As Boolean

        ' DBdata carries the write transaction. DBdataRead is a second connection with no
        ' transaction, and both are handed to the inner overload, which passes them on to
        ' EliminaProgrammaProduzione and AggiornaAvanzamentoOrdineProduzione.
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Dim DBdataRead As New OdbcConnection

        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()

            DBdataRead.ConnectionString = Login.DBAziendaString
            DBdataRead.Open()

            ' The inner overload reports failure by returning False rather than throwing, so the
            ' failure is raised here to reach the rollback.
            If Not EliminaFaseDiProduzione(DBdataRead, DBdata, DBdataTran, ChiaveFase, AggOrdine) Then Throw New Exception("er_EliminaFaseDiProduzione")

            DBdataTran.Commit()
            DBdata.Close()
            DBdataRead.Close()
            Return True

        Catch ex As Exception
            ' DBdataTran is still Nothing if Open or BeginTransaction failed, and in that case
            ' there is nothing to roll back.
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' State 0 is ConnectionState.Closed. On the success path both connections are already
            ' closed, so this only closes those left open by an exception.
            If DBdata.State <> 0 Then DBdata.Close()
            If DBdataRead.State <> 0 Then DBdataRead.Close()
        End Try

    End Function

    ''' <summary>
    ''' Elimina una Fase di produzione e i programmi di produzione collegati, aggiornando l'ordine di produzione relativo.
    ''' Elimina anche l'eventuale carico di produzione associato.
    ''' </summary>
    Public Function EliminaFaseDiProduzione(ByRef DBdataRead As OdbcConnection, ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveFase As Integer, ByVal AggOrdine As Boolean) As Boolean

        ' Steps run in a fixed order inside the caller's transaction: programs, planned load,
        ' variants, the phase row, then the order. The phase is read first because its
        ' ChiaveOrdine and Quantita are still needed after its row is gone. Any failing step
        ' returns False without rolling back; the caller must undo the partial work.
        Try
            'Recupero la Fase di produzione
            Dim Fase As FasediProduzione = RecuperaFasediProduzione(DBdata, DBdataTran, ChiaveFase)
            ' A key of zero or less means no phase was found for ChiaveFase.
            If Fase.Chiave <= 0 Then Throw New Exception("er_RecuperaFasediProduzione")

            'Recupero i programmi di produzione della fase
            Dim ColProgrammi As ArrayList = RecuperaProgrammaProduzioneDaChiaveFase(DBdata, DBdataTran, ChiaveFase)
            ' Each linked program is deleted through EliminaProgrammaProduzione in the same
            ' transaction. The first failure aborts the whole deletion.
            For Each _Prog As ProgrammaProduzione In ColProgrammi
                'Elimino il programma di produzione
                If Not EliminaProgrammaProduzione(DBdataRead, DBdata, DBdataTran, _Prog.Chiave, False, False) Then Throw New Exception("er_EliminaProgrammaProduzione")
            Next

            'elimino il carico di produzione previsto
            If Not EliminaCaricoProduzionePrevistoFase(DBdata, DBdataTran, ChiaveFase) Then Throw New Exception("er_EliminaCaricoProduzionePrevistoFase")

            'Recupero le eventuali varianti associate
            Dim ColVarianti As ArrayList = RecuperaVariantiFasediProduzioneDaFase(DBdata, DBdataTran, ChiaveFase)
            ' A Nothing or empty variant list simply skips this step.
            If ColVarianti IsNot Nothing AndAlso ColVarianti.Count > 0 Then
                For Each _Var As VarianteFaseDiProduzione In ColVarianti
                    'Elimino la variante
                    If Not EliminaVarianteFaseDiProduzione(DBdata, DBdataTran, _Var.Chiave) Then Throw New Exception("er_EliminaVarianteFaseDiProduzione_" & _Var.Chiave)
                Next
            End If

            'Elimino la fase di produzione
            Dim [ParamArray] As New Collections.Specialized.StringCollection
            [ParamArray].Add("CHIAVE=" & ChiaveFase)
            ' The delete must report exactly one removed row, otherwise the deletion fails.
            If Not (Utility.DeleteRecord(DBdata, DBdataTran, "dt_ordprz_fasi", [ParamArray], True) = 1) Then Throw New Exception("er_EliminaFaseDiProduzione")

            ' When AggOrdine is False, the order is left untouched, and the caller must then bring
            ' its progress up to date by other means.
            If AggOrdine Then
                'Recupero l'ordine di produzione per aggiornare lo stato
                Dim Ordine As OrdineProduzione = RecuperaRigaOrdineProduzione(DBdata, DBdataTran, Fase.ChiaveOrdine, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
                If Ordine.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaOrdineProduzione")

                Dim StatoOrdine As StatoOrdineProduzione
                StatoOrdine = Ordine.StatoOrdine
                'se mi sono eliminato l'ultima riga controllo imposto lo stato confermato
                If (Ordine.QuantitaProgrammata - Fase.Quantita = 0) Then
                    StatoOrdine = StatoOrdineProduzione.Confermato
                End If

                'Aggiorno l'avanzamento dell'ordine di produzione
                If Not AggiornaAvanzamentoOrdineProduzione(DBdataRead, DBdata, DBdataTran, Fase.ChiaveOrdine, False) Then Throw New Exception("er_AggiornaAvanzamentoOrdineProduzione")
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

#End Region

#Region "Funzioni Pubbliche - Note Fasi di Produzione"

    ''' <summary>
    ''' Inserisce una nota su una Fase di produzione.
    ''' </summary>
    Public Function InserisciNotaFaseDiProd(ByVal ChiaveFase As Integer, ByVal ChiaveOridne As Integer, ByVal Nota As String) As Boolean

        ' Wrapper that runs the note insert in its own transaction. The ChiaveOridne argument is
        ' passed through as the order key.
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()

            If Not InserisciNotaFaseDiProd(DBdata, DBdataTran, ChiaveFase, ChiaveOridne, Nota) Then Throw New Exception("er_InserisciNotaFaseDiProd")

            DBdataTran.Commit()
            DBdata.Close()
            Return True

        Catch ex As Exception
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> 0 Then DBdata.Close()
        End Try

    End Function

    ''' <summary>
    ''' Inserisce una nota su una Fase di produzione.
    ''' </summary>
    Public Function InserisciNotaFaseDiProd(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveFase As Integer,
                                            ByVal ChiaveOrdine As Integer, ByVal Nota As String) As Boolean

        Try
            ' The Hashtable gives the key columns stored with the note. Each note row is linked to
            ' both its order and its phase through CHIAVEORDINE and CHIAVEFASE.
            Dim FunzioniComm As New FunzioniCommenti(Login)
            Dim _Chiavi As New Hashtable
            _Chiavi.Add("CHIAVEORDINE", ChiaveOrdine)
            _Chiavi.Add("CHIAVEFASE", ChiaveFase)
            Dim _Ris As Integer = FunzioniComm.InserisciNuovoCommento(DBdata, DBdataTran, "dt_ordprz_fasi_note", _Chiavi, Nota, True, "", False, "", False)
            ' Only a positive result from InserisciNuovoCommento counts as a successful insert.
            If _Ris <= 0 Then Throw New Exception("er_InserisciNuovoCommento")

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Elimina una nota da una Fase di produzione.
    ''' </summary>
    Public Function EliminaNotaFaseDiProd(ByVal Chiave As Integer) As Boolean

        ' Wrapper that deletes a single note in its own transaction.
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()

            If Not EliminaNotaFaseDiProd(DBdata, DBdataTran, Chiave) Then Throw New Exception("er_EliminaNotaFaseDiProd")

            DBdataTran.Commit()
            DBdata.Close()
            Return True

        Catch ex As Exception
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> 0 Then DBdata.Close()
        End Try

    End Function

    ''' <summary>
    ''' Elimina una nota da una Fase di produzione.
    ''' </summary>
    Public Function EliminaNotaFaseDiProd(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer) As Boolean

        Try
            Dim FunzioniComm As New FunzioniCommenti(Login)
            Dim [ParamArray] As New Collections.Specialized.StringCollection
            ' The filter is on CHIAVE of the note row, so only that one note is targeted.
            [ParamArray].Add("CHIAVE=" & Chiave)
            Dim _Ris As Boolean = FunzioniComm.EliminaCommento(DBdata, DBdataTran, "dt_ordprz_fasi_note", [ParamArray])
            If Not _Ris Then Throw New Exception("er_InserisciNuovoCommento")

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Elimina tutte le note relative ad una fase.
    ''' </summary>
    Public Function EliminaNoteFaseDiProdDaChiaveFase(ByVal ChiaveFase As Integer) As Boolean

        ' Wrapper that deletes all of a phase's notes in its own transaction.
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()

            If Not EliminaNoteFaseDiProdDaChiaveFase(DBdata, DBdataTran, ChiaveFase) Then Throw New Exception("er_EliminaNoteFaseDiProdDaChiaveFase")

            DBdataTran.Commit()
            DBdata.Close()
            Return True

        Catch ex As Exception
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> 0 Then DBdata.Close()
        End Try

    End Function

    ''' <summary>
    ''' Elimina tutte le note relative ad una fase.
    ''' </summary>
    Public Function EliminaNoteFaseDiProdDaChiaveFase(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveFase As Integer) As Boolean

        Try
            Dim FunzioniComm As New FunzioniCommenti(Login)
            Dim [ParamArray] As New Collections.Specialized.StringCollection
            ' The filter is on CHIAVEFASE, so every note of the phase is targeted in one call.
            [ParamArray].Add("CHIAVEFASE=" & ChiaveFase)
            If Not FunzioniComm.EliminaCommento(DBdata, DBdataTran, "dt_ordprz_fasi_note", [ParamArray]) Then Throw New Exception("er_InserisciNuovoCommento")

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Elimina tutte le note relative a un ordine.
    ''' </summary>
    Public Function EliminaNoteFaseDiProdDaChiaveOrdine(ByVal ChiaveOrdine As Integer) As Boolean

        ' Wrapper that deletes all notes of an order's phases in its own transaction.
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()

            If Not EliminaNoteFaseDiProdDaChiaveOrdine(DBdata, DBdataTran, ChiaveOrdine) Then Throw New Exception("er_EliminaNoteFaseDiProdDaChiaveOrdine")

            DBdataTran.Commit()
            DBdata.Close()
            Return True

        Catch ex As Exception
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> 0 Then DBdata.Close()
        End Try

    End Function

    ''' <summary>
    ''' Elimina tutte le note relative a un ordine.
    ''' </summary>
    Public Function EliminaNoteFaseDiProdDaChiaveOrdine(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction,
                                                        ByVal ChiaveOrdine As Integer) As Boolean

        Try
            Dim FunzioniComm As New FunzioniCommenti(Login)
            Dim [ParamArray] As New Collections.Specialized.StringCollection
            ' The filter is on CHIAVEORDINE, which reaches the notes of all phases belonging to
            ' the order.
            [ParamArray].Add("CHIAVEORDINE=" & ChiaveOrdine)
            Dim _Ris As Boolean = FunzioniComm.EliminaCommento(DBdata, DBdataTran, "dt_ordprz_fasi_note", [ParamArray])
            If Not _Ris Then Throw New Exception("er_InserisciNuovoCommento")

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

#End Region

#Region "Funzioni Pubbliche - Avanzamento Fasi di Produzione"

    ''' <summary>
    ''' Aggiorna l'avanzamento della fase di produzione.
    ''' </summary>
    Public Function AggiornaAvanzamentoFaseDiProduzione(ByVal ChiaveFase As Integer) As Boolean

        ' Wrapper that recalculates one phase in its own transaction and commits only on success.
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()

            If Not AggiornaAvanzamentoFaseDiProduzione(DBdata, DBdataTran, ChiaveFase) Then Throw New Exception("er_AggiornaAvanzamentoFaseDiProduzione")

            DBdataTran.Commit()
            DBdata.Close()
            Return True

        Catch ex As Exception
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> 0 Then DBdata.Close()
        End Try

    End Function

    ''' <summary>
    ''' Aggiorna l'avanzamento della fase di produzione.
    ''' </summary>
    ''' <remarks>
    ''' Prevede anche l'aggiornamento dell'avanzamento dell'ordine e del componente dell'ordine.
    ''' </remarks>
    Public Function AggiornaAvanzamentoFaseDiProduzione(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction,
                                                        ByVal ChiaveFase As Integer) As Boolean

        ' The phase is read first, because its OperazioneEsterna flag selects where the figures
        ' come from and its Quantita is the target that the produced and delivered totals are
        ' compared against.
        Try
            'Recupero la fase di produzione che sto aggiornando
            Dim _Fase As FasediProduzione = RecuperaFasediProduzione(DBdata, DBdataTran, ChiaveFase)
            If _Fase.Chiave <= 0 Then Throw New Exception("er_RecuperaFasediProduzione_" & ChiaveFase)

            ' The state starts as Confermato and stays that way when nothing has been produced and
            ' no program is active.
            Dim _Stato_C As StatoOrdineProduzione = StatoOrdineProduzione.Confermato
            Dim _QtaProg As Decimal = 0
            Dim _QtaProd As Decimal = 0
            Dim _QtaCont As Decimal = 0
            Dim _QtaScarti As Decimal = 0
            Dim _QtaRecupero As Decimal = 0
            Dim _QtaNonRecupe As Decimal = 0
            Dim _QtaVersata As Decimal = 0
            Dim _TotOre As Decimal = 0
            Dim _TotOrePausaOR As Decimal = 0
            Dim _TotOrePausaST As Decimal = 0

            ' For an outsourced phase, figures come from the subcontracting order rows linked to
            ' the phase. Programmed is the sum of row quantities, and both produced and delivered
            ' equal the received quantity. Control, scrap, recovery and hour totals stay zero.
            If _Fase.OperazioneEsterna Then

                Dim _FunzOrdC As New FunzioniOrdiniContoLavoro(Login)
                Dim _ColRow As ArrayList = _FunzOrdC.RecuperaRigheOrdineContoLavotoDaChiaveFaseProduzione(DBdata, DBdataTran, ChiaveFase)
                For Each _Row As FunzioniOrdiniContoLavoro.RigaOrdineContoLavoro In _ColRow
                    _QtaProg += _Row.Quantita
                    _QtaProd += _Row.QuantitaRicevuta
                    _QtaVersata += _Row.QuantitaRicevuta
                Next

                ' Example: for a phase of 100 with rows receiving 40 and 30, 70 is received, so
                ' the state is InProduzione. Receipts of 60 and 50 give 110, which is at least
                ' 100, so the state is FinitoConfermato.
                If _QtaVersata >= _Fase.Quantita Then
                    _Stato_C = StatoOrdineProduzione.FinitoConfermato
                ElseIf _QtaProd > 0 Then
                    _Stato_C = StatoOrdineProduzione.InProduzione
                End If

            Else
                'recupero i programmi di produzione della fase.
                Dim _C_Prod As ArrayList = RecuperaProgrammaProduzioneDaChiaveFase(DBdata, DBdataTran, ChiaveFase)
                For Each _Prog As ProgrammaProduzione In _C_Prod
                    'non calcolo le previsioni
                    If _Prog.StatoProgramma <> StatoOrdineProduzione.Previsione Then
                        _QtaProg += _Prog.Quantita
                        _QtaProd += _Prog.QuantitaProdotta
                        _QtaCont += _Prog.QuantitaControllata
                        _QtaScarti += _Prog.QuantitaScarti
                        _QtaRecupero += _Prog.QuantitaRecuperata
                        _QtaNonRecupe += _Prog.QuantitaNonRecuperata
                        _QtaVersata += _Prog.QuantitaVersata
                        _TotOre += _Prog.TotaleOre
                        _TotOrePausaOR += _Prog.TotOrePausaOr
                        _TotOrePausaST += _Prog.TotOrePausaSt

                        'Calcolo lo stato globale
                        If _Stato_C = StatoOrdineProduzione.Confermato Then
                            If _Prog.StatoProgramma = StatoOrdineProduzione.Pausa Then
                                _Stato_C = StatoOrdineProduzione.Pausa
                            ElseIf _Prog.StatoProgramma = StatoOrdineProduzione.Incorso Then
                                _Stato_C = StatoOrdineProduzione.Incorso
                            ElseIf _Prog.StatoProgramma = StatoOrdineProduzione.InProduzione Then
                                _Stato_C = StatoOrdineProduzione.InProduzione
                            End If
                        End If
                    End If
                Next

                'Controllo l'avanzamento della Fase
                If _Stato_C = StatoOrdineProduzione.Confermato Then
                    If _QtaProd >= _Fase.Quantita Then
                        If _QtaProd = (_QtaVersata + _QtaNonRecupe) AndAlso _QtaVersata >= _Fase.Quantita Then
                            _Stato_C = StatoOrdineProduzione.FinitoConfermato
                        Else
                            _Stato_C = StatoOrdineProduzione.InProduzione
                        End If
                    ElseIf _QtaProd > 0 Then
                        _Stato_C = StatoOrdineProduzione.InProduzione
                    End If
                End If
            End If

            'Aggiorno la fase di produzione
            If Not AggiornaAvanzamentoFaseDiProduzione_Dati(DBdata, DBdataTran, ChiaveFase, _QtaProg, _QtaProd, _QtaCont,
                                                            _QtaScarti, _QtaRecupero, _QtaNonRecupe,
                                                            _QtaVersata, _TotOre, _TotOrePausaOR, _TotOrePausaST, _Stato_C) Then Throw New Exception("et_AggiornaAvanzamentoFaseDiProduzione_Dati")

            'Se allo stato finito elimino il carico di produzione previsto
            If _Stato_C = StatoOrdineProduzione.FinitoConfermato Then
                If Not EliminaCaricoProduzionePrevistoFase(DBdata, DBdataTran, ChiaveFase) Then Throw New Exception("er_EliminaCaricoProduzionePrevistoFase_" & ChiaveFase)
            End If

            Return True

        Catch ex As Exception
            ' Returns False without rolling back. The wrapper, or the caller that owns the
            ' transaction, must undo the partial writes.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

#End Region

End Class
