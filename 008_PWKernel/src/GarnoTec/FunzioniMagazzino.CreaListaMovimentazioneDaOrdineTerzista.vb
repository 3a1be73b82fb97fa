Imports PWKernel
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan

Imports System.Data.SqlClient

Namespace Global.PWKernel
Partial Public Class FunzioniMagazzino


    ''' <summary>
    ''' Eliminazione di tutti i legami fra righe della distinta presente nel'ordine di produzione e listino movimentazione
    ''' </summary>
    ''' <param name="DBdata">oggetto connessione ai dati</param>
    ''' <param name="DBdataTran">oggetto transazione</param>
    ''' <param name="ChiaveOrdine">chiave ordine</param>
    Public Function EliminaLegamiListaProduzione(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ByVal ChiaveOrdine As Integer) As Boolean

        Try

            Dim ObjFunzOrdiniProduzione As New FunzioniOrdiniProduzione(Login)
            Dim ListaRigheListinoMov As ArrayList = Nothing
            Dim ListaDistintaProduzione As ArrayList = Nothing
            Dim ListaProgrammiProd As ArrayList = Nothing
            Dim ListaMov As ArrayList = Nothing

            'carico: 
            'lista distinta produzione
            'lista programmi produzione
            'lista movientazione 
            ListaDistintaProduzione = ObjFunzOrdiniProduzione.RecuperaDistinteOrdine(DBdata, DBdataTran, ChiaveOrdine, "")
            ' Nothing signals a failed read, while an empty list is valid and simply matches
            ' nothing.
            If IsNothing(ListaDistintaProduzione) = True Then
                Throw New Exception("er_RecuperaDistinteOrdine_" & ChiaveOrdine)
            End If

            ListaProgrammiProd = ObjFunzOrdiniProduzione.RecuperaListaProgrammiDaChiaveOrdine(DBdata, DBdataTran, ChiaveOrdine, 0)
            If IsNothing(ListaProgrammiProd) = True Then
                Throw New Exception("er_RecuperaListaProgrammiDaChiaveOrdine_" & ChiaveOrdine)
            End If

            ListaMov = RecuperaListeMovimentazioneOrdineProduzione(DBdata, DBdataTran, ChiaveOrdine, False, False)
            If IsNothing(ListaMov) = True Then
                Throw New Exception("er_RecuperaListeMovimentazioneOrdineProduzione_" & ChiaveOrdine)
            End If

            'se ci sono dei listini allora cancello tutti i campi che legano righe della distinta 
            If ListaMov.Count > 0 Then
                For Each ObjListaMov As ListaMovimentazione In ListaMov
                    ListaRigheListinoMov = RecuperaRigheListaMovimentazione(DBdata, DBdataTran, ObjListaMov.Chiave, False, "CHIAVE", Nothing)
                    If IsNothing(ListaRigheListinoMov) = True Then
                        Throw New Exception("er_RecuperaRigheListaMovimentazione_" & ObjListaMov.Chiave)
                    End If

                    For Each ObjRigaListaMov As RigaListaMovimentazione In ListaRigheListinoMov
                        For Each ObjDistinta As FunzioniOrdiniProduzione.DistintaOrdine In ListaDistintaProduzione
                            ' Both the list and the key are wrapped in commas so only a whole
                            ' entry matches. Key 12 matches ",5,12,40," but not ",5,112,40,".
                            ' Replacing ",12," with "," gives ",5,40,", which trims to "5,40".
                            If ("," & ObjRigaListaMov.ListaChiaviRigheOrigine & ",").Contains("," & ObjDistinta.Chiave & ",") = True Then
                                'sostituisco nella lista chiavi d'origine la chiave della riga con una virgola, poi elimino eventuali virgole ad inizio e fine stringa
                                ObjRigaListaMov.ListaChiaviRigheOrigine = ("," & ObjRigaListaMov.ListaChiaviRigheOrigine & ",").Replace("," & ObjDistinta.Chiave & ",", ",").TrimStart(","c).TrimEnd(","c)
                                ' Every field except the origin key list is written back
                                ' unchanged. The row is saved once for each matching bill row, so
                                ' a row holding several of the order's keys is saved several
                                ' times.
                                If ModificaRigaListaMovimentazione(DBdata, DBdataTran, ObjRigaListaMov.Chiave, ObjRigaListaMov.ChiaveLista, ObjRigaListaMov.Data, ObjRigaListaMov.MagazzinoOrigine, ObjRigaListaMov.MagazzinoDestinazione, ObjRigaListaMov.CodiceProdotto, ObjRigaListaMov.UM, ObjRigaListaMov.Quantita, ObjRigaListaMov.TipoLista, ObjRigaListaMov.ChiaveOrigine, ObjRigaListaMov.ListaChiaviRigheOrigine, ObjRigaListaMov.ChiaveTestataLotto, ObjRigaListaMov.ChiaveLotto, False, ObjRigaListaMov.UbicazioneOrigine, ObjRigaListaMov.UbicazioneDestinazione, ObjRigaListaMov.TipoListaChiaviOrigine) = False Then
                                    Throw New Exception("er_ModificaRigaListaMovimentazione_" & ObjRigaListaMov.Chiave)
                                End If
                            End If
                        Next
                    Next
                    'procedo poi a togliere legami a programmi di produzione
                    For Each ObjProgramma As FunzioniOrdiniProduzione.ProgrammaProduzione In ListaProgrammiProd
                        ' The same whole-entry match is applied to the list header's origin keys
                        ' against the order's production programs.
                        If ("," & ObjListaMov.ChiaviOrigine & ",").Contains("," & ObjProgramma.Chiave & ",") = True Then
                            'sostituisco nella lista chiavi d'origine la chiave della riga con una virgola, poi elimino eventuali virgole ad inizio e fine stringa
                            ObjListaMov.ChiaviOrigine = ("," & ObjListaMov.ChiaviOrigine & ",").Replace("," & ObjProgramma.Chiave & ",", ",").TrimStart(","c).TrimEnd(","c)
                        End If
                    Next
                    ' The header is saved for every list, even when none of the program keys
                    ' matched.
                    If ModificaOrigineChiaveListaMovimentazione(DBdata, DBdataTran, ObjListaMov.Chiave, ObjListaMov.Tipo, ObjListaMov.ChiaviOrigine, ObjListaMov.TipoChiaviOrigine) = False Then
                        Throw New Exception("er_ModificaOrigineChiaveListaMovimentazione_" & ObjListaMov.Chiave)
                    End If
                Next
            End If
            ' True is returned even when the order has no movement lists.
            Return True
        Catch ex As Exception
            ' On any failure the error is logged and False is returned. The caller owns the
            ' transaction and decides whether to commit it.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Creazione Lista di Movimentazione partendo dall'ordine terzista
    ''' </summary>
    ''' <param name="KDistintaTerz">chiave del codice distinta per i terzisti</param>
    ''' <param name="Descrizione">descrizione della nuova lista da inserire nella testata della lista</param>
    ''' <param name="MagazzinoOrigine">magazzino di origine da inserire nella testata della nuova lista</param>
    ''' <param name="MagazzinoDestinazione">magazzino di destinazione da inserire nella testata della nuova lista</param>
    ''' <param name="UbicazioneOrigine">ubicazione di origine da inserire nella testata della nuova lista</param>
    ''' <param name="UbicazioneDestinazione">ubicazione di destinazione da inserire nella testata della nuova lista</param>
    ''' <param name="ListaChiavi">lista chiavi delle distinte del terzista</param>
    ''' <param name="ConfigurazioneLista">configurazione di lista</param>
    ''' <returns>chiave numerica della testata della lista se creata correttamente, -1 altrimenti</returns>
    Public Function CreaListaMovimentazioneDaOrdineTerzista(ByVal KDistintaTerz As String, ByVal Descrizione As String, ByVal MagazzinoOrigine As String, ByVal MagazzinoDestinazione As String, ByVal UbicazioneOrigine As String, ByVal UbicazioneDestinazione As String, ByVal ListaChiavi As String, ByVal ConfigurazioneLista As ListaMagazzinoDefault) As Integer
        Dim DBData As New OdbcConnection
        Dim DBTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBTran = DBData.BeginTransaction
            Dim ObjFunzOrdiniContoLav As New FunzioniOrdiniContoLavoro(Login)
            ' CType throws if KDistintaTerz is not numeric text; that exception ends in the catch
            ' below and -1 is returned.
            Dim ObjDistintaPreliev As FunzioniOrdiniContoLavoro.DistintaPrelievo = ObjFunzOrdiniContoLav.RecuperaDistintaDiPrelievo(DBData, DBTran, CType(KDistintaTerz, Integer))
            ' A key of zero or less means the pick list was not found.
            If ObjDistintaPreliev.Chiave <= 0 Then
                Throw New Exception("Er_RecuperaDistintaDiPrelievo_" & KDistintaTerz)
            End If

            ' The overload runs on this connection and transaction, so the header, rows, progress
            ' state and derived lists are committed together.
            Dim ChiaveLista As Integer = CreaListaMovimentazioneDaOrdineTerzista(DBData, DBTran, ObjDistintaPreliev, Descrizione, MagazzinoOrigine, MagazzinoDestinazione, UbicazioneOrigine, UbicazioneDestinazione, ListaChiavi, ConfigurazioneLista)
            If ChiaveLista <= 0 Then
                Throw New Exception("er_CreaListaMovimentazioneDaOrdineTerzista_" & ObjDistintaPreliev.Chiave)
            End If

            ' Nothing is committed unless the inner function returned a key greater than zero.
            DBTran.Commit()
            DBData.Close()
            Return ChiaveLista
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBTran IsNot Nothing Then DBTran.Rollback()
            Return -1
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try


    End Function

    ''' <summary>
    ''' Creazione Lista di Movimentazione partendo dall'ordine terzista
    ''' </summary>
    ''' <param name="DBdata">connessione ai dati</param>
    ''' <param name="DBdataTran">connessione Transazione ai dati</param>
    ''' <param name="ObjDistinta">distinta di prelievo del terzista</param>
    ''' <param name="Descrizione">descrizione della nuova lista da inserire nella testata della lista</param>
    ''' <param name="MagazzinoOrigine">magazzino di origine da inserire nella testata della nuova lista</param>
    ''' <param name="MagazzinoDestinazione">magazzino di destinazione da inserire nella testata della nuova lista</param>
    ''' <param name="UbicazioneOrigine">ubicazione di origine da inserire nella testata della nuova lista</param>
    ''' <param name="UbicazioneDestinazione">ubicazione di destinazione da inserire nella testata della nuova lista</param>
    ''' <param name="ListaChiavi">lista chiavi delle distinte del terzista</param>
    ''' <param name="ConfigurazioneLista">configurazione di lista</param>
    ''' <returns>chiave numerica della testata della lista se creata correttamente, -1 altrimenti</returns>
    Public Function CreaListaMovimentazioneDaOrdineTerzista(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ObjDistinta As FunzioniOrdiniContoLavoro.DistintaPrelievo, ByVal Descrizione As String, ByVal MagazzinoOrigine As String, ByVal MagazzinoDestinazione As String, ByVal UbicazioneOrigine As String, ByVal UbicazioneDestinazione As String, ByVal ListaChiavi As String, ByVal ConfigurazioneLista As ListaMagazzinoDefault) As Integer
        ' Products are read on this separate connection, outside DBdataTran.
        Dim DBDataProdotti As New OdbcConnection
        Try
            DBDataProdotti.ConnectionString = Login.DBAziendaString
            DBDataProdotti.Open()
            Dim ObjFunzOrdiniContoLav As New FunzioniOrdiniContoLavoro(Login)
            Dim ObjProdotto As New FunzioniProdotti(Login)
            Dim Prodotto As New FunzioniProdotti.Prodotto
            Dim dQtaMandataPrel As Decimal = 0


            Dim NumLista As String = ""
            Dim DepositoPrinc As String = ""
            Dim NumeroRiga As Integer = 0

            Dim ListaCodiceProdotto As New Hashtable
            Dim NumeroProgressivo As String = ""
            Dim NumeroProgressivoLista As String = ""
            'ATTENZIONE!!! Il prodotto è unico a meno del magazzino, vale a dire che uno stesso 
            'prodotto potrebbe essere presente in varie distinte di più ordini: raggruppo le righe per prodotto e magazzino
            Dim ListaRigheNewListaMov As New Dictionary(Of String, RigaListaMovimentazione)
            Dim RigaTempList As New RigaListaMovimentazione

            Dim DefaultListoFromDB As Dictionary(Of String, String) = Utility.GetParameters("GestioneMagazzino", "", True)



            'recupero Nuovo numero della lista
            NumeroProgressivoLista = RecuperaProssimoNumeroLista(DBdata, DBdataTran, (ConfigurazioneLista.CodiceContatore & "").Trim(), True)
            If (NumeroProgressivoLista & "").Trim() = "" Then
                Throw New Exception("er_RecuperaProssimoNumeroLista_" & (ConfigurazioneLista.CodiceContatore & "").Trim())
            End If

            'inserisco una nuova lista
            Dim K As Integer = InserisciListaMovimentazione(DBdata, DBdataTran, NumeroProgressivoLista, DateTime.Now.ToString("yyyyMMdd"), Descrizione, _
                                        TipoListaMovimentazione.PrelievoOrdTer, MagazzinoOrigine, MagazzinoDestinazione, "", _
                                        ObjDistinta.Chiave, ObjDistinta.Fornitore, (ConfigurazioneLista.Codice & "").Trim(), 0, _
                                        TipoListaChiaviOrigine.DistintaPrelievoTerzista, ConfigurazioneLista.TipoRiaperturaListeDerivate, _
                                        0, FunzioniMagazzino.StatoListaMovimentazione.Aperta)


            If K <= 0 Then
                Throw New Exception("er_InserisciListaMovimentazione")
            End If

            'accetto solo chiavi numeriche nella lista delle distinte
            Dim ListaChiaviNumeriche As New List(Of String)
            ' Spaces and single quotes around each key are removed before parsing, and keys that
            ' are not numbers are dropped. For example, "'12', 15,abc" yields 12 and 15.
            For Each ChiaveTesto As String In (ListaChiavi & "").Split(","c)
                Dim ChiaveNumerica As Long
                If Long.TryParse(ChiaveTesto.Trim().Trim("'"c), ChiaveNumerica) = True Then
                    ListaChiaviNumeriche.Add(ChiaveNumerica.ToString(Globalization.CultureInfo.InvariantCulture))
                End If
            Next

            ' la lista è inserita, adesso va riempita di righe, partendo dalle righe delle distinte
            Dim SqlQuery As String = "SELECT *, " & Utility.SQL_GetDatePart("DATASCADENZA", TelnoVan.TelnoVan.DateColType.AnnoMeseGiorno, TelnoVan.TelnoVan.DatePart.No_Period) & " AS ANNOSCAD, " & Utility.SQL_GetWeek("DATASCADENZA", TelnoVan.TelnoVan.DateColType.AnnoMeseGiorno) & " AS SETTIMANASCAD "
            SqlQuery += " FROM dt_ordter_ddp_rows WHERE "
            ' Only pick rows with an empty state are read, for this company or for no company.
            SqlQuery += "(STATO IS NULL OR STATO='') AND (DITTA IS NULL OR DITTA='' OR DITTA=?)"
            ' The keys are written into the query text, but only values that parsed as Long reach
            ' it.
            If ListaChiaviNumeriche.Count = 0 Then
                SqlQuery += " AND 1=0"
            Else
                SqlQuery += " AND CHIAVE IN (" & String.Join(",", ListaChiaviNumeriche) & ")"
            End If
            SqlQuery += " ORDER BY PRODOTTO"

            Dim Cmd As OdbcCommand = Nothing

            ' When a transaction is open on the connection, the command must be attached to it or
            ' it cannot run.
            If DBdataTran Is Nothing = True Then
                Cmd = New OdbcCommand(SqlQuery, DBdata)
            Else
                Cmd = New OdbcCommand(SqlQuery, DBdata, DBdataTran)   'se scrivo dentro la transazione qui, allora sono in transazione
            End If
            ' ODBC binds parameters by position, not by name. This value fills the single ? in the
            ' DITTA condition, and any new placeholder needs its value added in the same order.
            Cmd.Parameters.AddWithValue("@DITTA", Login.Azienda & "")

            Dim Ad As New OdbcDataAdapter(Cmd)
            Dim Dt As New DataTable
            Ad.Fill(Dt)
            For Each row In Dt.Rows
                'controllo se in GB è gia stato caricato il prodotto altrimenti lo carico altrimenti prendo quello in GB
                If ListaCodiceProdotto.ContainsKey((row("PRODOTTO") & "").Trim) = False Then
                    Prodotto = ObjProdotto.PrelevaProdotto(DBDataProdotti, (row("PRODOTTO") & "").Trim, False, False)
                    ' A product that cannot be read by its code stops the whole list.
                    If (Prodotto.Codice & "").Trim = "" Then Throw New Exception("er_PrelevaProdotto_" & (row("PRODOTTO") & "").Trim)
                    ListaCodiceProdotto.Add((Prodotto.Codice & "").Trim, Prodotto)
                Else
                    Prodotto = DirectCast(ListaCodiceProdotto.Item((row("PRODOTTO") & "").Trim), FunzioniProdotti.Prodotto)
                End If

                'ATTENZIONE! Il prodotto è unico a meno del magazzino, vale a dire che uno stesso 
                'prodotto potrebbe essere presente in varie distinte di più ordini

                'Controllo se prodotto già inserito per aggiungere questa quantità
                If ListaRigheNewListaMov.TryGetValue(Prodotto.Codice & "-" & (row("MAGAZZINO") & "").Trim, RigaTempList) = True Then
                    'il prodotto è lo stesso, aggiungo
                    RigaTempList.Quantita += Decimal.Parse((row("QTAMANDAPREL") & "").Trim)
                    ' Each origin key is appended with a trailing comma, so the stored list ends
                    ' in a comma.
                    RigaTempList.ListaChiaviRigheOrigine &= (row("CHIAVE") & "").Trim & ","

                    ' The row is stored back under the same key, so the dictionary holds the
                    ' updated quantity and keys even if the row type is a value type.
                    ListaRigheNewListaMov.Item(Prodotto.Codice & "-" & (row("MAGAZZINO") & "").Trim) = RigaTempList
                Else
                    'il prodotto non è ancora presente, lo inserisco
                    RigaTempList = New RigaListaMovimentazione
                    RigaTempList.CodiceProdotto = Prodotto.Codice
                    RigaTempList.UM = Prodotto.UnitaMisura
                    RigaTempList.Quantita = Decimal.Parse((row("QTAMANDAPREL") & "").Trim)
                    ' Every row points back to the pick list, and its own origin keys name the
                    ' pick rows it was built from.
                    RigaTempList.ChiaveOrigine = ObjDistinta.Chiave
                    RigaTempList.ListaChiaviRigheOrigine = (row("CHIAVE") & "").Trim & ","
                    RigaTempList.MagazzinoOrigine = (row("MAGAZZINO") & "").Trim
                    ListaRigheNewListaMov.Add((Prodotto.Codice & "-" & (row("MAGAZZINO") & "").Trim), RigaTempList)
                End If
            Next

            'a questo punto, controllo che nella lista delle righe ci sia almeno una riga che va inserita in lista, e inizio ad inserire le righe 
            'così sono sicuro che in una transazione, non inserisco righe a 0
            For Each RigaDaInserire As RigaListaMovimentazione In ListaRigheNewListaMov.Values
                ' Groups whose total is zero or negative are not inserted, so the new list can end
                ' up with no rows.
                If RigaDaInserire.Quantita > 0 Then
                    NumeroRiga = InserisciRigaListaMovimentazione(DBdata, DBdataTran, K, RigaDaInserire.CodiceProdotto, RigaDaInserire.UM, RigaDaInserire.Quantita, TipoListaMovimentazione.PrelievoOrdTer, CInt(RigaDaInserire.TipoLista), RigaDaInserire.ListaChiaviRigheOrigine, 0, 0, False, UbicazioneOrigine, UbicazioneDestinazione, RigaDaInserire.MagazzinoOrigine, TipoListaChiaviOrigine.DistintaPrelievoTerzista)
                    If NumeroRiga <= 0 Then
                        Throw New Exception("er_InserisciRigaListaMovimentazione_" & RigaDaInserire.ListaChiaviRigheOrigine)
                    End If
                End If
            Next

            'procedo a modificare lo stato delle Liste
            If ObjFunzOrdiniContoLav.SettaAvanzamentoPrelievoDistinta(DBdata, DBdataTran, ObjDistinta.Chiave, AvanzPrelievo.ListaGenerata) = False Then
                Throw New Exception("er_SettaAvanzamentoPrelievoDistinta_" & ObjDistinta.Chiave)
            End If

            'Procedo alla creazione di eventuali SOTTO-LISTE (derivate)
            Dim objListaMagazzino As ListaMovimentazione = Me.RecuperaListaMovimentazione(DBdata, DBdataTran, K)
            If objListaMagazzino.Chiave = 0 Then
                Throw New Exception("er_RecuperaListaMovimentazione_NuovaListaTerzista")
            End If

            ' The warehouses passed to this call override those in the configuration before
            ' derived lists are generated. If the configuration type is a class, the caller's
            ' object changes too.
            ConfigurazioneLista.MagazzinoOrigine = MagazzinoOrigine
            ConfigurazioneLista.MagazzinoDestinazione = MagazzinoDestinazione

            'genero le liste derivate
            If GeneraListeDerivate(DBdata, DBdataTran, objListaMagazzino, ConfigurazioneLista, New Hashtable) = False Then
                Throw New Exception("er_GeneraListeDerivate_" & objListaMagazzino.Chiave)
            End If

            DBDataProdotti.Close()
            Return K

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' On failure -1 is returned and this method does not commit, which leaves the
            ' transaction to the caller.
            Return -1
        Finally
            ' Closes the product connection on the error path as well; on success it was already
            ' closed above.
            If DBDataProdotti.State <> ConnectionState.Closed Then
                DBDataProdotti.Close()
            End If
        End Try
    End Function


End Class
End Namespace
