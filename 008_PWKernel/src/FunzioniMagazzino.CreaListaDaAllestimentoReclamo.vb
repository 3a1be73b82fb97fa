Imports System.IO
Imports System.Web.HttpUtility
Imports Siberix.ReportWriter
Imports TelnoVan.TelnoVan


Partial Public Class FunzioniMagazzino


    ''' <summary>
    ''' Loads the list headers whose keys are given as comma-separated integers, within the caller's
    ''' transaction. Returns Nothing on any error, so callers can tell a failure from an empty
    ''' result.
    ''' </summary>
    Public Function RecuperaListeMovimentazioneDaChiavi(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaviListe As String) As ArrayList

        Try

            Dim ArrListe As New ArrayList

            ' Skips rows with STATO set and suspended lists. It also skips lists of other
            ' companies, while rows with a blank DITTA stay visible to every company.
            Dim SQLString As String = "SELECT * FROM dt_maga_list WHERE (STATO IS NULL OR STATO='') AND (DITTA IS NULL OR DITTA='' OR DITTA='" & Utility.ValidateString(Login.Azienda, TelnoVan.TelnoVan.MatchType.Intero) & "') AND STATOLISTA<>" & StatoListaMovimentazione.Sospeso
            Dim ElencoChiavi As New List(Of String)
            For Each Chiave As String In (ChiaviListe & "").Trim.Split(","c)
                ' Every key must parse as an integer, or the whole call fails and returns Nothing.
                ' Empty input splits into one empty key, so it fails as well. Re-emitting each key
                ' in invariant format leaves only digits in the IN clause: " 12, 7" becomes
                ' "12,7".
                ElencoChiavi.Add(Integer.Parse(Chiave.Trim, Globalization.CultureInfo.InvariantCulture).ToString(Globalization.CultureInfo.InvariantCulture))
            Next
            SQLString &= " AND CHIAVE IN (" & String.Join(",", ElencoChiavi) & ")"

            SQLString &= " ORDER BY DESCRIZIONE,NUMERO"

            Dim DBCommand As Odbc.OdbcCommand = Nothing


            Dim DBRDList As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBdata, DBdataTran, SQLString)
            ' A Nothing enumerator is turned into an exception so that the failure is logged with
            ' the SQL text.
            If DBRDList Is Nothing Then Throw New Exception("er_GetIEnumerator_" & SQLString)
            Do While DBRDList.MoveNext

                ' Reads the row the enumerator is currently positioned on.
                ArrListe.Add(RiempiStrutturaListaMovimentazione(DBRDList))

            Loop

            Return ArrListe

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

            Return Nothing

        End Try

    End Function


    ''' <summary>
    ''' Inserisce in base dati una nuova testata di lista movimentazione
    ''' </summary>
    ''' <param name="Numero">Numero Lista</param>
    ''' <param name="Data">Data Lista</param>
    ''' <param name="Descrizione">Descrizione Lista</param>
    ''' <param name="Tipo">Enumerazione Tipo Lista</param>
    ''' <param name="MagazzinoOrigine">Magazzino su cui effettuare il prelievo</param>
    ''' <param name="MagazzinoDestinazione">Magazzino dove posizionare i prodotti prelevati</param>
    ''' <param name="Magazziniere">Magazziniere che prende in carico la lista</param>
    ''' <param name="ChiaviOrigine">Listino cliente a cui riferisce</param>
    ''' <param name="Entita">Codice Cliente a cui riferisce</param>
    ''' <param name="CodiceConfLista">Codice Conf. Lista a cui fa riferimento</param>
    ''' <param name="ListaOrigine">Chiave della lista a cui fa riferimento se creata da un'altra lista</param>
    ''' <returns>Restituisce la chiave della lista creata (> 0) oppure <=0 in caso di errore</returns>
    Public Function InserisciListaMovimentazione( _
        ByVal Numero As String, ByVal Data As Integer, ByVal Descrizione As String, ByVal Tipo As TipoListaMovimentazione, _
        ByVal MagazzinoOrigine As String, ByVal MagazzinoDestinazione As String, ByVal Magazziniere As String, ByVal ChiaviOrigine As String, _
        ByVal Entita As String, ByVal CodiceConfLista As String, ByVal ListaOrigine As Integer, ByVal TipoChiaviOrigine As TipoListaChiaviOrigine, _
        ByVal TipoRiaperturaListeDerivate As TipoRiaperturaLista, _
        Optional ByVal ChiaveListaRicreazione As Integer = 0, _
        Optional ByVal StatoListaMovimentazione As StatoListaMovimentazione = StatoListaMovimentazione.Aperta _
    ) As Integer
        ' Owns its own connection and transaction. The transaction is committed only when the
        ' header insert returns a key above 0.
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing

        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            Dim ChiaveLista As Integer = InserisciListaMovimentazione(DBdata, DBdataTran, Numero, Data, Descrizione, Tipo, _
                                                                        MagazzinoOrigine, MagazzinoDestinazione, Magazziniere, _
                                                                        ChiaviOrigine, Entita, CodiceConfLista, ListaOrigine, TipoChiaviOrigine, _
                                                                        TipoRiaperturaListeDerivate, _
                                                                        ChiaveListaRicreazione, _
                                                                        StatoListaMovimentazione _
                                                                    )
            ' The inner insert returns -1 on error and 0 when the new key cannot be read back.
            ' Both abort before the commit.
            If ChiaveLista <= 0 Then Throw New Exception("er_InserisciListaMovimentazione")

            DBdataTran.Commit()
            DBdata.Close()

            Return ChiaveLista

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Try
                If DBdataTran IsNot Nothing AndAlso DBdataTran.Connection IsNot Nothing Then DBdataTran.Rollback()
            Catch
            End Try
            DBdata.Close()

            Return -1

        End Try

    End Function


    ''' <summary>
    ''' Inserisce in base dati una nuova testata di lista movimentazione
    ''' </summary>
    ''' <param name="Numero">Numero Lista</param>
    ''' <param name="Data">Data Lista</param>
    ''' <param name="Descrizione">Descrizione Lista</param>
    ''' <param name="Tipo">Enumerazione Tipo Lista</param>
    ''' <param name="MagazzinoOrigine">Magazzino su cui effettuare il prelievo</param>
    ''' <param name="MagazzinoDestinazione">Magazzino dove posizionare i prodotti prelevati</param>
    ''' <param name="Magazziniere">Magazziniere che prende in carico la lista</param>
    ''' <param name="ChiaviOrigine">Listino cliente a cui riferisce</param>
    ''' <param name="Entita">Codice Cliente a cui riferisce</param>
    ''' <param name="CodiceConfLista">Codice Conf. Lista a cui fa riferimento</param>
    ''' <param name="ListaOrigine">Chiave della lista a cui fa riferimento se è stata creata da un'altra lista</param>
    ''' <param name="TipoRiaperturaListeDerivate">Indica come gestire le riaperture delle liste derivate: 0- riapre le liste chiuse di tipo inclusione e rettifica, 1- riapre tutte le liste come per le liste di caricamento, 2- non riapre mai le liste chiuse</param>
    Public Function InserisciListaMovimentazione( _
        ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, _
        ByVal Numero As String, ByVal Data As Integer, ByVal Descrizione As String, ByVal Tipo As TipoListaMovimentazione, _
        ByVal MagazzinoOrigine As String, ByVal MagazzinoDestinazione As String, ByVal Magazziniere As String, ByVal ChiaviOrigine As String, _
        ByVal Entita As String, ByVal CodiceConfLista As String, Optional ByVal ListaOrigine As Integer = 0, Optional ByVal TipoChiaviOrigine As TipoListaChiaviOrigine = TipoListaChiaviOrigine.Nessuna, _
        Optional ByVal TipoRiaperturaListeDerivate As TipoRiaperturaLista = TipoRiaperturaLista.NonRiaprire, _
        Optional ByVal ChiaveListaRicreazione As Integer = 0, _
        Optional ByVal StatoListaMovimentazione As StatoListaMovimentazione = StatoListaMovimentazione.Aperta _
    ) As Integer

        ' Runs inside the caller's transaction and never commits. The caller decides on commit
        ' from the returned key.
        Try

            'inserisce la nuova testata
            Dim SQLString As String = "INSERT INTO dt_maga_list (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,"
            SQLString &= "NUMERO,DATA,DESCRIZIONE,TIPO,MAGAZZINOORIGINE,MAGAZZINODESTINAZIONE,STATOLISTA,MAGAZZINIERE,DATAULTIMOAGGIORNAMENTO,CHIAVIORIGINE,ENTITA,INVIATO,CODICELISTACONF,LISTAORIGINE,TIPOCHIAVIORIGINE,ESPORTATAMODULA,DATAMOVIMENTI,LISTAORIGINERICREA,"
            SQLString &= "TIPORIAPERTURALISTEDERIVATE)"
            ' ODBC binds "?" markers by position, not by name. The seven markers in this statement
            ' must stay in the same order as the parameters added below: USERINUSE, PWUTENTE,
            ' PWPROGRAMMA, NUMERO, MAGAZZINIERE, CHIAVIORIGINE, CODICELISTACONF.
            SQLString &= " VALUES(0,?,'', CURRENT_TIMESTAMP,?,?,"
            SQLString &= "'" & Utility.ValidateString(Login.Azienda, TelnoVan.TelnoVan.MatchType.Intero) & "','',"
            ' The new key is computed inside the insert as the highest existing key plus 1. On an
            ' empty table it is 1.
            SQLString &= "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_maga_list AS NEWK),"      'CHIAVE
            SQLString &= "?,"                                               'NUMERO
            ' DATA is stored as an integer date in yyyyMMdd form, as the complaint path passes it.
            SQLString &= Data & ","                                         'DATA
            SQLString &= "'" & Utility.ValidateString(Descrizione & "", TelnoVan.TelnoVan.MatchType.Intero) & "',"        'DESCRIZIONE
            SQLString &= CInt(Tipo) & ","                                   'TIPO
            SQLString &= "'" & Utility.ValidateString(MagazzinoOrigine & "", TelnoVan.TelnoVan.MatchType.Intero) & "',"   'MAGAZZINO ORIGINE
            SQLString &= "'" & Utility.ValidateString(MagazzinoDestinazione & "", TelnoVan.TelnoVan.MatchType.Intero) & "',"   'MAGAZZINO DESTINAZIONE
            ' The list state comes from the optional parameter, which defaults to Aperta.
            SQLString &= CInt(StatoListaMovimentazione) & ",?,CURRENT_TIMESTAMP,"     'STATO, MAGAZZINIERE E DATA ULTIMO AGGIORNAMENTO
            SQLString &= "?,"                                               'CHIAVI PRODOTTI ORIGINE
            SQLString &= "'" & Utility.ValidateString(Entita & "", TelnoVan.TelnoVan.MatchType.Intero) & "'," & "0,"      'ENTITA'
            SQLString &= "?,"                                               'CODICE CONF. LISTA
            SQLString &= ListaOrigine & ","                                 'CHIAVE LISTA ORIGINE
            SQLString &= TipoChiaviOrigine & ","                            'TIPO CHIAVI ORIGINE
            ' The two columns that follow start at 0. LISTAORIGINERICREA is 0 unless a list to
            ' recreate from was passed.
            SQLString &= "0,0," & ChiaveListaRicreazione & ","              'ESPORTATA MODULA, DATA MOVIMENTI, CHIAVE LISTA DA CUI DEVE ESSERE RICREATA
            SQLString &= CInt(TipoRiaperturaListeDerivate)
            SQLString &= ")"


            Dim DBCommand As New Odbc.OdbcCommand(SQLString, DBdata, DBdataTran)
            DBCommand.Parameters.AddWithValue("@USERINUSE", Login.SessionID & "")
            DBCommand.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
            DBCommand.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            DBCommand.Parameters.AddWithValue("@NUMERO", Numero & "")
            DBCommand.Parameters.AddWithValue("@MAGAZZINIERE", Magazziniere & "")
            DBCommand.Parameters.AddWithValue("@CHIAVIORIGINE", ChiaviOrigine & "")
            DBCommand.Parameters.AddWithValue("@CODICELISTACONF", CodiceConfLista & "")
            ' Exactly one row must be inserted, otherwise the call fails.
            If DBCommand.ExecuteNonQuery <> 1 Then Throw New Exception("er_InserisciListaMovimentazione")

            Dim ChiaveLista As Integer = 0
            ' Reads the new key back as the highest key written under this session's ID. This
            ' works only because the insert above stored Login.SessionID in USERINUSE.
            SQLString = "SELECT MAX(CHIAVE) FROM dt_maga_list WHERE USERINUSE=?"
            DBCommand = New Odbc.OdbcCommand(SQLString, DBdata, DBdataTran)
            DBCommand.Parameters.AddWithValue("@USERINUSE", Login.SessionID & "")
            Dim strValue As String = DBCommand.ExecuteScalar & ""
            ' When nothing is found the key stays 0, which every caller treats as a failure.
            If strValue <> "" Then ChiaveLista = Integer.Parse(strValue)

            Return ChiaveLista

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

            Return -1

        End Try

    End Function


    ''' <summary>
    ''' Crea una lista di movimentazione a partire da un allestimento vendita
    ''' </summary>
    ''' <param name="ChiaveAllestimento">Chiave dell'allestimento</param>
    ''' <param name="Descrizione">Descrizione da assegnare alla lista</param>
    ''' <param name="UbicazioneOrigine">Codice Ubicazione di origine</param>
    ''' <param name="UbicazioneDestinazione">Codice Ubicazione di Destinazione</param>
    ''' <param name="Entita">Ente prelevamento (Clienti, ecc</param>
    ''' <returns>Restituisce la chiave della lista generata oppure <=0 in caso di errore</returns>
    Public Function CreaListaMovimentazioneDaAllestimento( _
        ByVal ChiaveAllestimento As Integer, ByVal Descrizione As String, _
        ByVal UbicazioneOrigine As String, ByVal UbicazioneDestinazione As String, ByVal Entita As String _
    ) As Integer

        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing

        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            Dim ChiaveLista As Integer = CreaListaMovimentazioneDaAllestimento(DBdata, DBdataTran, ChiaveAllestimento, Descrizione, UbicazioneOrigine, UbicazioneDestinazione, Entita)
            If ChiaveLista <= 0 Then Throw New Exception("er_CreaListaMovimentazioneDaAllestimento_" & ChiaveAllestimento)

            DBdataTran.Commit()
            DBdata.Close()

            Return ChiaveLista

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Try
                If DBdataTran IsNot Nothing AndAlso DBdataTran.Connection IsNot Nothing Then DBdataTran.Rollback()
            Catch
            End Try
            DBdata.Close()
            Return -1

        End Try

    End Function


    ''' <summary>
    ''' Crea una lista di movimentazione a partire da un allestimento vendita
    ''' </summary>
    ''' <param name="ChiaveAllestimento">Chiave dell'allestimento</param>
    ''' <param name="Descrizione">Descrizione da assegnare alla lista</param>
    ''' <param name="UbicazioneOrigine">Codice Ubicazione di origine</param>
    ''' <param name="UbicazioneDestinazione">Codice Ubicazione di Destinazione</param>
    ''' <param name="Entita">Ente prelevamento (Clienti, ecc</param>
    ''' <returns>Restituisce la chiave della lista generata oppure <=0 in caso di errore</returns>
    Public Function CreaListaMovimentazioneDaAllestimento( _
        ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, _
        ByVal ChiaveAllestimento As Integer, ByVal Descrizione As String, _
        ByVal UbicazioneOrigine As String, ByVal UbicazioneDestinazione As String, ByVal Entita As String _
    ) As Integer

        ' Loads the sales preparation header, then delegates to the overload that takes the header
        ' object. A key of 0 or less means the header was not found.
        Try

            Dim ObjAllestimenti As New FunzioniAllestimentiVendita(Login)
            Dim ObjAllVen As FunzioniAllestimentiVendita.TestataAllestimentoVendita = ObjAllestimenti.RecuperaTestataAllestimentoVendita(DBdata, DBdataTran, ChiaveAllestimento)
            If ObjAllVen.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataAllestimentoVendita_" & ChiaveAllestimento)

            Dim ChiaveLista As Integer = CreaListaMovimentazioneDaAllestimento(DBdata, DBdataTran, ObjAllVen, Descrizione, UbicazioneOrigine, UbicazioneDestinazione, Entita)
            If ChiaveLista <= 0 Then Throw New Exception("er_CreaListaMovimentazioneDaAllestimento_" & ObjAllVen.Chiave)

            Return ChiaveLista

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return -1

        End Try

    End Function


    ''' <summary>
    ''' Builds one picking list for a sales preparation inside the caller's transaction. Rows for
    ''' the same product and origin are merged. The preparation is then marked as listed and the
    ''' derived lists are generated. Any failure returns -1 and the caller does not commit.
    ''' </summary>
    Public Function CreaListaMovimentazioneDaAllestimento( _
        ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, _
        ByVal ObjAllVen As FunzioniAllestimentiVendita.TestataAllestimentoVendita, ByVal Descrizione As String, _
        ByVal UbicazioneOrigine As String, ByVal UbicazioneDestinazione As String, ByVal Entita As String _
    ) As Integer

        Try

            Dim ObjOrdini As New FunzioniOrdiniVendita(Login)
            Dim ObjAllestimenti As New FunzioniAllestimentiVendita(Login)
            Dim ObjControlloQualita As New FunzioniControlloQualita(Login)


            'Carica gli oggetti di confgurazione
            Dim ConfGestioneMagazzino As Dictionary(Of String, String) = Utility.GetParameters("GestioneMagazzino", "", True)

            'determina la configurazione di lista di default da associare al prelievo
            Dim ConfLista As New ListaMagazzinoDefault
            ' The default list configuration is optional. When CONFLISTAALLVEN is missing or
            ' blank, ConfLista stays a fresh instance with an empty counter code and an empty
            ' configuration code.
            If ConfGestioneMagazzino.ContainsKey("CONFLISTAALLVEN") AndAlso CStr(ConfGestioneMagazzino("CONFLISTAALLVEN") & "").Trim <> "" Then

                ConfLista = RecuperaConfigurazioneListaDefault(DBdata, DBdataTran, ConfGestioneMagazzino("CONFLISTAALLVEN"))
                If (ConfLista.Codice & "").Trim = "" Then Throw New Exception("er_RecuperaConfigurazioneListaDefault_" & ConfGestioneMagazzino("CONFLISTAALLVEN"))

            End If

            'Determina il prossimo numero lista
            Dim NumeroLista As String = RecuperaProssimoNumeroLista(DBdata, DBdataTran, (ConfLista.CodiceContatore & "").Trim, True)
            ' An empty number means the counter could not supply one, so the whole list is
            ' abandoned.
            If (NumeroLista & "").Trim = "" Then Throw New Exception("er_RecuperaProssimoNumeroLista_" & (ConfLista.CodiceContatore & "").Trim)

            'Inserisce la lista di prelievo cassa' (TipoListaMovimentazione.PrelievoAllVen)
            Dim ChiaveList As Integer = InserisciListaMovimentazione(DBdata, DBdataTran, NumeroLista, ObjAllVen.DataAllestimento, Descrizione, _
                                                                        TipoListaMovimentazione.PrelievoAllVen, ObjAllVen.Magazzino, ObjAllVen.Magazzino, _
                                                                        "", ObjAllVen.Chiave, _
                                                                        "", (ConfLista.Codice & "").Trim, 0, TipoListaChiaviOrigine.AllestimentoVendita, ConfLista.TipoRiaperturaListeDerivate _
                                                                    )
            ' The header takes the preparation's warehouse as both origin and destination and its
            ' key as origin keys. ListaOrigine is 0 because this list is not derived from another
            ' one.
            If ChiaveList <= 0 Then Throw New Exception("er_InserisciListaMovimentazione")
            'determina tutte le righe da evadere
            Dim ArrAllVenRows As ArrayList = ObjAllestimenti.RecuperaRigheAllestimentoVendita(DBdata, DBdataTran, ObjAllVen.Chiave, False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox, 0, 1, False)
            If ArrAllVenRows Is Nothing Then Throw New Exception("er_RecuperaRigheAllestimentoVendita_" & ObjAllVen.Chiave)
            For Each ObjAllVenRow As FunzioniAllestimentiVendita.RigaAllestimento In ArrAllVenRows

                'Controlla che la riga dell'ordine di riferimento esista
                Dim ObjRigaRifOrdineVendita As FunzioniOrdiniVendita.RigaOrdine = ObjOrdini.RecuperaRigaOrdineVendita(DBdata, DBdataTran, ObjAllVenRow.ChiaveRigaOrdine, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
                ' Every preparation row must point to an existing sales order row. One missing row
                ' aborts the whole list.
                If ObjRigaRifOrdineVendita.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaOrdineVendita_" & ObjAllVenRow.ChiaveRigaOrdine)

                'Controlla se esiste già una riga per lo stesso prodotto con la stessa chiave di origine. se esiste aggiorna la riga esistente altrimenti inserisce una nuova riga
                Dim SQLString As String = "SELECT * FROM dt_maga_list_rows WHERE CHIAVELISTA=" & ChiaveList & " AND CHIAVEORIGINE=" & ObjAllVenRow.ChiaveAllestimento & " AND CODICEPRODOTTO='" & Utility.ValidateString(ObjAllVenRow.Prodotto, TelnoVan.TelnoVan.MatchType.Intero) & "'"
                ' The command joins the caller's transaction when there is one, so it sees rows
                ' inserted earlier in this same loop.
                Dim DBcommand As Odbc.OdbcCommand = Nothing : If DBdataTran Is Nothing Then DBcommand = New Odbc.OdbcCommand(SQLString, DBdata) Else DBcommand = New Odbc.OdbcCommand(SQLString, DBdata, DBdataTran)
                Dim DBAdapter As New Odbc.OdbcDataAdapter(DBcommand)
                Dim ListaDatatable As New DataTable
                DBAdapter.Fill(ListaDatatable)

                'Aggiorna la riga esistente
                If ListaDatatable.Rows.Count > 0 Then

                    Dim ObjRigaLista As New RigaListaMovimentazione
                    Dim DBRDRighe As IEnumerator(Of DataRow) = ListaDatatable.Rows.Cast(Of DataRow)().GetEnumerator
                    ' If several rows match, the last one read is the row that gets updated.
                    Do While DBRDRighe.MoveNext
                        ObjRigaLista = RiempiStrutturaRigaListaMovimentazione(DBRDRighe)
                    Loop
                    If ObjRigaLista.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaListaConStessoProdotto_" & ObjAllVenRow.Chiave)

                    ' Quantities add up, and the origin row keys are appended. For example, 5 + 3
                    ' gives 8, and "101" plus row 205 gives "101,205".
                    Dim Quantita As Decimal = ObjRigaLista.Quantita + ObjAllVenRow.Quantita
                    Dim ChiaveRigaOrigini As String = ObjRigaLista.ListaChiaviRigheOrigine & "," & ObjAllVenRow.Chiave
                    If Not Me.ModificaRigaListaMovimentazione( _
                        DBdata, DBdataTran, _
                        ObjRigaLista.Chiave, _
                        ObjRigaLista.ChiaveLista, _
                        ObjRigaLista.Data, _
                        ObjRigaLista.MagazzinoOrigine, _
                        ObjRigaLista.MagazzinoDestinazione, _
                        ObjRigaLista.CodiceProdotto, _
                        ObjRigaLista.UM, _
                        Quantita, _
                        ObjRigaLista.TipoLista, _
                        ObjRigaLista.ChiaveOrigine, _
                        ChiaveRigaOrigini, _
                        ObjRigaLista.ChiaveTestataLotto, _
                        ObjRigaLista.ChiaveLotto, _
                        False, _
                        ObjRigaLista.UbicazioneOrigine, _
                        ObjRigaLista.UbicazioneDestinazione, _
                        ObjRigaLista.TipoListaChiaviOrigine _
                    ) Then Throw New Exception("er_ModificaRigalistaMovimentazione_" & ObjRigaLista.Chiave)

                Else

                    'Inserisce una nuova riga su lista cassa per evadere il prodotto
                    Dim ChiaveRigaListaCass As Integer = InserisciRigaListaMovimentazione(DBdata, DBdataTran, ChiaveList, _
                                                                                            ObjAllVenRow.Prodotto, ObjAllVenRow.UnitaMisura, ObjAllVenRow.Quantita, _
                                                                                            TipoListaMovimentazione.PrelievoAllVen, _
                                                                                            ObjAllVen.Chiave, ObjAllVenRow.Chiave, 0, 0, False, _
                                                                                            UbicazioneOrigine, UbicazioneDestinazione, ObjAllVenRow.Magazzino, TipoListaChiaviOrigine.AllestimentoVendita _
                                                                                        )
                    ' Rows use the origin and destination locations passed by the caller. The
                    ' warehouse comes from the preparation row.
                    If ChiaveRigaListaCass <= 0 Then Throw New Exception("er_InserisciRigaListaMovimentazione_" & ObjAllVenRow.Chiave)

                End If

            Next
            ' The preparation is marked as listed only after all its rows are on the list. A
            ' failure here still discards everything, since the caller does not commit.
            If Not ObjAllestimenti.SettaAvanzamentoPrelievoAllestimentoVendita(DBdata, DBdataTran, ObjAllVen.Chiave, AvanzPrelievo.ListaGenerata) Then Throw New Exception("er_SettaAvanzamentoPrelievoAllestimentoVendita_" & ObjAllVen.Chiave)

            ' The header is re-read so that the derived lists are built from the stored values. A
            ' key of 0 means it was not found.
            Dim ObjList As ListaMovimentazione = RecuperaListaMovimentazione(DBdata, DBdataTran, ChiaveList)
            If ObjList.Chiave = 0 Then Throw New Exception("er_RecuperaListaMovimentazione_NuovaListaAllestimenti")
            ' Derived lists use the same configuration as the main list, starting from an empty
            ' Hashtable.
            If Not GeneraListeDerivate(DBdata, DBdataTran, ObjList, ConfLista, New Hashtable) Then _
                Throw New Exception("er_GeneraListeDerivate_" & ObjList.Chiave)

            ' Only the key of the main list is returned, not the keys of the derived lists.
            Return ChiaveList

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return -1

        End Try

    End Function


    ''' <summary>
    ''' Crea una lista di movimentazione a partire da un reclamo
    ''' </summary>
    ''' <param name="ObjReclamo">Reclamo</param>
    ''' <param name="ObjConfLista">Configurazione lista da associare alla lista da creare</param>
    ''' <returns>Restituisce la chiave della lista generata oppure <=0 in caso di errore</returns>
    Public Function CreaListaMovimentazioneDaReclamo( _
        ByVal ObjReclamo As FunzioniReclami.Reclamo, ByVal ObjConfLista As ListaMagazzinoDefault _
    ) As Integer

        ' Uses two connections, and the transaction is begun on the second one.
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataRead As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing

        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataRead.ConnectionString = Login.DBAziendaString
            DBdataRead.Open()
            DBdataTran = DBdataRead.BeginTransaction

            ' The inner overload names its second argument DBdata and writes through it. So the
            ' connection that owns DBdataTran must be passed in that position, as done here.
            Dim ChiaveLista As Integer = CreaListaMovimentazioneDaReclamo(DBdata, DBdataRead, DBdataTran, ObjReclamo, ObjConfLista)
            If ChiaveLista <= 0 Then Throw New Exception("er_CreaListaMovimentazioneDaReclamo_" & ObjReclamo.Chiave)

            ' The header and rows exist only after this commit.
            DBdataTran.Commit()
            DBdataRead.Close()
            DBdata.Close()

            Return ChiaveLista

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Try
                If DBdataTran IsNot Nothing AndAlso DBdataTran.Connection IsNot Nothing Then DBdataTran.Rollback()
            Catch
            End Try
            DBdataRead.Close()
            DBdata.Close()

            Return -1

        End Try

    End Function


    ''' <summary>
    ''' Crea una lista di movimentazione a partire da un reclamo
    ''' </summary>
    ''' <param name="ObjReclamo">Reclamo</param>
    ''' <param name="ObjConfLista">Configurazione lista da associare alla lista da creare</param>
    ''' <returns>Restituisce la chiave della lista generata oppure <=0 in caso di errore</returns>
    Public Function CreaListaMovimentazioneDaReclamo( _
        ByRef DBdataRead As Odbc.OdbcConnection, ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, _
        ByVal ObjReclamo As FunzioniReclami.Reclamo, ByVal ObjConfLista As ListaMagazzinoDefault _
    ) As Integer

        ' Creates a component list for a complaint. Writes go through DBdata with DBdataTran.
        ' Component and product reads go through DBdataRead, outside the transaction.
        Try

            Dim ObjProdotti As New FunzioniProdotti(Login)
            Dim ObjReclami As New FunzioniReclami(Login, Nothing)

            'Determina il prossimo numero lista
            Dim NumeroLista As String = RecuperaProssimoNumeroLista(DBdata, DBdataTran, (ObjConfLista.CodiceContatore & "").Trim, True)
            If (NumeroLista & "").Trim = "" Then Throw New Exception("er_RecuperaProssimoNumeroLista_" & (ObjConfLista.CodiceContatore & "").Trim)

            'determina la descrizione della lista se non è già stata assegnata
            Dim DescrizioneLista As String = ObjConfLista.DescrizioneLista
            Dim DizionarioSost As New Hashtable
            ' Fills the placeholders of the configured description template with today's date as
            ' dd/MM/yyyy and with the complaint number.
            DizionarioSost.Add("%DATA%", Date.Now.ToString("dd/MM/yyyy"))
            DizionarioSost.Add("%NUMERO%", ObjReclamo.NumeroReclamo)
            If Not CreaDescrizioneLista(DescrizioneLista, DizionarioSost, True) Then Throw New Exception("er_CreaDescrizioneLista_" & ObjConfLista.TipoLista)

            'determina il magazzino destinazione
            Dim MagzzinoDestinazione As String = ObjConfLista.MagazzinoDestinazione
            ' A non-blank component warehouse on the complaint overrides the configured
            ' destination warehouse.
            If (ObjReclamo.MagazzinoDestComponenti & "").Trim <> "" Then MagzzinoDestinazione = (ObjReclamo.MagazzinoDestComponenti & "").Trim

            'Inserisce la lista di prelievo 
            Dim ChiaveList As Integer = InserisciListaMovimentazione(DBdata, DBdataTran, NumeroLista, Date.Now.ToString("yyyyMMdd"), DescrizioneLista, _
                                                                        TipoListaMovimentazione.ComponentiReclamo, _
                                                                        ObjConfLista.MagazzinoOrigine, MagzzinoDestinazione, _
                                                                        "", ObjReclamo.Chiave, _
                                                                        ObjReclamo.Elemento, ObjConfLista.Codice, 0, _
                                                                        TipoListaChiaviOrigine.ChiaveReclamo, _
                                                                        ObjConfLista.TipoRiaperturaListeDerivate _
                                                                    )
            ' The header uses today's date as yyyyMMdd, converted to the Integer parameter. The
            ' complaint key is stored as origin keys and the complaint element as entity.
            If ChiaveList <= 0 Then Throw New Exception("er_InserisciListaMovimentazione")

            'determina i prodotti da prelevare dai componenti
            Dim DizionarioCompReclamo As New Dictionary(Of String, Decimal)          'Elenco componenti+quant 
            Dim ArrCompReclamo As ArrayList = ObjReclami.RecuperaComponentiReclamo(DBdataRead, ObjReclamo.Chiave)
            If ArrCompReclamo Is Nothing Then Throw New Exception("er_RecuperaComponentiReclamo_" & ObjReclamo.Chiave)
            For Each ObjComp As FunzioniReclami.ComponenteReclamo In ArrCompReclamo
                ' Components are grouped by code and their quantities summed. For example, two
                ' entries for one code with 2 and 3 become one row of 5. Dictionary keys compare
                ' case-sensitively, so codes that differ only in case stay separate rows.
                If DizionarioCompReclamo.ContainsKey(ObjComp.Componente) Then
                    DizionarioCompReclamo(ObjComp.Componente) += ObjComp.Quantita
                Else
                    DizionarioCompReclamo.Add(ObjComp.Componente, ObjComp.Quantita)
                End If
            Next

            'per ogni componente inserisce una regiga in lista
            For Each ObjComp As KeyValuePair(Of String, Decimal) In DizionarioCompReclamo

                Dim ObjProdotto As FunzioniProdotti.Prodotto = ObjProdotti.PrelevaProdotto(DBdataRead, ObjComp.Key, False, False)
                ' Each component must be an existing product. One missing product aborts the whole
                ' list.
                If (ObjProdotto.Codice & "").Trim = "" Then Throw New Exception("er_PrelevaProdotto_" & ObjComp.Key)

                ' Rows take type, locations and origin warehouse from the configuration. Origin
                ' keys are 0 and empty because the rows are tied to the complaint only through the
                ' header.
                Dim ChiaveRigaCP As Integer = InserisciRigaListaMovimentazione(DBdata, DBdataTran, ChiaveList, ObjProdotto.Codice, ObjProdotto.UnitaMisura, ObjComp.Value, _
                                                                    ObjConfLista.TipoLista, 0, "", 0, 0, True, _
                                                                    ObjConfLista.UbicazioneOrigine, ObjConfLista.UbicazioneDestinazione, ObjConfLista.MagazzinoOrigine, TipoListaChiaviOrigine.ChiaveReclamo)
                If ChiaveRigaCP <= 0 Then Throw New Exception("er_InserisciRigaListaMovimentazione_" & ObjReclamo.Chiave)

            Next

            Return ChiaveList

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return -1

        End Try

    End Function


    ''' <summary>
    ''' Crea una lista di movimentazione a partire da un programma di produzione
    ''' </summary>
    ''' <param name="ChiaviProgrammi">Chiavi dei programmi da evadere</param>
    ''' <param name="EscludiProdotti">Elenco coddici prodotto da non evadere (separati da virgola)</param>
    ''' <param name="UbicazioneOrigine">Codice Ubicazione di origine</param>
    ''' <param name="UbicazioneDestinazione">Codice Ubicazione di Destinazione</param>
    ''' <returns>Restituisce la chiave della lista generata oppure <=0 in caso di errore</returns>
    Public Function CreaListaMovimentazioneDaProgrammiProduzione( _
        ByVal ChiaviProgrammi As String, ByVal EscludiProdotti As String, _
        ByVal UbicazioneOrigine As String, ByVal UbicazioneDestinazione As String, _
        ByVal CreaListaPerOrdine As Boolean, ByVal DisabilitaControlloListe As Boolean, _
        Optional ByVal ChiaveListaRicreazione As Integer = 0 _
    ) As List(Of Integer)

        ' Opens its own connection and transaction for the production program path.
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing

        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            Dim ArrChiavi As List(Of Integer) = CreaListaMovimentazioneDaProgrammiProduzione(DBdata, DBdataTran, ChiaviProgrammi, EscludiProdotti, UbicazioneOrigine, UbicazioneDestinazione, CreaListaPerOrdine, DisabilitaControlloListe, ChiaveListaRicreazione)
            ' An empty result counts as a failure, so the transaction is committed only when at
            ' least one list was created. On failure the caller gets Nothing rather than an empty
            ' list.
            If ArrChiavi Is Nothing OrElse ArrChiavi.Count <= 0 Then Throw New Exception("er_CreaListaMovimentazioneDaProgrammiProduzione_" & ChiaviProgrammi)

            DBdataTran.Commit()
            DBdata.Close()

            Return ArrChiavi

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Try
                If DBdataTran IsNot Nothing AndAlso DBdataTran.Connection IsNot Nothing Then DBdataTran.Rollback()
            Catch
            End Try
            DBdata.Close()

            Return Nothing

        End Try

    End Function


End Class
