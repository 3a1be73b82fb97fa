Imports System.Data.Odbc

''' <summary>
''' Catalogue of scrap actions in an_prz_actscarti and processing of scrap movements in dt_maga_mov.
''' Overloads without a connection open their own, commit only when the inner overload returns True,
''' and roll back otherwise. Overloads taking DBdata and DBdataTran never commit or roll back.
''' </summary>
Public Class FunzioniScarti

    Private Login As TelnoVan.TelnoVan.StrutturaLogin
    Private Utility As TelnoVan.TelnoVan

    Sub New(ByVal LoginValue As TelnoVan.TelnoVan.StrutturaLogin)

        Login = LoginValue
        Utility = New TelnoVan.TelnoVan(Login)

    End Sub

    ''' <summary>
    ''' Maps the current row onto an AzioneScarti. Boolean.Parse accepts only "true" or "false", in
    ''' any case, which matches the lowercase text written by the insert and update. Any other value
    ''' throws and is logged, and Nothing comes back, which for a structure is an instance with
    ''' every field empty or False.
    ''' </summary>
    Private Function RiempiStrutturaAzioneScarti(ByVal RigheDati As IEnumerator) As AzioneScarti

        Try

            Dim ActScarti As New AzioneScarti

            ActScarti.Codice = RigheDati.Current("CODICE")
            ActScarti.Descrizione = RigheDati.Current("DESCRIZIONE")
            ActScarti.NonScaricareMagaOri = False
            ' Appending "" turns DBNull or Nothing into an empty string, so a blank or null column
            ' leaves the flag False instead of reaching Boolean.Parse.
            If (RigheDati.Current("NONSCARICAREMAGAORI") & "").trim <> "" Then
                ActScarti.NonScaricareMagaOri = Boolean.Parse(RigheDati.Current("NONSCARICAREMAGAORI"))
            End If
            ActScarti.NonCaricareMagaDest = False
            If (RigheDati.Current("NONCARICAREMAGADEST") & "").trim <> "" Then
                ActScarti.NonCaricareMagaDest = Boolean.Parse(RigheDati.Current("NONCARICAREMAGADEST"))
            End If
            ActScarti.MagazzinoDestinazione = RigheDati.Current("MAGAZZINODESTINAZIONE")
            ActScarti.CausaleCaricoMagazzino = RigheDati.Current("CAUSALECARICOMAGAZZINO")
            ActScarti.Note = RigheDati.Current("NOTE")

            Return ActScarti

        Catch Err As Exception

            Utility.LogRecord(Err, Login.Utente)
            Return Nothing

        End Try

    End Function

    ''' <summary>
    ''' Uses a connection of its own and no transaction.
    ''' </summary>
    Public Function RecuperaAzioneScarti(ByVal Codice As String) As AzioneScarti

        Dim DBdata As New OdbcConnection

        Try

            DBdata.ConnectionString = Login.DBAziendaString

            DBdata.Open()
            Return RecuperaAzioneScarti(DBdata, Nothing, Codice)

        Catch Err As Exception

            Utility.LogRecord(Err, Login.Utente)
            Return Nothing

        Finally

            ' A State of 0 is ConnectionState.Closed, so only a connection the Try left open gets
            ' closed here.
            If DBdata.State <> 0 Then
                DBdata.Close()
            End If

        End Try

    End Function
    Public Function RecuperaAzioneScarti(ByRef DBdata As OdbcConnection, ByVal Codice As String) As AzioneScarti

        Try

            Return RecuperaAzioneScarti(DBdata, Nothing, Codice)

        Catch Err As Exception

            Utility.LogRecord(Err, Login.Utente)
            Return Nothing

        End Try

    End Function

    ''' <summary>
    ''' Returns an instance with an empty Codice when no row matches, so callers test Codice for
    ''' blank rather than for Nothing. Rows with an empty DITTA are shared by every company and are
    ''' matched alongside the current company's rows.
    ''' </summary>
    Public Function RecuperaAzioneScarti(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Codice As String) As AzioneScarti

        Try

            Dim ActScarti As New AzioneScarti
            Dim SQLString As String = "SELECT * FROM an_prz_actscarti" _
                                    & " WHERE (DITTA='' OR DITTA='" & Login.Azienda & "')" _
                                    & " AND CODICE=?" _
                                    & " ORDER BY DITTA"

            Dim cmd As OdbcCommand = Nothing
            ' When a transaction is open on the connection the command must carry it, or ADO.NET
            ' refuses to execute; the other branch serves callers with a plain connection.
            If DBdataTran Is Nothing Then
                cmd = New OdbcCommand(SQLString, DBdata)
            Else
                cmd = New OdbcCommand(SQLString, DBdata, DBdataTran)
            End If
            cmd.Parameters.AddWithValue("CODICE", Codice & "")

            Dim da As New OdbcDataAdapter(cmd)
            Dim dt As New DataTable

            da.Fill(dt)
            Dim riga As IEnumerator = dt.Rows.GetEnumerator
            'Legge solo una riga
            While riga.MoveNext
                ' If both a shared row and a company row carry the code, the last row returned
                ' wins; ORDER BY DITTA puts the company row last, so it prevails.
                ActScarti = RiempiStrutturaAzioneScarti(riga)
            End While

            Return ActScarti

        Catch Err As Exception

            Utility.LogRecord(Err, Login.Utente)
            Return Nothing

        End Try

    End Function
    ''' <summary>
    ''' Opens its own connection and transaction, and nothing is kept unless the inner insert
    ''' reports success.
    ''' </summary>
    Public Function InserisciAzioneScarti(ByVal Codice As String, ByVal Descrizione As String,
                                          ByVal NonScaricareMagaOri As Boolean, ByVal NonCaricareMagaDest As Boolean,
                                          ByVal MagazzinoDestinazione As String,
                                          ByVal CausaleCaricoMagazzino As String,
                                          ByVal Note As String) As Boolean

        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()

            Dim blnResult As Boolean = InserisciAzioneScarti(DBdata, DBdataTran, Codice, Descrizione, NonScaricareMagaOri, NonCaricareMagaDest, MagazzinoDestinazione, CausaleCaricoMagazzino, Note)
            'Solo se l'inserimento è andato correttamente apporto le modifiche
            If Not blnResult Then Throw New Exception("er_InserisciAzioneScarti")
            DBdataTran.Commit()
            DBdata.Close()

            Return True

        Catch Err As Exception

            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If

            Utility.LogRecord(Err, "PWNET")
            Return False

        Finally

            If DBdata.State <> 0 Then
                DBdata.Close()
            End If

        End Try

    End Function
    ''' <summary>
    ''' Inserts one action for the current company, storing the flags as the text 'true' or 'false'.
    ''' Exactly one affected row is required; any other count returns False and leaves the rollback
    ''' to the owner of DBdataTran.
    ''' </summary>
    Public Function InserisciAzioneScarti(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Codice As String, ByVal Descrizione As String, ByVal NonScaricareMagaOri As Boolean, ByVal NonCaricareMagaDest As Boolean,
                                          ByVal MagazzinoDestinazione As String,
                                          ByVal CausaleCaricoMagazzino As String,
                                          ByVal Note As String) As Boolean

        Try

            'Queste istruzioni generano l'SQL necessario per l'inserimento nel DB
            Dim SQLString As String = "INSERT INTO an_prz_actscarti (INUSE,USERINUSE,PRGINUSE,PWUTENTE,PWPROGRAMMA,DITTA,STATO,"
            SQLString &= "CODICE,DESCRIZIONE,NONSCARICAREMAGAORI,NONCARICAREMAGADEST,MAGAZZINODESTINAZIONE,CAUSALECARICOMAGAZZINO,NOTE)"
            SQLString &= " VALUES(0,'','','" & Login.Utente & "','','" & Login.Azienda & "',''," _
                        & "'" & Utility.ValidateString(Codice, TelnoVan.TelnoVan.MatchType.StringaSQL) & "'," _
                        & "'" & Utility.ValidateString(Descrizione, TelnoVan.TelnoVan.MatchType.StringaSQL) & "'," _
                        & "'" & NonScaricareMagaOri.ToString.ToLower & "'," _
                        & "'" & NonCaricareMagaDest.ToString.ToLower & "'," _
                        & "'" & Utility.ValidateString(MagazzinoDestinazione, TelnoVan.TelnoVan.MatchType.StringaSQL) & "'," _
                        & "'" & Utility.ValidateString(CausaleCaricoMagazzino, TelnoVan.TelnoVan.MatchType.StringaSQL) & "'," _
                        & "'" & Utility.ValidateString(Note & "", TelnoVan.TelnoVan.MatchType.StringaSQL) & "')"

            Dim DBCommand As OdbcCommand = New OdbcCommand(SQLString, DBdata, DBdataTran)
            ' Execute command
            Dim RecordAggiornati As Integer = DBCommand.ExecuteNonQuery()
            If RecordAggiornati <> 1 Then Throw New Exception("er_AnalisiLaboratorio")

            Return True

        Catch Err As Exception

            Utility.LogRecord(Err, "PWNET")
            Return False

        End Try

    End Function

    Public Function ModificaAzioneScarti(ByVal Codice As String, ByVal Descrizione As String, ByVal NonScaricareMagaOri As Boolean, ByVal NonCaricareMagaDest As Boolean, ByVal MagazzinoDestinazione As String, ByVal CausaleCaricoMagazzino As String, ByVal Note As String) As Boolean

        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try

            DBdata.ConnectionString = Login.DBAziendaString

            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()

            Dim blnResult As Boolean = ModificaAzioneScarti(DBdata, DBdataTran, Codice, Descrizione, NonScaricareMagaOri, NonCaricareMagaDest, MagazzinoDestinazione, CausaleCaricoMagazzino, Note)
            'Solo se l'inserimento è andato correttamente apporto le modifiche
            If Not blnResult Then Throw New Exception("er_ModificaAzioneScarti")
            DBdataTran.Commit()
            DBdata.Close()

            Return True

        Catch Err As Exception

            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If

            Utility.LogRecord(Err, "PWNET")
            Return False

        Finally

            If DBdata.State <> 0 Then
                DBdata.Close()
            End If

        End Try

    End Function
    ''' <summary>
    ''' Updates the action matched by CODICE and DITTA, preferring the current company's row over the
    ''' shared one, and stamps PWDATA, PWUTENTE and PWPROGRAMMA. If the affected count is not 1 the
    ''' method returns False. The rows already changed stay in the transaction until the caller rolls back.
    ''' </summary>
    Public Function ModificaAzioneScarti(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Codice As String, ByVal Descrizione As String, ByVal NonScaricareMagaOri As Boolean, ByVal NonCaricareMagaDest As Boolean, ByVal MagazzinoDestinazione As String, ByVal CausaleCaricoMagazzino As String, ByVal Note As String) As Boolean

        Try

            Dim SQLString As String
            SQLString = "UPDATE an_prz_actscarti"
            SQLString &= " SET PWDATA=CURRENT_TIMESTAMP,"
            SQLString &= " PWUTENTE='" & Login.Utente & "',"
            SQLString &= " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            SQLString &= " DESCRIZIONE='" & Utility.ValidateString(Descrizione, TelnoVan.TelnoVan.MatchType.StringaSQL) & "',"
            SQLString &= " NONSCARICAREMAGAORI='" & NonScaricareMagaOri.ToString.ToLower & "',"
            SQLString &= " NONCARICAREMAGADEST='" & NonCaricareMagaDest.ToString.ToLower & "',"
            SQLString &= " MAGAZZINODESTINAZIONE='" & Utility.ValidateString(MagazzinoDestinazione, TelnoVan.TelnoVan.MatchType.StringaSQL) & "',"
            SQLString &= " CAUSALECARICOMAGAZZINO='" & Utility.ValidateString(CausaleCaricoMagazzino, TelnoVan.TelnoVan.MatchType.StringaSQL) & "',"
            SQLString &= " NOTE='" & Utility.ValidateString(Note & "", TelnoVan.TelnoVan.MatchType.StringaSQL) & "'"
            SQLString &= " WHERE DITTA=? AND CODICE=?"

            Dim DBCommand As OdbcCommand = New OdbcCommand(SQLString, DBdata, DBdataTran)
            DBCommand.Parameters.AddWithValue("DITTA", DittaAzioneScarti(DBdata, DBdataTran, Codice))
            DBCommand.Parameters.AddWithValue("CODICE", Codice & "")
            Dim RecordAggiornati As Integer = DBCommand.ExecuteNonQuery()
            If RecordAggiornati <> 1 Then Throw New Exception("er_ModificaAnalisiLaboratorio")

            Return True

        Catch Err As Exception

            Utility.LogRecord(Err, "PWNET")
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Returns the current company when it has its own row for the code, otherwise the empty
    ''' DITTA of the shared rows.
    ''' </summary>
    Private Function DittaAzioneScarti(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Codice As String) As String
        Dim cmd As New OdbcCommand("SELECT COUNT(*) FROM an_prz_actscarti WHERE DITTA=? AND CODICE=?", DBdata, DBdataTran)
        cmd.Parameters.AddWithValue("DITTA", Login.Azienda & "")
        cmd.Parameters.AddWithValue("CODICE", Codice & "")
        If CInt(cmd.ExecuteScalar()) > 0 Then Return Login.Azienda
        Return ""
    End Function

    Public Function EliminaAzioneScarti(ByVal Codice As String) As Boolean

        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()

            Dim blnResult As Boolean = EliminaAzioneScarti(DBdata, DBdataTran, Codice)
            'Solo se l'inserimento è andato correttamente apporto le modifiche
            If Not blnResult Then Throw New Exception("er_EliminaAzioneScarti")
            DBdataTran.Commit()
            DBdata.Close()

            Return True

        Catch Err As Exception

            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If

            Utility.LogRecord(Err, Login.Utente)
            Return False

        Finally

            If DBdata.State <> 0 Then
                DBdata.Close()
            End If

        End Try

    End Function
    ''' <summary>
    ''' The row to remove is identified by CODICE and DITTA, preferring the current company's row
    ''' over the shared one, and DeleteRecord must report exactly one
    ''' row or the method returns False.
    ''' </summary>
    Public Function EliminaAzioneScarti(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Codice As String) As Boolean

        Try

            'Parte non effettuata chiave primaria composta
            Dim CondizioneWhere As New System.Collections.Specialized.StringCollection

            CondizioneWhere.Add("DITTA='" & DittaAzioneScarti(DBdata, DBdataTran, Codice) & "'")
            CondizioneWhere.Add("CODICE='" & Utility.ValidateString(Codice & "", TelnoVan.TelnoVan.MatchType.StringaSQL) & "'")

            Dim RecordAggiornati As Integer = Utility.DeleteRecord(DBdata, DBdataTran, "an_prz_actscarti", CondizioneWhere, True)
            If RecordAggiornati <> 1 Then Throw New Exception("er_DeleteRecord")
            Return True

        Catch Err As Exception

            Utility.LogRecord(Err, Login.Utente)
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Opens two connections. DBdata carries the transaction for the movement query and every
    ''' write, while dbDataRead serves lookups outside it. All selected rows go through one
    ''' transaction, so a failure on any row also rolls back the movements and ANALIZZATO flags of
    ''' the rows before it.
    ''' </summary>
    Public Function AnalizzaScarto(ByVal CodiceProdotto As String, ByVal ChiaveOrdineProd As Integer, ByVal ChiaveMovimento As Integer, ByVal CodiceAzioneScarti As String, ByVal DataAzione As Integer) As Boolean

        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Dim dbDataRead As New OdbcConnection

        Try

            DBdata.ConnectionString = Login.DBAziendaString

            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()

            dbDataRead.ConnectionString = Login.DBAziendaString
            dbDataRead.Open()

            Dim blnResult As Boolean = AnalizzaScarto(dbDataRead, DBdata, DBdataTran, CodiceProdotto, ChiaveOrdineProd, ChiaveMovimento, CodiceAzioneScarti, DataAzione)
            'Solo se l'inserimento è andato correttamente apporto le modifiche
            If Not blnResult Then Throw New Exception("er_AnalizzaScarto")
            DBdataTran.Commit()
            DBdata.Close()
            dbDataRead.Close()

            Return True

        Catch Err As Exception

            If DBdataTran IsNot Nothing Then
                ' Undoes everything the inner overload wrote before failing, including rows it had
                ' already processed.
                DBdataTran.Rollback()
            End If

            Utility.LogRecord(Err, Login.Utente)
            Return False

        Finally

            If DBdata.State <> 0 Then
                DBdata.Close()
            End If

            If dbDataRead.State <> 0 Then
                dbDataRead.Close()
            End If

        End Try

    End Function
    ''' <summary>
    ''' For each selected scrap movement, optionally unloads the product from the scrap warehouse,
    ''' then optionally loads it into the action's destination warehouse, then marks the movement
    ''' ANALIZZATO. Returns False on the first failure without rolling back, so the owner of
    ''' DBdataTran must roll back.
    ''' </summary>
    Public Function AnalizzaScarto(ByRef dbDataRead As OdbcConnection, ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceProdotto As String, ByVal ChiaveOrdineProd As Integer, ByVal ChiaveMovimento As Integer, ByVal CodiceAzioneScarti As String, ByVal DataAzione As Integer) As Boolean

        Try

            Dim FunzProd As New FunzioniProdotti(Login)
            Dim FunzMagazzino As New FunzioniMagazzino(Login)

            'Controllo prima di tutto che esista la causale di tipo versamento scarti per la produzione
            Dim CausaleScarti As FunzioniMagazzino.CausaliMovimentoMagazzino = FunzMagazzino.RecuperaCausaleMovimentoDaComportamentoCausale(dbDataRead, FunzioniMagazzino.ComportamentoCausale.VersamentoScartiProduzione)
            If (CausaleScarti.Codice & "").Trim = "" Then
                Throw New Exception("er_CausaliMovimentoMagazzino")
            End If

            Dim CodMagazzinoScarti As String = ""
            ' The scrap warehouse is a company parameter; without it there is nothing to select,
            ' and the method stops before any write.
            If Login.ParametriAziendali.ContainsKey("MAGAZZINOSCARTI") AndAlso (Login.ParametriAziendali("MAGAZZINOSCARTI") & "").trim <> "" Then
                CodMagazzinoScarti = Login.ParametriAziendali("MAGAZZINOSCARTI")
            Else
                Throw New Exception("er_MAGAZZINOSCARTI")
            End If

            'controllo l'azione dello SCARTO
            Dim ActScarti As AzioneScarti = RecuperaAzioneScarti(DBdata, DBdataTran, CodiceAzioneScarti)
            ' RecuperaAzioneScarti returns an empty Codice both for an unknown code and for a read
            ' error, so both stop the run here.
            If (ActScarti.Codice & "").Trim = "" Then
                Throw New Exception("er_CodiceAzioneScarti")
            End If

            'Recupera righe magazzino da elaborare
            Dim ParametroProdotto As String = Nothing
            Dim SQLstring As String = "SELECT PRODOTTO,UM,QUANTITA,CHIAVEORDINE,NUMEROORDINE,DATAORDINE,DATA,CHIAVE FROM dt_maga_mov"
            SQLstring &= " WHERE DITTA='" & Login.Azienda & "' AND ANALIZZATO=0"
            SQLstring &= " AND MAGAZZINO='" & CodMagazzinoScarti & "'"
            SQLstring &= " AND CAUSALE='" & CausaleScarti.Codice & "'"
            SQLstring &= " AND TIPOORDINE='P' AND CHIAVEORDINE>0" 'CHIAVEORDINE>0 già selezionato all'interno in fase di caricamento dell'estratto conto a magazzino
            ' The filters are exclusive and tried in order: movement key, then production order
            ' key, then product code. With none of them set, every pending scrap movement of the
            ' company in the scrap warehouse is processed. The two keys are integers, so only the
            ' product code goes through a parameter.
            If ChiaveMovimento > 0 Then
                SQLstring &= " AND CHIAVE=" & ChiaveMovimento
            ElseIf ChiaveOrdineProd > 0 Then 'Prima controllo chiave ordine e poi numeroordine perchè anagrafica di collegamento
                SQLstring &= " AND TIPOORDINE='P' AND CHIAVEORDINE=" & ChiaveOrdineProd
            ElseIf (CodiceProdotto & "").Trim <> "" Then
                SQLstring &= " AND PRODOTTO=?"
                ParametroProdotto = CodiceProdotto
            End If

            Dim cmd As OdbcCommand = New OdbcCommand(SQLstring, DBdata, DBdataTran)
            If ParametroProdotto IsNot Nothing Then cmd.Parameters.AddWithValue("PRODOTTO", ParametroProdotto)
            Dim da As New OdbcDataAdapter(cmd)
            Dim dt As New DataTable
            ' Fill loads every row before the loop starts, so the same connection can run the
            ' inserts and updates inside the loop with no reader open on it.
            da.Fill(dt)

            Dim riga As IEnumerator = dt.Rows.GetEnumerator
            While riga.MoveNext

                ' Stays 0 when the unload is skipped, so a later load is then linked to 0 instead
                ' of to an unload movement.
                Dim ChiaveMovCarico As Integer = 0

                'Controllo se devo effettuare uno scarico di magazzino
                If ActScarti.NonScaricareMagaOri = False Then
                    ' The scrap movement's key is passed as the link of the unload, tying it back
                    ' to the movement being analysed.
                    Dim ChiaveMovScarico As Integer = riga.Current("CHIAVE")
                    'Scarico il prodotto dal magazzino di origine
                    ChiaveMovCarico = FunzMagazzino.InserisciMovimentoMagazzinoConComportamentoCausale(dbDataRead, DBdata, DBdataTran, CodMagazzinoScarti, riga.Current("PRODOTTO"), FunzioniMagazzino.ComportamentoCausale.ScartiScaricoPerAnalisi,
                                                                                                       riga.Current("UM"), riga.Current("QUANTITA"), 0, DataAzione,
                                                                                                       "", "", Nothing, Nothing, "", Nothing, TelnoVan.TelnoVan.TipoDDT.DDT_ENTE, Nothing, Nothing, "", Nothing, TelnoVan.TelnoVan.TipoOrdine.NON_FISCALE_ENTE, Nothing, Nothing, TelnoVan.TelnoVan.TipoFattura.FISC_LORDO,
                                                                                                       "", 0, "", 0, ChiaveMovScarico, "", 0, 0, 0, 0, "", "", "", 0)
                    ' The insert returns the new movement key; zero or negative is treated as
                    ' failure.
                    If ChiaveMovCarico <= 0 Then Throw New Exception("er_ChiaveMovScarico")
                End If

                'Controllo se devo effettuare un carico di magazzino
                If ActScarti.NonCaricareMagaDest = False AndAlso (ActScarti.MagazzinoDestinazione & "").Trim <> "" Then

                    Dim ChiaveMovDaLegare As Integer = ChiaveMovCarico 'Se effettuato lo scarico da magazzino di origine collego questo carico allo scarico poi sempre dal carico verso lo scarico

                    'Controllo se esiste una causale di magazzino collegata all'azione dello scarto
                    If (ActScarti.CausaleCaricoMagazzino & "").Trim <> "" Then
                        ' Looked up inside the transaction on every row; an action naming a causal
                        ' that does not exist stops the whole run.
                        Dim CausaleCarico As FunzioniMagazzino.CausaliMovimentoMagazzino = FunzMagazzino.RecuperaInformazioniCausaliMovimentoMagazzino(DBdata, DBdataTran, ActScarti.CausaleCaricoMagazzino)
                        If (CausaleCarico.Codice & "").Trim = "" Then
                            Throw New Exception("er_CausaleCarico")
                        End If
                        'Carico prodotto a magazzino definito nell'azione dello scarto con la causale definita nell'azione dello scarto
                        Dim ChiaveNuovoMov As Integer = FunzMagazzino.InserisciMovimentoMagazzino(DBdata, DBdataTran, ActScarti.MagazzinoDestinazione,
                                                                                                  CStr(riga.Current("PRODOTTO")), CausaleCarico, CStr(riga.Current("UM")), CDbl(riga.Current("QUANTITA")), 0, DataAzione,
                                                                                                    "", "", 0, 0, 0, 0, "", Nothing, TelnoVan.TelnoVan.TipoDDT.DDT_ENTE, Nothing, Nothing, "", Nothing, TelnoVan.TelnoVan.TipoOrdine.NON_FISCALE_ENTE, Nothing, Nothing, TelnoVan.TelnoVan.TipoFattura.FISC_LORDO,
                                                                                                  "", 0, "", 0, ChiaveMovDaLegare, "", 0, 0, 0, 0, "", "", "", 0)
                        If ChiaveNuovoMov <= 0 Then Throw New Exception("er_ChiaveMovCarico")
                    Else
                        'Carico prodotto a magazzino definito nell'azione dello scarto con la causale di tipo carico scarto da analisi
                        Dim ChiaveNuovoMov As Integer = FunzMagazzino.InserisciMovimentoMagazzinoConComportamentoCausale(dbDataRead, DBdata, DBdataTran, ActScarti.MagazzinoDestinazione, CStr(riga.Current("PRODOTTO")),
                                                                                                                         FunzioniMagazzino.ComportamentoCausale.ScartiCaricoDaAnalisi,
                                                                                                                         CStr(riga.Current("UM")), CDbl(riga.Current("QUANTITA")), 0, DataAzione,
                                                                                                    "", "", Nothing, Nothing, "", Nothing, TelnoVan.TelnoVan.TipoDDT.DDT_ENTE, Nothing, Nothing, "", Nothing, TelnoVan.TelnoVan.TipoOrdine.NON_FISCALE_ENTE, Nothing, Nothing, TelnoVan.TelnoVan.TipoFattura.FISC_LORDO,
                                                                                                  "", 0, "", 0, ChiaveMovDaLegare, "", 0, 0, 0, 0, "", "", "", 0)
                        If ChiaveNuovoMov <= 0 Then Throw New Exception("er_ChiaveMovCarico")
                    End If
                End If
                'Setta questo movimento di magazzino come analizzato
                Dim blnresult As Boolean = SettaAnalizzatoMovMagaScarto(DBdata, DBdataTran, riga.Current("CHIAVE"))
                If Not blnresult Then Throw New Exception("er_SettaAnalizzatoMovMagaScarto")

            End While

            Return True

        Catch Err As Exception

            Utility.LogRecord(Err, Login.Utente)
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Returns 0 both when there are no differences and on error, since Nothing converted to
    ''' Integer is 0.
    ''' </summary>
    Public Function ControllaDifferenzeListaComponentiScarti(ByVal CodiceProdotto As String) As Integer

        Dim DBdata As New OdbcConnection

        Try

            DBdata.ConnectionString = Login.DBAziendaString

            DBdata.Open()
            Dim intResult As Integer = ControllaDifferenzeListaComponentiScarti(DBdata, Nothing, CodiceProdotto)
            DBdata.Close()

            Return intResult

        Catch Err As Exception

            Utility.LogRecord(Err, Login.Utente)
            Return Nothing

        Finally

            If DBdata.State <> 0 Then
                DBdata.Close()
            End If

        End Try

    End Function
    ''' <summary>
    ''' Compares the bills of materials of the production orders behind each pending scrap movement
    ''' of the product. The first order with components becomes the reference. An order counts 1 as
    ''' soon as one of its components has no match on product code and exact coefficient in the
    ''' reference. Example: orders A, A, B with B different give 1, because the first A only becomes
    ''' the reference. Components of the reference absent from an order add
    ''' nothing, and an order with no components is never counted.
    ''' </summary>
    Public Function ControllaDifferenzeListaComponentiScarti(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceProdotto As String) As Integer

        Try

            Dim Differenze As Integer = 0

            'Lista componenti di riferimento senza codice prodotto perchè devono essere uguali
            Dim ListaComponentiRiferimento As New ArrayList

            Dim FunzOrdine As New FunzioniOrdiniProduzione(Login)
            Dim FunzMagazzino As New FunzioniMagazzino(Login)

            'Controllo prima di tutto che esista la causale di tipo versamento scarti per la produzione
            '(chiamata già fatta nella lettura precedente, però rifaccio questo controllo per debug)
            Dim CausaleScarti As FunzioniMagazzino.CausaliMovimentoMagazzino = FunzMagazzino.RecuperaCausaleMovimentoDaComportamentoCausale(DBdata, DBdataTran, FunzioniMagazzino.ComportamentoCausale.VersamentoScartiProduzione)
            If (CausaleScarti.Codice & "").Trim = "" Then
                Throw New Exception("er_CausaliMovimentoMagazzino")
            End If

            'Recupera righe magazzino da elaborare (anche se hanno il flag di ANALIZZATO già valorizzato non mi interessa)
            Dim SQLstring As String = "SELECT * FROM dt_maga_mov"
            SQLstring &= " WHERE DITTA='" & Login.Azienda & "' AND ANALIZZATO=0"
            ' Unlike the processing methods, a scrap warehouse parameter that is absent does not
            ' throw here; the filter becomes MAGAZZINO=''.
            If Login.ParametriAziendali.ContainsKey("MAGAZZINOSCARTI") AndAlso (Login.ParametriAziendali("MAGAZZINOSCARTI") & "").trim <> "" Then
                SQLstring &= " AND MAGAZZINO='" & Login.ParametriAziendali("MAGAZZINOSCARTI") & "'"
            Else
                SQLstring &= " AND MAGAZZINO=''"
            End If
            SQLstring &= " AND CAUSALE='" & CausaleScarti.Codice & "'"
            SQLstring &= " AND TIPOORDINE='P' AND CHIAVEORDINE>0" 'CHIAVEORDINE>0 già selezionato all'interno in fase di caricamento dell'estratto conto a magazzino
            ' The product filter is always applied here; an empty code is sent as an empty string.
            SQLstring &= " AND PRODOTTO=?"

            Dim cmd As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                cmd = New OdbcCommand(SQLstring, DBdata)
            Else
                cmd = New OdbcCommand(SQLstring, DBdata, DBdataTran)
            End If
            cmd.Parameters.AddWithValue("PRODOTTO", CodiceProdotto & "")

            Dim da As New OdbcDataAdapter(cmd)
            Dim dt As New DataTable
            da.Fill(dt)

            Dim riga As IEnumerator = dt.Rows.GetEnumerator
            While riga.MoveNext

                'Controllo se esiste la scomposizione relativa al prodotto, se mancante per quel prodotto asse non posso effettuare la scomposizione
                Dim ListaComponentiTemporanei As ArrayList = FunzOrdine.RecuperaDistinteOrdine(DBdata, DBdataTran, CInt(riga.Current("CHIAVEORDINE")), "")

                'Controllo se ci sono differenze all'interno di ListaComponentiTemporanei in base al coefficiente e prodotto
                For Each componente As FunzioniOrdiniProduzione.DistintaOrdine In ListaComponentiTemporanei
                    Dim blnTrovato As Boolean = False
                    For Each componenteRiferimento As FunzioniOrdiniProduzione.DistintaOrdine In ListaComponentiRiferimento
                        ' Coefficients are compared with plain equality, so values that differ
                        ' only by rounding count as different.
                        If componente.CodiceProdotto = componenteRiferimento.CodiceProdotto AndAlso componente.Coefficiente = componenteRiferimento.Coefficiente Then
                            blnTrovato = True
                            Exit For
                        End If
                    Next
                    'Se non viene trovato allora aggiungo differenza
                    If Not blnTrovato Then
                        'Aggiorna la lista dei componenti di riferimento se la lista empty
                        If ListaComponentiRiferimento.Count = 0 Then
                            ' Clone makes a shallow copy of the ArrayList.
                            ListaComponentiRiferimento = ListaComponentiTemporanei.Clone
                        Else
                            'Segno la distinta come errata (basta vedere una riga per capire)
                            Differenze += 1
                        End If
                        Exit For
                    End If
                Next

            End While

            Return Differenze

        Catch Err As Exception

            Utility.LogRecord(Err, Login.Utente)
            Return Nothing

        End Try

    End Function
    ''' <summary>
    ''' Uses the same two-connection, single-transaction layout as AnalizzaScarto, so a failure on
    ''' any movement rolls back all of them.
    ''' </summary>
    Public Function ScomponiScarto(ByVal CodiceProdotto As String, ByVal ChiaveOrdineProd As Integer, ByVal ChiaveMovimento As Integer, ByVal ListaComponentiAzioniScarti As Hashtable, ByVal DataAzione As Integer) As Boolean

        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Dim dbDataRead As New OdbcConnection

        Try

            DBdata.ConnectionString = Login.DBAziendaString

            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()

            dbDataRead.ConnectionString = Login.DBAziendaString
            dbDataRead.Open()

            Dim blnResult As Boolean = ScomponiScarto(dbDataRead, DBdata, DBdataTran, CodiceProdotto, ChiaveOrdineProd, ChiaveMovimento, ListaComponentiAzioniScarti, DataAzione)
            'Solo se l'inserimento è andato correttamente apporto le modifiche
            If Not blnResult Then Throw New Exception("er_AnalizzaScarto")
            DBdataTran.Commit()
            DBdata.Close()
            dbDataRead.Close()

            Return True

        Catch Err As Exception

            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If

            Utility.LogRecord(Err, Login.Utente)
            Return False

        Finally

            If DBdata.State <> 0 Then
                DBdata.Close()
            End If

            If dbDataRead.State <> 0 Then
                dbDataRead.Close()
            End If

        End Try

    End Function
    ''' <summary>
    ''' Breaks each selected scrap movement into the components in ListaComponentiAzioniScarti. Its
    ''' keys are FunzioniOrdiniProduzione.DistintaOrdine and its values are the AzioneScarti to
    ''' apply to that component. The same list is applied to every selected movement.
    ''' </summary>
    Public Function ScomponiScarto(ByRef dbDataRead As OdbcConnection, ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceProdotto As String, ByVal ChiaveOrdineProd As Integer, ByVal ChiaveMovimento As Integer, ByVal ListaComponentiAzioniScarti As Hashtable, ByVal DataAzione As Integer) As Boolean

        Try

            Dim FunzProd As New FunzioniProdotti(Login)
            Dim FunzMagazzino As New FunzioniMagazzino(Login)

            'Controllo prima di tutto che esista la causale di tipo versamento scarti per la produzione
            Dim CausaleScarti As FunzioniMagazzino.CausaliMovimentoMagazzino = FunzMagazzino.RecuperaCausaleMovimentoDaComportamentoCausale(dbDataRead, FunzioniMagazzino.ComportamentoCausale.VersamentoScartiProduzione)
            If (CausaleScarti.Codice & "").Trim = "" Then
                Throw New Exception("er_CausaliMovimentoMagazzino")
            End If

            Dim CodMagazzinoScarti As String = ""
            If Login.ParametriAziendali.ContainsKey("MAGAZZINOSCARTI") AndAlso (Login.ParametriAziendali("MAGAZZINOSCARTI") & "").trim <> "" Then
                CodMagazzinoScarti = Login.ParametriAziendali("MAGAZZINOSCARTI")
            Else
                Throw New Exception("er_MAGAZZINOSCARTI")
            End If

            'Recupera righe magazzino da elaborare
            Dim ParametroProdotto As String = Nothing
            Dim SQLstring As String = "SELECT PRODOTTO,UM,QUANTITA,CHIAVEORDINE,NUMEROORDINE,DATAORDINE,DATA,CHIAVE FROM dt_maga_mov"
            SQLstring &= " WHERE DITTA='" & Login.Azienda & "' AND ANALIZZATO=0"
            SQLstring &= " AND MAGAZZINO='" & CodMagazzinoScarti & "'"
            SQLstring &= " AND CAUSALE='" & CausaleScarti.Codice & "'"
            SQLstring &= " AND TIPOORDINE='P' AND CHIAVEORDINE>0" 'CHIAVEORDINE>0 già selezionato all'interno in fase di caricamento dell'estratto conto a magazzino
            If ChiaveMovimento > 0 Then
                SQLstring &= " AND CHIAVE=" & ChiaveMovimento
            ElseIf ChiaveOrdineProd > 0 Then 'Prima controllo chiave ordine e poi numeroordine perchè anagrafica di collegamento
                SQLstring &= " AND TIPOORDINE='P' AND CHIAVEORDINE=" & ChiaveOrdineProd
            ElseIf (CodiceProdotto & "").Trim <> "" Then
                SQLstring &= " AND PRODOTTO=?"
                ParametroProdotto = CodiceProdotto
            End If

            Dim cmd As OdbcCommand = New OdbcCommand(SQLstring, DBdata, DBdataTran)
            If ParametroProdotto IsNot Nothing Then cmd.Parameters.AddWithValue("PRODOTTO", ParametroProdotto)
            Dim da As New OdbcDataAdapter(cmd)
            Dim dt As New DataTable
            da.Fill(dt)

            Dim riga As IEnumerator = dt.Rows.GetEnumerator
            'Legge una riga alla volta
            While riga.MoveNext

                ' Unlike AnalizzaScarto, the unload from the scrap warehouse always happens here,
                ' because NonScaricareMagaOri is never read.
                Dim ChiaveMovScarico As Integer = riga.Current("CHIAVE")

                'Scarico il prodotto dal magazzino di origine
                Dim ChiaveMovCarico As Integer = FunzMagazzino.InserisciMovimentoMagazzinoConComportamentoCausale(dbDataRead, DBdata, DBdataTran, CodMagazzinoScarti, riga.Current("PRODOTTO"), FunzioniMagazzino.ComportamentoCausale.ScartiScaricoPerScomposizione,
                                                                                                   riga.Current("UM"), riga.Current("QUANTITA"), 0, DataAzione,
                                                                                                   "", "", Nothing, Nothing, "", Nothing, TelnoVan.TelnoVan.TipoDDT.DDT_ENTE, Nothing, Nothing, "", Nothing, TelnoVan.TelnoVan.TipoOrdine.NON_FISCALE_ENTE, Nothing, Nothing, TelnoVan.TelnoVan.TipoFattura.FISC_LORDO,
                                                                                                   "", 0, "", 0, ChiaveMovScarico, "", 0, 0, 0, 0, "", "", "", 0)
                If ChiaveMovCarico <= 0 Then Throw New Exception("er_InserisciMovimentoMagazzinoConComportamentoCausale")

                'Carico i prodotti individuati all'interno degli scarti
                For Each objComponenteAzioneScarti In ListaComponentiAzioniScarti

                    Dim mComponente As FunzioniOrdiniProduzione.DistintaOrdine = objComponenteAzioneScarti.key

                    ' A component without a positive key stops the whole run, even when its action
                    ' would load nothing.
                    If mComponente.Chiave <= 0 Then Throw New Exception("er_Componente")

                    ' Every component needs an action with a code, even when that action will not
                    ' load anything.
                    Dim AzioneScarti As AzioneScarti = objComponenteAzioneScarti.value
                    'controllo l'azione dello SCARTO (solo se mi serve caricare qualcosa, le righe con valore 0 non sono valide)
                    If (AzioneScarti.Codice & "").Trim = "" Then
                        Throw New Exception("der_AzioneScarto")
                    End If

                    ' A component whose action skips the load, or has no destination, adds no
                    ' movement, but the scrap movement is still marked ANALIZZATO.
                    If AzioneScarti.NonCaricareMagaDest = False AndAlso (AzioneScarti.MagazzinoDestinazione & "").Trim <> "" Then

                        'Qunatita da caricare a seconda del coefficiente e della quantita (presa sulle tracce di CalcolaQuantitaDaVersare di rilevazione produzione)
                        'Determina la quantita da caricare in base al coefficente (quantita prodotta)
                        Dim prod As FunzioniProdotti.Prodotto = FunzProd.PrelevaProdotto(DBdata, DBdataTran, CStr(mComponente.CodiceProdotto), False, False)
                        ' prod supplies the unit conversion for the quantity computed next. A
                        ' coefficient of 0.5 on a scrap of 10 gives 5. When the technical unit
                        ' differs from the main one and RapportoUnitaMisura is 1000, that becomes
                        ' 5000. Math.Round on a Decimal rounds half to even, so 2.345 becomes
                        ' 2.34.
                        If (prod.Codice & "").Trim = "" Then Throw New Exception("er_PrelevaProdotto")

                        'Qunatita da caricare a seconda del coefficiente e della quantita (presa sulle tracce di CalcolaQuantitaDaVersare di rilevazione produzione)
                        'Determina la quantita da caricare in base al coefficente (quantita prodotta)
                        Dim Quantita As Decimal = mComponente.Coefficiente * riga.Current("QUANTITA")
                        'Converte la quantità con l'UM principale
                        If prod.UnitaMisuraTecnica <> prod.UnitaMisura Then Quantita *= prod.RapportoUnitaMisura
                        'Arrotonda la quantità a 2 decimali
                        Quantita = Math.Round(Quantita, 2)

                        'ChiaveMovCarico collego il movimento di carico allo stesso movimento dello scarico del magazzino di origine (per poterlo poi togliere da ongi degli ordini di produzione)
                        'Controllo se esiste una causale di magazzino collegata all'azione dello scarto
                        If (AzioneScarti.CausaleCaricoMagazzino & "").Trim <> "" Then
                            Dim CausaleCarico As FunzioniMagazzino.CausaliMovimentoMagazzino = FunzMagazzino.RecuperaInformazioniCausaliMovimentoMagazzino(DBdata, DBdataTran, AzioneScarti.CausaleCaricoMagazzino)
                            If (CausaleCarico.Codice & "").Trim = "" Then
                                Throw New Exception("er_CausaleCarico")
                            End If

                            'Carico prodotto a magazzino definito nell'azione dello scarto con la causale definita nell'azione dello scarto
                            Dim ChiaveNuovoMov As Integer = FunzMagazzino.InserisciMovimentoMagazzino(DBdata, DBdataTran, AzioneScarti.MagazzinoDestinazione,
                                                                                                      CStr(mComponente.CodiceProdotto), CausaleCarico, CStr(mComponente.UnitaMisura),
                                                                                                      Quantita, 0, DataAzione,
                                                                                                        "", "", 0, 0, 0, 0, "", Nothing, TelnoVan.TelnoVan.TipoDDT.DDT_ENTE, Nothing, Nothing, "", Nothing, TelnoVan.TelnoVan.TipoOrdine.NON_FISCALE_ENTE, Nothing, Nothing, TelnoVan.TelnoVan.TipoFattura.FISC_LORDO,
                                                                                                      "", 0, "", 0, ChiaveMovCarico, "", 0, 0, 0, 0, "", "", "", 0)
                            ' The load is linked to ChiaveMovCarico, the key of this row's unload
                            ' from the scrap warehouse.
                            If ChiaveNuovoMov <= 0 Then Throw New Exception("er_ChiaveMovCarico")
                        Else 'Carico prodotto a magazzino definito nell'azione dello scarto con la causale di tipo carico scarto da scomposizione
                            Dim ChiaveNuovoMov As Integer = FunzMagazzino.InserisciMovimentoMagazzinoConComportamentoCausale(dbDataRead, DBdata, DBdataTran, AzioneScarti.MagazzinoDestinazione, CStr(mComponente.CodiceProdotto),
                                                                                                                             FunzioniMagazzino.ComportamentoCausale.ScartiCaricoDaScomposizione,
                                                                                                                             CStr(mComponente.UnitaMisura), Quantita, 0, DataAzione,
                                                                                                        "", "", Nothing, Nothing, "", Nothing, TelnoVan.TelnoVan.TipoDDT.DDT_ENTE, Nothing, Nothing, "", Nothing, TelnoVan.TelnoVan.TipoOrdine.NON_FISCALE_ENTE, Nothing, Nothing, TelnoVan.TelnoVan.TipoFattura.FISC_LORDO,
                                                                                                      "", 0, "", 0, ChiaveMovCarico, "", 0, 0, 0, 0, "", "", "", 0)
                            If ChiaveNuovoMov <= 0 Then Throw New Exception("er_ChiaveMovCarico")
                        End If

                    End If
                Next

                'Setta questo movimento di magazzino come analizzato
                'Se vi sono errori interni nella scomposizione la singolo movimento magazzino non viene analizzato (Parte non testata)
                Dim blnresult As Boolean = SettaAnalizzatoMovMagaScarto(DBdata, DBdataTran, riga.Current("CHIAVE"))
                If Not blnresult Then Throw New Exception("er_SettaAnalizzatoMovMagaScarto")

            End While

            Return True

        Catch Err As Exception

            Utility.LogRecord(Err, Login.Utente)
            Return False

        End Try

    End Function

    Public Function SettaAnalizzatoMovMagaScarto(ByVal ChiaveMovimento As Integer) As Boolean

        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()

            Dim blnResult As Boolean = SettaAnalizzatoMovMagaScarto(DBdata, DBdataTran, ChiaveMovimento)
            'Solo se l'inserimento è andato correttamente apporto le modifiche
            If Not blnResult Then Throw New Exception("er_SettaAnalizzatoMovMagaScarto")
            DBdataTran.Commit()
            DBdata.Close()

            Return True

        Catch Err As Exception

            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If

            Utility.LogRecord(Err, Login.Utente)
            Return False

        Finally

            If DBdata.State <> 0 Then
                DBdata.Close()
            End If

        End Try

    End Function
    ''' <summary>
    ''' Sets ANALIZZATO on the single movement with this key; any other affected count returns
    ''' False.
    ''' </summary>
    Public Function SettaAnalizzatoMovMagaScarto(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveMovimento As Integer) As Boolean

        Try

            Dim CondizioneWhere As New System.Collections.Specialized.StringCollection

            CondizioneWhere.Add("CHIAVE=" & ChiaveMovimento)

            Dim RecordAggiornati As Integer = Utility.SetFlag(DBdata, DBdataTran, "dt_maga_mov", True, "ANALIZZATO", CondizioneWhere)
            If RecordAggiornati <> 1 Then Throw New Exception("er_ANALIZZATO")
            Return True

        Catch Err As Exception

            Utility.LogRecord(Err, Login.Utente)
            Return False

        End Try

    End Function

    Public Function SettaAnalizzatoMovMagaScartoDaOrdProdOProdotto(ByVal ChiaveOrdineProd As Integer, ByVal CodiceProdotto As String) As Boolean

        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()

            Dim blnResult As Boolean = SettaAnalizzatoMovMagaScartoDaOrdProdOProdotto(DBdata, DBdataTran, ChiaveOrdineProd, CodiceProdotto)
            'Solo se l'inserimento è andato correttamente apporto le modifiche
            If Not blnResult Then Throw New Exception("er_SettaAnalizzatoMovMagaScartoDaOrdProdOProdotto")
            DBdataTran.Commit()
            DBdata.Close()

            Return True

        Catch Err As Exception

            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If

            Utility.LogRecord(Err, Login.Utente)
            Return False

        Finally

            If DBdata.State <> 0 Then
                DBdata.Close()
            End If

        End Try

    End Function
    ''' <summary>
    ''' Marks pending scrap movements as ANALIZZATO without writing any stock movement. Only the
    ''' order key or the product code can filter; with neither set, every pending scrap movement of
    ''' the company in the scrap warehouse is marked.
    ''' </summary>
    Public Function SettaAnalizzatoMovMagaScartoDaOrdProdOProdotto(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveOrdineProd As Integer, ByVal CodiceProdotto As String) As Boolean

        Try

            Dim FunzProd As New FunzioniProdotti(Login)
            Dim FunzMagazzino As New FunzioniMagazzino(Login)

            'Controllo prima di tutto che esista la causale di tipo versamento scarti per la produzione
            Dim CausaleScarti As FunzioniMagazzino.CausaliMovimentoMagazzino = FunzMagazzino.RecuperaCausaleMovimentoDaComportamentoCausale(DBdata, DBdataTran, FunzioniMagazzino.ComportamentoCausale.VersamentoScartiProduzione)
            If (CausaleScarti.Codice & "").Trim = "" Then
                Throw New Exception("er_CausaliMovimentoMagazzino")
            End If

            Dim CodMagazzinoScarti As String = ""
            If Login.ParametriAziendali.ContainsKey("MAGAZZINOSCARTI") AndAlso (Login.ParametriAziendali("MAGAZZINOSCARTI") & "").trim <> "" Then
                CodMagazzinoScarti = Login.ParametriAziendali("MAGAZZINOSCARTI")
            Else
                Throw New Exception("er_MAGAZZINOSCARTI")
            End If

            'Recupera righe magazzino da elaborare
            Dim ParametroProdotto As String = Nothing
            Dim SQLstring As String = "SELECT PRODOTTO,UM,QUANTITA,CHIAVEORDINE,NUMEROORDINE,DATAORDINE,DATA,CHIAVE FROM dt_maga_mov"
            SQLstring &= " WHERE DITTA='" & Login.Azienda & "' AND ANALIZZATO=0"
            SQLstring &= " AND MAGAZZINO='" & CodMagazzinoScarti & "'"
            SQLstring &= " AND CAUSALE='" & CausaleScarti.Codice & "'"
            SQLstring &= " AND TIPOORDINE='P' AND CHIAVEORDINE>0" 'CHIAVEORDINE>0 già selezionato all'interno in fase di caricamento dell'estratto conto a magazzino
            If ChiaveOrdineProd > 0 Then 'Prima controllo chiave ordine e poi numeroordine perchè anagrafica di collegamento
                SQLstring &= " AND TIPOORDINE='P' AND CHIAVEORDINE=" & ChiaveOrdineProd
            ElseIf (CodiceProdotto & "").Trim <> "" Then
                SQLstring &= " AND PRODOTTO=?"
                ParametroProdotto = CodiceProdotto
            End If

            Dim cmd As OdbcCommand = New OdbcCommand(SQLstring, DBdata, DBdataTran)
            If ParametroProdotto IsNot Nothing Then cmd.Parameters.AddWithValue("PRODOTTO", ParametroProdotto)
            Dim da As New OdbcDataAdapter(cmd)
            Dim dt As New DataTable
            da.Fill(dt)

            Dim riga As IEnumerator = dt.Rows.GetEnumerator
            While riga.MoveNext

                'Setta questo movimento di magazzino come analizzato
                Dim blnresult As Boolean = SettaAnalizzatoMovMagaScarto(DBdata, DBdataTran, riga.Current("CHIAVE"))
                If Not blnresult Then Throw New Exception("er_SettaAnalizzatoMovMagaScarto")

            End While

            Return True

        Catch Err As Exception

            Utility.LogRecord(Err, Login.Utente)
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Fields mirror the an_prz_actscarti columns of the same names. An empty Codice is how callers
    ''' recognise an action that was not found or could not be read.
    ''' </summary>
    Public Structure AzioneScarti
        Dim Codice As String
        Dim Descrizione As String
        Dim NonScaricareMagaOri As Boolean
        Dim NonCaricareMagaDest As Boolean
        Dim MagazzinoDestinazione As String
        Dim CausaleCaricoMagazzino As String
        Dim Note As String
    End Structure

End Class
