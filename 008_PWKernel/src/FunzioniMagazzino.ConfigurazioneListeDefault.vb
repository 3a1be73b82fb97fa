' Reads warehouse list preset configurations from the dt_maga_list_preset table and maps each row
' into a ListaMagazzinoDefault. It can fetch one preset by code, a filtered list, or a dictionary
' of presets flagged for vertical export, and it can check whether a code exists. It can also pick
' the inbound list code for a product from its suggested location's area, falling back to a
' per-product-level receiving configuration. Every public operation has three overloads: one opens
' its own connection from Login.DBAziendaString, one takes an open connection, and one also takes
' a transaction. All reads cover only rows whose DITTA is empty or equals Login.Azienda, and
' errors are logged with Utility.LogRecord instead of being thrown.
Partial Public Class FunzioniMagazzino

#Region "Configurazione liste default"

    ''' <summary>
    ''' Maps the row at the enumerator's Current position, so the caller must already have called
    ''' MoveNext and had it return True. A missing column or a value that cannot be assigned to its
    ''' property throws, and that is logged and turned into Nothing rather than a partly filled
    ''' object.
    ''' </summary>
    Private Function RiempiStrutturaListeMagazzinoDefault(ByVal RigheDati As IEnumerator(Of DataRow)) As ListaMagazzinoDefault
        Try
            Return New FunzioniMagazzino.ListaMagazzinoDefault With {
                .Codice = RigheDati.Current("CODICE"),
                .Descrizione = RigheDati.Current("DESCRIZIONE"),
                .MagazzinoOrigine = RigheDati.Current("MAGAZZINOORIGINE"),
                .MagazzinoDestinazione = RigheDati.Current("MAGAZZINODESTINAZIONE"),
                .CodiceEntita = RigheDati.Current("CODICEELEMENTO"),
                .TipoLista = RigheDati.Current("TIPOLISTA"),
                .DescrizioneLista = RigheDati.Current("DESCRIZIONELISTA"),
                .UbicazioneOrigine = RigheDati.Current("UBICAZIONEORIGINEDEFAULT"),
                .UbicazioneDestinazione = RigheDati.Current("UBICAZIONEDESTINAZIONEDEFAULT"),
                .BloccaQtaPrelievi = RigheDati.Current("LIMITAQTAPRELIEVO"),
                .UsaUbiMobiliPerSuggerito = RigheDati.Current("USAUBIMOBILEPERSUGGERIMENTO"),
                .SuggerisciLotto = RigheDati.Current("SUGGERISCILOTTO"),
                .SuggerisciUbicazione = RigheDati.Current("SUGGERISCIUBICAZIONE"),
                .AggiungiProdotti = RigheDati.Current("AGGIUNTAPRODOTTI"),
                .ListaUbiOrigine = RigheDati.Current("LISTAUBIORIGINE"),
                .ListaUbiDestinazione = RigheDati.Current("LISTAUBIDESTINAZIONE"),
                .BloccaUbiUguali = RigheDati.Current("BLOCCAUBIUGUALI"),
                .CreazioneListeLocali = RigheDati.Current("CREAZIONELISTELOCALI"),
                .ConfermaEccesso = RigheDati.Current("CONFERMAECCESSO"),
                .BloccaFittizio = RigheDati.Current("BLOCCAFITTIZIO"),
                .UsaPasswordPrelievi = RigheDati.Current("USAPASSWORDPRELIEVO"),
                .UtilizzoUbiOri = RigheDati.Current("UTILIZZOUBIORI"),
                .UtilizzoUbiDest = RigheDati.Current("UTILIZZOUBIDEST"),
                .UtilizzaPeso = RigheDati.Current("UTILIZZAPESO"),
                .AbilitaFunzioniPacking = RigheDati.Current("ABILITAFUNZIONIPACKING"),
                .AbilitaMovimentiMagazzino = RigheDati.Current("MAGAMOV"),
                .UsaGruppoMagazzino = RigheDati.Current("USAGRUPPOMAGAZZINO"),
                .CausaleDDTTra = RigheDati.Current("CAUSALEDDTTRA"),
                .CodiceListaAssociata = RigheDati.Current("CODICELISTAASSOCIATA"),
                .CodiceContatore = RigheDati.Current("CODICECONTATORE"),
                .GeneraListeDerivate = RigheDati.Current("GENERALISTEDERIVATE"),
                .CodiceListaDerivata = RigheDati.Current("CODICELISTADERIVATA"),
                .RiportaRigheListeFiglie = RigheDati.Current("RIPORTARIGHELISTEFIGLIE"),
                .RiaperturaAutomatica = RigheDati.Current("RIAPRIAUTOMATICO"),
                .EsportaListaMagazzinoVerticale = RigheDati.Current("ESPORTALISTAMAGAZZINOVERTICALE"),
                .IgnoraStatoAttesa = RigheDati.Current("IGNORASTATOATTESA"),
                .AreePerListeParziali = RigheDati.Current("AREEPERLISTEPARZIALI"),
                .TipoRiaperturaListeDerivate = RigheDati.Current("TIPORIAPERTURALISTEDERIVATE"),
                .ControllaDiscrepanze = RigheDati.Current("CONTROLLADISCREPANZE"),
                .VisualizzaDescrizioneProdotto = RigheDati.Current("VISUALIZZADESCRIZIONEPROD"),
                .VisualizzaMagazzinoOrigine = RigheDati.Current("VISUALIZZAMAGAZZINOORIGINE"),
                .VisualizzaMagazzinoDestinazione = RigheDati.Current("VISUALIZZAMAGAZZINODESTINAZIONE")
            }
        Catch ex As Exception
            ' Because Nothing is returned here, the list loader can hold Nothing entries and the
            ' single-code loader can return Nothing for a bad row.
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens a connection from the current login and closes it after a successful read. It passes a
    ''' Nothing transaction so the three-argument overload builds a command without one.
    ''' </summary>
    Public Function RecuperaConfigurazioneListaDefault(ByVal Codice As String) As ListaMagazzinoDefault
        Dim DBData As New Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim DBDataTran As Odbc.OdbcTransaction = Nothing
            Dim Risultato As ListaMagazzinoDefault = RecuperaConfigurazioneListaDefault(DBData, DBDataTran, Codice)
            DBData.Close()
            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Use this overload when the caller already holds an open connection but no transaction.
    ''' </summary>
    Public Function RecuperaConfigurazioneListaDefault(ByRef DBdata As Odbc.OdbcConnection, ByVal Codice As String) As ListaMagazzinoDefault
        Try
            Return RecuperaConfigurazioneListaDefault(DBdata, Nothing, Codice)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns a freshly constructed empty ListaMagazzinoDefault when no row matches, so no match
    ''' cannot be told apart from a match by a Nothing check. Only failures return Nothing.
    ''' </summary>
    Public Function RecuperaConfigurazioneListaDefault(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Codice As String) As ListaMagazzinoDefault
        Try
            Dim Risultato As New ListaMagazzinoDefault()
            Dim Sql As String = ""
            ' Rows with a non-empty STATO are skipped, and rows with an empty or missing DITTA are
            ' shared by all companies, so a shared preset and a company-specific preset can both
            ' match the same CODICE.
            Sql = "SELECT * FROM dt_maga_list_preset WHERE (STATO IS NULL OR STATO='') AND (DITTA IS NULL OR DITTA='' OR DITTA=?) AND CODICE=?"
            Dim CMD As Odbc.OdbcCommand = Nothing
            ' The command joins the caller's transaction only when one is given. Otherwise it runs
            ' directly on the connection.
            If DBdataTran Is Nothing Then
                CMD = New Odbc.OdbcCommand(Sql, DBdata)
            Else
                CMD = New Odbc.OdbcCommand(Sql, DBdata, DBdataTran)
            End If
            ' ODBC binds ? placeholders by position, not by name, so these two AddWithValue calls
            ' must stay in the same order as DITTA and CODICE in the SQL. Null values become empty
            ' strings, so a Nothing code matches only rows whose CODICE is an empty string.
            CMD.Parameters.AddWithValue("@Azienda", If(Login.Azienda, ""))
            CMD.Parameters.AddWithValue("@Codice", If(Codice, ""))
            Dim Tabella As New DataTable
            Using Adattatore As New Odbc.OdbcDataAdapter(CMD)
                Adattatore.Fill(Tabella)
            End Using
            ' The filled rows are copied into a list so they can be walked through an
            ' IEnumerator(Of DataRow), which is the shape RiempiStrutturaListeMagazzinoDefault
            ' reads from.
            Dim Righe As New List(Of DataRow)
            For Each Riga As DataRow In Tabella.Rows
                Righe.Add(Riga)
            Next
            Dim RigheDati As IEnumerator(Of DataRow) = Righe.GetEnumerator()
            If RigheDati Is Nothing Then Throw New Exception("er_GetIEnumerator_" + Sql)
            ' Each matching row overwrites Risultato, so when several rows match, for example one
            ' shared and one company-specific, the last row returned wins. With no ORDER BY, that
            ' order depends on the database.
            Do While RigheDati.MoveNext
                Risultato = RiempiStrutturaListeMagazzinoDefault(RigheDati)
            Loop
            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Opens and closes its own connection around the transaction-aware overload. WhereConditions
    ''' is passed through unchanged.
    ''' </summary>
    Public Function RecuperaListaConfigurazioniListeMagazzinoDefault(Optional ByVal WhereConditions As Specialized.StringCollection = Nothing) As List(Of ListaMagazzinoDefault)
        Dim DBData As New Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim DBDataTran As Odbc.OdbcTransaction = Nothing
            Dim Risultato As List(Of ListaMagazzinoDefault) = RecuperaListaConfigurazioniListeMagazzinoDefault(DBData, DBDataTran, WhereConditions)
            DBData.Close()
            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    Public Function RecuperaListaConfigurazioniListeMagazzinoDefault(ByRef DBdata As Odbc.OdbcConnection, Optional ByVal WhereConditions As Specialized.StringCollection = Nothing) As List(Of ListaMagazzinoDefault)
        Try
            Return RecuperaListaConfigurazioniListeMagazzinoDefault(DBdata, Nothing, WhereConditions)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Builds the query by string concatenation. Each entry of WhereConditions is appended as a raw
    ''' SQL fragment joined with AND, so callers must pass complete, valid predicates on
    ''' dt_maga_list_preset columns. For example, {"TIPOLISTA=1", "MAGAMOV=1"} adds " AND
    ''' TIPOLISTA=1 AND MAGAMOV=1".
    ''' </summary>
    Public Function RecuperaListaConfigurazioniListeMagazzinoDefault(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, Optional ByVal WhereConditions As Specialized.StringCollection = Nothing) As List(Of ListaMagazzinoDefault)
        Try
            Dim Risultati As New List(Of ListaMagazzinoDefault)
            Dim Sql As String = ""
            ' Login.Azienda is inserted into the SQL text directly, not bound as a parameter as in
            ' the single-code query.
            Sql = "SELECT * FROM dt_maga_list_preset WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" + Login.Azienda + "') AND (STATO IS NULL OR STATO='')"
            If Not WhereConditions Is Nothing AndAlso WhereConditions.Count > 0 Then
                For Each Where As String In WhereConditions
                    Sql += " AND " + Where
                Next
            End If
            ' A Nothing enumerator from Utility.GetIEnumerator is treated as a query failure. The
            ' exception is logged and the whole method returns Nothing.
            Dim RigheDati As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBdata, DBdataTran, Sql)
            If RigheDati Is Nothing Then Throw New Exception("er_GetIEnumerator_" + Sql)
            Do While RigheDati.MoveNext
                ' The mapped result is added even when it is Nothing, so a row that fails to map
                ' leaves a Nothing entry in the list instead of being dropped.
                Risultati.Add(RiempiStrutturaListeMagazzinoDefault(RigheDati))
            Loop
            Return Risultati
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Opens its own connection and treats a Nothing result from the inner overload as an error.
    ''' The Finally block closes the connection on both the success and the failure paths.
    ''' </summary>
    Public Function RecuperaHashConfigurazioniEsportabili() As Dictionary(Of String, ListaMagazzinoDefault)
        Dim DBdata As New Odbc.OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim DBdataTran As Odbc.OdbcTransaction = Nothing
            Dim Risultati As Dictionary(Of String, ListaMagazzinoDefault) = RecuperaHashConfigurazioniEsportabili(DBdata, DBdataTran)
            If Risultati Is Nothing Then Throw New Exception("er_RecuperaHashConfigurazioniEsportabili")
            DBdata.Close()
            Return Risultati
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    Public Function RecuperaHashConfigurazioniEsportabili(ByRef DBData As Odbc.OdbcConnection) As Dictionary(Of String, ListaMagazzinoDefault)
        Try
            Return RecuperaHashConfigurazioniEsportabili(DBData, Nothing)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    Public Function RecuperaHashConfigurazioniEsportabili(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction) As Dictionary(Of String, ListaMagazzinoDefault)
        Try
            ' Only presets with ESPORTALISTAMAGAZZINOVERTICALE = 1 are loaded, with the same
            ' company and STATO filters as the other reads.
            Dim Sql As String = "SELECT * FROM dt_maga_list_preset WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" + Login.Azienda + "') AND (STATO IS NULL OR STATO='') AND ESPORTALISTAMAGAZZINOVERTICALE = 1"
            Dim RigheDati As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBData, DBDataTran, Sql)
            If RigheDati Is Nothing Then Throw New Exception("er_GetIEnumerator_" + Sql)
            ' The dictionary is keyed by CODICE. If two matching rows share a code, for example a
            ' shared preset and a company one, Add throws and the whole method returns Nothing.
            Dim Risultati As New Dictionary(Of String, ListaMagazzinoDefault)
            Do While RigheDati.MoveNext
                Risultati.Add(
                    RigheDati.Current("CODICE"),
                    RiempiStrutturaListeMagazzinoDefault(RigheDati)
                )
            Loop
            Return Risultati
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Opens its own connection and treats a Nothing or blank list code as a failure, logging the
    ''' product, warehouse and origin location. On failure it returns Nothing, while the inner
    ''' overloads return an empty string.
    ''' </summary>
    Public Function CalcolaConfigurazioneListaCaricoDaUbicazioneSuggerita(ByVal ObjProd As FunzioniProdotti.Prodotto, ByVal Magazzino As String, ByVal UbicazioneOrigine As String, ByRef HashUbicazioni As Dictionary(Of String, Ubicazione), ByRef HashScaffali As Dictionary(Of String, Scaffale), ByRef HashAree As Dictionary(Of String, Area)) As String
        Dim DBdata As New Odbc.OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim DBDataTran As Odbc.OdbcTransaction = Nothing
            Dim Risultato As String = CalcolaConfigurazioneListaCaricoDaUbicazioneSuggerita(DBdata, DBDataTran, ObjProd, Magazzino, UbicazioneOrigine, HashUbicazioni, HashScaffali, HashAree)
            If If(Risultato, "").Trim = "" Then Throw New Exception("er_CalcolaConfigurazioneListaCaricoDaUbicazioneSuggerita_" + ObjProd.Codice + "_" + Magazzino + "_" + UbicazioneOrigine)
            DBdata.Close()
            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Passes a Nothing transaction through. The three cache dictionaries are handed on unchanged
    ''' so the inner overload can fill them.
    ''' </summary>
    Public Function CalcolaConfigurazioneListaCaricoDaUbicazioneSuggerita(ByRef DBData As Odbc.OdbcConnection, ByVal ObjProd As FunzioniProdotti.Prodotto, ByVal Magazzino As String, ByVal UbicazioneOrigine As String, ByRef HashUbicazioni As Dictionary(Of String, Ubicazione), ByRef HashScaffali As Dictionary(Of String, Scaffale), ByRef HashAree As Dictionary(Of String, Area)) As String
        Try
            Return CalcolaConfigurazioneListaCaricoDaUbicazioneSuggerita(DBData, Nothing, ObjProd, Magazzino, UbicazioneOrigine, HashUbicazioni, HashScaffali, HashAree)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Picks the inbound list code for a product. It first tries the dedicated inbound list of the
    ''' area that holds the product's suggested location. Failing that, it uses the receiving
    ''' configuration for the product's level, but only if that configuration's location equals
    ''' UbicazioneOrigine. The ByRef dictionaries act as caches shared across calls: a shelf,
    ''' location or area loaded from the database is added so later calls skip the query. Any
    ''' failure returns "".
    ''' </summary>
    Public Function CalcolaConfigurazioneListaCaricoDaUbicazioneSuggerita(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal ObjProd As FunzioniProdotti.Prodotto, ByVal Magazzino As String, ByVal UbicazioneOrigine As String, ByRef HashUbicazioni As Dictionary(Of String, Ubicazione), ByRef HashScaffali As Dictionary(Of String, Scaffale), ByRef HashAree As Dictionary(Of String, Area)) As String
        Try
            Dim ObjArea As Area = Nothing
            Dim CodiceArea As String = ""
            Dim UbicazioneSuggerita As UbicazioneSuggeritaProdotto = RecuperaUbicazioneSuggeritaProdotto(DBData, DBDataTran, ObjProd.Codice, Magazzino)
            ' A Chiave above zero is taken as a suggested location record for this product and
            ' warehouse. Otherwise the area step is skipped and only the product-level fallback is
            ' tried.
            If UbicazioneSuggerita.Chiave > 0 Then
                ' When neither a location nor a shelf is set, the suggestion's own Area field
                ' gives the area code directly.
                If (UbicazioneSuggerita.Ubicazione Is Nothing OrElse UbicazioneSuggerita.Ubicazione.Trim = "") AndAlso (UbicazioneSuggerita.Scaffale Is Nothing OrElse UbicazioneSuggerita.Scaffale.Trim = "") AndAlso Not UbicazioneSuggerita.Area Is Nothing Then
                    CodiceArea = UbicazioneSuggerita.Area.Trim
                ElseIf (UbicazioneSuggerita.Ubicazione Is Nothing OrElse UbicazioneSuggerita.Ubicazione.Trim = "") AndAlso (UbicazioneSuggerita.Scaffale Is Nothing OrElse UbicazioneSuggerita.Scaffale.Trim = "") = False Then
                    Dim UbiScaffale As Scaffale = Nothing
                    If HashScaffali.ContainsKey(UbicazioneSuggerita.Scaffale) Then
                        UbiScaffale = HashScaffali(UbicazioneSuggerita.Scaffale)
                    Else
                        UbiScaffale = RecuperaScaffale(DBData, DBDataTran, UbicazioneSuggerita.Scaffale, "")
                        ' A shelf loaded with a blank code is taken as not found, and the whole
                        ' calculation fails.
                        If UbiScaffale.Codice Is Nothing OrElse UbiScaffale.Codice.Trim = "" Then Throw New Exception("er_RecuperaScaffale_" + UbicazioneSuggerita.Scaffale)
                        HashScaffali.Add(UbiScaffale.Codice, UbiScaffale)
                    End If
                    CodiceArea = If(UbiScaffale.CodiceArea, "").Trim
                ElseIf (UbicazioneSuggerita.Ubicazione Is Nothing OrElse UbicazioneSuggerita.Ubicazione.Trim = "") = False Then
                    Dim UbiUbicazione As Ubicazione = Nothing
                    If HashUbicazioni.ContainsKey(UbicazioneSuggerita.Ubicazione) Then
                        UbiUbicazione = HashUbicazioni(UbicazioneSuggerita.Ubicazione)
                    Else
                        UbiUbicazione = RecuperaUbicazione(DBData, DBDataTran, UbicazioneSuggerita.Ubicazione)
                        If UbiUbicazione.Codice Is Nothing OrElse UbiUbicazione.Codice.Trim = "" Then Throw New Exception("er_RecuperaUbicazione_" + UbicazioneSuggerita.Ubicazione)
                        HashUbicazioni.Add(UbiUbicazione.Codice, UbiUbicazione)
                    End If
                    CodiceArea = If(UbiUbicazione.CodiceArea, "").Trim
                End If
                ' A blank area code, for example from a shelf or location with no area, skips the
                ' dedicated list and falls through to the product-level configuration.
                If Not CodiceArea Is Nothing AndAlso CodiceArea.Trim <> "" Then
                    If HashAree.ContainsKey(CodiceArea) Then
                        ObjArea = HashAree(CodiceArea)
                    Else
                        ObjArea = RecuperaArea(DBData, DBDataTran, CodiceArea)
                        If ObjArea.Codice Is Nothing OrElse ObjArea.Codice.Trim = "" Then Throw New Exception("er_RecuperaArea_" + CodiceArea)
                        HashAree.Add(ObjArea.Codice, ObjArea)
                    End If
                    ' Only a non-blank CodiceListaDedicataCarico ends the method here. An area
                    ' without one also falls through to the product-level fallback.
                    If (ObjArea.CodiceListaDedicataCarico Is Nothing OrElse ObjArea.CodiceListaDedicataCarico.Trim = "") = False Then
                        Return ObjArea.CodiceListaDedicataCarico.Trim
                    End If
                End If
            End If
            Dim ConfigurazioneUbiRic As ConfigurazioneUbiRicezioneDefault = RecuperaUbiRicezioneDaLivelloProdotto(DBData, DBDataTran, Magazzino, ObjProd.LivelloProd)
            ' The fallback is accepted only when it has a list code and its receiving location is
            ' exactly UbicazioneOrigine. Otherwise the method fails with er_NoConfigDefault, which
            ' callers see as "".
            If ConfigurazioneUbiRic.CodiceLista Is Nothing OrElse ConfigurazioneUbiRic.CodiceLista.Trim = "" OrElse Not ConfigurazioneUbiRic.Ubicazione = UbicazioneOrigine Then Throw New Exception("er_NoConfigDefault_" + ObjProd.Codice + "_" + Magazzino)
            Return ConfigurazioneUbiRic.CodiceLista
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Opens its own connection and maps any failure to stResult.Errore. The Finally block makes
    ''' sure the connection is closed.
    ''' </summary>
    Public Function ControllaConfigurazioneListeMovimentazioniUnivoca(ByVal Codice As String) As TelnoVan.TelnoVan.stResult
        Dim DBdata As New Odbc.OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim DBDataTran As Odbc.OdbcTransaction = Nothing
            Dim Risultato As TelnoVan.TelnoVan.stResult = ControllaConfigurazioneListeMovimentazioniUnivoca(DBdata, DBDataTran, Codice)
            DBdata.Close()
            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return TelnoVan.TelnoVan.stResult.Errore
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    Public Function ControllaConfigurazioneListeMovimentazioniUnivoca(ByRef DBdata As Odbc.OdbcConnection, ByVal Codice As String) As TelnoVan.TelnoVan.stResult
        Try
            Return ControllaConfigurazioneListeMovimentazioniUnivoca(DBdata, Nothing, Codice)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return TelnoVan.TelnoVan.stResult.Errore
        End Try
    End Function
    ''' <summary>
    ''' Counts presets with this code for the current company or with no company. Unlike the read
    ''' queries it does not filter on STATO, so presets with a non-empty STATO also count.
    ''' </summary>
    Public Function ControllaConfigurazioneListeMovimentazioniUnivoca(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Codice As String) As TelnoVan.TelnoVan.stResult
        Try
            Dim Sql As String = "SELECT COUNT(*) FROM dt_maga_list_preset WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND CODICE = ?"
            Dim CMD As Odbc.OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                CMD = New Odbc.OdbcCommand(Sql, DBdata)
            Else
                CMD = New Odbc.OdbcCommand(Sql, DBdata, DBdataTran)
            End If
            ' Positional ODBC parameters: the company must be bound before the code to match the
            ' placeholder order.
            CMD.Parameters.AddWithValue("@Azienda", If(Login.Azienda, ""))
            CMD.Parameters.AddWithValue("@Codice", If(Codice, ""))
            ' No matching row returns -1, which is neither Corretto nor Errore. One or more rows,
            ' including duplicates, return Corretto.
            If CMD.ExecuteScalar = 0 Then Return -1
            Return TelnoVan.TelnoVan.stResult.Corretto
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return TelnoVan.TelnoVan.stResult.Errore
        End Try
    End Function

#End Region

End Class
