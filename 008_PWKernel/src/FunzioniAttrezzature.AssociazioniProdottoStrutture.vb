' Reads, adds and deletes links in table an_prod_attr_apr between equipment codes and final
' product or family codes, and looks up a material code by description in an_prod_attr_mat; it
' also declares the structures and enumerations used by equipment code. Most operations are
' overloads: a public entry opens its own connection and, for writes, its own transaction, then
' hands the SQL to an overload that takes the caller's connection and optional transaction. Writes
' commit on success and roll back on any failure. Errors are logged through Utility.LogRecord and
' reported as Nothing, False or "" rather than thrown, so callers must check the return value.
' Reads of an_prod_attr_apr keep only rows with empty STATO and a DITTA that is empty or equal to
' the login's company.
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniAttrezzature

#Region "Funzioni Complesse - Open Close Transazionale"

#Region " Recupera "

    ''' <summary>
    ''' Overload for callers that hold an open connection but no transaction; it delegates with a
    ''' Nothing transaction. On failure it returns Nothing, not an empty list.
    ''' </summary>
    Public Function RecuperaAttrezzatureDaCodiceFinale(ByRef DBdata As Odbc.OdbcConnection, ByVal CodiceProdottoFinale As String, ByVal TipoCodiceAssociazione As TipoCodiceAssociazione) As List(Of Attrezzatura)
        Try
            Return Me.RecuperaAttrezzatureDaCodiceFinale(DBdata, Nothing, CodiceProdottoFinale, TipoCodiceAssociazione)
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' For each distinct equipment code linked to the final code under the given association type,
    ''' loads the full Attrezzatura through RecuperaAttrezzatura on the same connection and
    ''' transaction. The list follows the order of the query rows. It is empty when no link matches
    ''' and Nothing if any step throws.
    ''' </summary>
    Public Function RecuperaAttrezzatureDaCodiceFinale(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal CodiceProdottoFinale As String, ByVal TipoCodiceAssociazione As TipoCodiceAssociazione) As List(Of Attrezzatura)
        Try
            Dim Lista As New List(Of Attrezzatura)
            ' The STATO and DITTA filters treat NULL and empty alike, so rows with no company are
            ' visible to every company.
            Dim Stringa As String = "SELECT DISTINCT CODICEATTREZZATURA FROM an_prod_attr_apr WHERE (STATO IS NULL OR STATO='') AND (DITTA IS NULL OR DITTA='' OR DITTA=?)"
            ' The enum is appended as its integer value, e.g. Famiglia gives
            ' "TIPOCODICEASSOCIAZIONE = 1"; NonImpostato gives -1 and so matches only rows stored
            ' with -1.
            Stringa = Stringa & " AND  CODICEFINALE=? AND TIPOCODICEASSOCIAZIONE = " & TipoCodiceAssociazione

            ' OdbcCommand binds ? placeholders by position, not by name, so the parameters below
            ' must be added in the order DITTA, then CODICEFINALE.
            Dim iReader As Odbc.OdbcCommand = New Odbc.OdbcCommand(Stringa, DBdata, DBdataTran)
            ' Concatenating with "" turns a Nothing company into an empty string, so no null
            ' parameter is sent.
            iReader.Parameters.AddWithValue("@DITTA", Me.Login.Azienda & "")
            ' Leading and trailing blanks in the argument are dropped before matching.
            iReader.Parameters.AddWithValue("@CODICEFINALE", (CodiceProdottoFinale & "").Trim)
            Dim Dsr As New Odbc.OdbcDataAdapter(iReader)
            Dim DT As New DataTable

            Dsr.Fill(DT)

            For Each dr In DT.Rows
                ' The code read back is trimmed too before the equipment is loaded.
                Lista.Add(Me.RecuperaAttrezzatura(DBdata, DBdataTran, (dr("CODICEATTREZZATURA") & "").trim))
            Next

            Return Lista

        Catch ex As Exception
            Me.Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Self-contained entry: opens a connection from Login.DBAziendaString, runs the query without
    ''' a transaction and closes it in Finally whatever the outcome. State 0 is
    ''' ConnectionState.Closed, so Close is called only when the connection is still open.
    ''' </summary>
    Public Function RecuperaProdottiDaAttrezzatura(ByVal CodAttrezzatura As String) As ArrayList
        Dim DBdata As New Odbc.OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Return Me.RecuperaProdottiDaAttrezzatura(DBdata, Nothing, CodAttrezzatura)
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> 0 Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Same as the transactional overload with no transaction, for callers that already own an open
    ''' connection.
    ''' </summary>
    Public Function RecuperaProdottiDaAttrezzatura(ByRef DBdata As Odbc.OdbcConnection, ByVal CodAttrezzatura As String) As ArrayList
        Try
            Return Me.RecuperaProdottiDaAttrezzatura(DBdata, Nothing, CodAttrezzatura)
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Fills an untyped ArrayList with whatever FunzioniProdotti.PrelevaProdotto returns for each
    ''' distinct final code linked to the equipment, in query order; the two True flags are passed
    ''' through unchanged. Unlike the product-to-equipment lookup, no association type is filtered,
    ''' so both product and family links come back. The list is empty when nothing matches and
    ''' Nothing on any exception.
    ''' </summary>
    Public Function RecuperaProdottiDaAttrezzatura(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal CodAttrezzatura As String) As ArrayList
        Try
            Dim PDBasic As New FunzioniProdotti(Login)

            Dim Lista As New ArrayList
            Dim stringa As String
            stringa = "SELECT DISTINCT CODICEFINALE AS CODICEPRODOTTOFINALE FROM an_prod_attr_apr WHERE (STATO IS NULL OR STATO='') AND (DITTA IS NULL OR DITTA='' OR DITTA=?)"
            stringa = stringa & " AND  CODICEATTREZZATURA=?"

            Dim iReader As Odbc.OdbcCommand = Nothing

            ' Picks the constructor so that the command joins a transaction only when one is
            ' supplied.
            If DBdataTran Is Nothing Then
                iReader = New Odbc.OdbcCommand(stringa, DBdata)
            Else
                iReader = New Odbc.OdbcCommand(stringa, DBdata, DBdataTran)
            End If
            ' Positional order: DITTA first, then CODICEATTREZZATURA, matching the two ? marks.
            iReader.Parameters.AddWithValue("@DITTA", Me.Login.Azienda & "")
            iReader.Parameters.AddWithValue("@CODICEATTREZZATURA", (CodAttrezzatura & "").Trim)

            Dim Dsr As New Odbc.OdbcDataAdapter(iReader)
            Dim DT As New DataTable

            Dsr.Fill(DT)

            For Each dr In DT.Rows
                Lista.Add(PDBasic.PrelevaProdotto(DBdata, DBdataTran, (dr("CODICEPRODOTTOFINALE") & "").trim, True, True))
            Next

            Return Lista

        Catch ex As Exception
            Me.Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#End Region

#Region "  Associazioni attrezzature prodotti ad anticipo "

    ''' <summary>
    ''' Opens its own connection and transaction, delegates the insert and commits it.
    ''' </summary>
    Public Function inserisciAssociazioneAttrzProdotto(ByVal CodiceAttrezzatura As String, ByVal CodiceFinale As String, ByVal TipoCodiceAssociazione As TipoCodiceAssociazione) As Boolean
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction
            ' A False result is turned into an exception, so rollback, logging and the False
            ' return all happen in the one Catch block.
            If Me.inserisciAssociazioneAttrzProdotto(DBdata, DBdataTran, CodiceAttrezzatura, CodiceFinale, TipoCodiceAssociazione) = False Then Throw New Exception("er_inserisciAssociazioneAttrzProdotto")
            DBdataTran.Commit()
            ' Closed here on success; Finally then sees State 0 and skips a second Close.
            DBdata.Close()
            Return True
        Catch ex As Exception
            ' esco con il rollback della transazione
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Me.Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> 0 Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Inserts one association row inside the caller's transaction after checking the login
    ''' licence, and returns True only when exactly one row was written. The caller owns commit and
    ''' rollback: a False return leaves the transaction open for the caller to roll back.
    ''' </summary>
    Public Function inserisciAssociazioneAttrzProdotto(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal CodiceAttrezzatura As String, ByVal CodiceFinale As String, ByVal TipoCodiceAssociazione As TipoCodiceAssociazione) As Boolean
        Try
            If Login.validLicense = False Then Throw New Exception("er_validLicense")

            Dim CmdInsStr As String
            CmdInsStr = "INSERT INTO an_prod_attr_apr (INUSE,USERINUSE,PRGINUSE,PWUTENTE,PWPROGRAMMA,DITTA,STATO,"
            CmdInsStr = CmdInsStr & "CHIAVE,CODICEATTREZZATURA,CODICEFINALE,TIPOCODICEASSOCIAZIONE)"
            ' INUSE is written as 0, and USERINUSE, PRGINUSE, PWPROGRAMMA and STATO as empty
            ' strings, so the new row passes the empty-STATO filter of the read queries.
            CmdInsStr = CmdInsStr & " VALUES(0,'','',?,'',?,'',"
            ' The key is computed in the same statement as the highest existing CHIAVE plus one,
            ' across all companies; existing keys 1, 2, 7 give 8, and an empty table gives 1
            ' through COALESCE.
            CmdInsStr = CmdInsStr & "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM an_prod_attr_apr AS NEWK),"
            CmdInsStr = CmdInsStr & "?,"
            CmdInsStr = CmdInsStr & "?,"
            ' The enum is appended as its integer value, e.g. Prodotto stores 0.
            CmdInsStr = CmdInsStr & TipoCodiceAssociazione & ")"

            Dim CmdInsert As New Odbc.OdbcCommand(CmdInsStr, DBdata, DBdataTran)
            ' Four positional parameters, in the order PWUTENTE, DITTA, CODICEATTREZZATURA,
            ' CODICEFINALE, match the ? marks in the VALUES list.
            CmdInsert.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
            CmdInsert.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            ' Both codes pass through Utility.ValidateString with the alphanumeric match type
            ' before they are stored; the trailing & "" maps a Nothing result to an empty string.
            CmdInsert.Parameters.AddWithValue("@CODICEATTREZZATURA", Me.Utility.ValidateString(CodiceAttrezzatura, MatchType.AlfaNumericString) & "")
            CmdInsert.Parameters.AddWithValue("@CODICEFINALE", Me.Utility.ValidateString(CodiceFinale & "", MatchType.AlfaNumericString) & "")
            Dim NumRec As Integer = CmdInsert.ExecuteNonQuery()
            ' Any row count other than one counts as failure.
            If NumRec <> 1 Then Throw New Exception("er_inserisciAssociazioneAttrzProdotto")
            Return True
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Delete counterpart of the insert wrapper: it uses its own connection and transaction,
    ''' commits on success, and rolls back and returns False on any failure.
    ''' </summary>
    Public Function EliminaAssociazioneAttrezzaturaProdotto(ByVal Chiave As Integer) As Boolean
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction
            If Me.EliminaAssociazioneAttrezzaturaProdotto(DBdata, DBdataTran, Chiave) = False Then Throw New Exception("er_EliminaAssociazioneAttrezzaturaProdotto")
            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            ' esco con il rollback della transazione
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Me.Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> 0 Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Deletes the row whose CHIAVE equals the key through Utility.DeleteRecord on the caller's
    ''' connection and transaction; the final True is passed through unchanged. It succeeds only
    ''' when exactly one row is affected, so an unknown key returns False. No DITTA condition is
    ''' added, so the key alone selects the row.
    ''' </summary>
    Public Function EliminaAssociazioneAttrezzaturaProdotto(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Chiave As Integer) As Boolean
        Try
            Dim Cond As New Specialized.StringCollection
            ' The key is an Integer, so concatenation yields a plain condition such as
            ' "CHIAVE=42".
            Cond.Add("CHIAVE=" & Chiave)
            Dim NumRec As Integer = Me.Utility.DeleteRecord(DBdata, DBdataTran, "an_prod_attr_apr", Cond, True)
            If NumRec <> 1 Then Throw New Exception("er_DeleteRecord")
            Return True
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region

#Region "  Recupero codici materiali da descrizione (NOK)  "

    ''' <summary>
    ''' Runs the lookup inside a transaction of its own. An empty result is thrown as an error, so
    ''' it is rolled back, logged and returned as "", the same value a database failure returns.
    ''' </summary>
    Public Function RecuperaCodiceMateriale(ByVal Descrizione As String) As String
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction
            Dim Codice As String = Me.RecuperaCodiceMateriale(DBdata, DBdataTran, Descrizione)
            If Codice = "" Then Throw New Exception("er_RecuperaCodiceMateriale")
            DBdataTran.Commit()
            DBdata.Close()
            Return Codice
        Catch ex As Exception
            ' esco con il rollback della transazione
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Me.Utility.LogRecord(ex, Login.Utente)
            Return ""
        Finally
            If DBdata.State <> 0 Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Starts a transaction on the caller's open connection, commits it when a code is found and
    ''' rolls it back otherwise; the connection itself stays open for the caller.
    ''' </summary>
    Public Function RecuperaCodiceMateriale(ByRef DBData As Odbc.OdbcConnection, ByVal Descrizione As String) As String
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBdataTran = DBData.BeginTransaction
            Dim Codice As String = Me.RecuperaCodiceMateriale(DBData, DBdataTran, Descrizione)
            If Codice = "" Then Throw New Exception("er_RecuperaCodiceMateriale")
            DBdataTran.Commit()
            Return Codice
        Catch ex As Exception
            ' esco con il rollback della transazione
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Me.Utility.LogRecord(ex, Login.Utente)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Returns the CODICE of a row whose DESCRIZIONE matches exactly; ExecuteScalar gives the first
    ''' column of the first row when several rows share the description. Neither DITTA nor STATO is
    ''' filtered in this table. The Object result is converted to String on return.
    ''' </summary>
    Public Function RecuperaCodiceMateriale(ByRef DBData As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Descrizione As String) As String
        Try
            Dim Stringa As String = "SELECT CODICE FROM an_prod_attr_mat WHERE DESCRIZIONE = ?"

            Dim iReader As Odbc.OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                iReader = New Odbc.OdbcCommand(Stringa, DBData)
            Else
                iReader = New Odbc.OdbcCommand(Stringa, DBData, DBdataTran)
            End If
            iReader.Parameters.AddWithValue("@DESCRIZIONE", Descrizione & "")

            Dim Codice As Object = iReader.ExecuteScalar()
            Return Codice

        Catch ex As Exception
            Me.Utility.LogRecord(ex, Login.Utente)
            Return ""
        End Try
    End Function

#End Region

#End Region

#Region " Strutture ed enumerazioni "

    Public Structure AllegatoContrManuten
        Public Chiave As Integer
        Public ChiaveContrManuten As Integer
        Public CodiceDocumento As Integer
        Public Descrizione As String
        Public TipoDocumento As String
    End Structure

    ''' <summary>
    ''' Definition of a control analysis for equipment; TipoRilevazione and TipoConfronto reuse the
    ''' enums of FunzioniControlloQualita.
    ''' </summary>
    Public Structure AnalisiControlloAttrezzatura
        Public Codice As String
        Public Descrizione As String
        Public TipoAnalisi As String
        Public TipoRilevazione As FunzioniControlloQualita.TipoRilevazione
        Public TipoConfronto As FunzioniControlloQualita.TipoConfronto
        Public UM As String
        Public NumeroDecimali As Integer
        Public ValoriPredefiniti As String
        Public Laboratorio As String
        Public Strumento As String
        Public LivelloAnalisi As String
        Public Note As String
    End Structure

    ''' <summary>
    ''' Has the same descriptive fields as AnalisiControlloAttrezzatura, plus keys that tie it to a
    ''' control plan and a product, and ValoreBase with negative and positive tolerances.
    ''' </summary>
    Public Structure AnalisiPianoControlloAttrezzatura
        Public Chiave As Integer
        Public ChiavePianoControllo As Integer
        Public CodiceProdotto As String
        Public Codice As String
        Public Descrizione As String
        Public TipoAnalisi As String
        Public TipoRilevazione As FunzioniControlloQualita.TipoRilevazione
        Public TipoConfronto As FunzioniControlloQualita.TipoConfronto
        Public UM As String
        Public NumeroDecimali As Integer
        Public ValoriPredefiniti As String
        Public Laboratorio As String
        Public Strumento As String
        Public LivelloAnalisi As String
        Public Note As String
        Public ValoreBase As Decimal
        Public TolleranzaNegativa As Decimal
        Public TolleranzaPositiva As Decimal
    End Structure

    ''' <summary>
    ''' Mirrors one an_prod_attr_apr row as the insert writes it: key, equipment code, final code
    ''' and association type.
    ''' </summary>
    Public Structure AssociazioneAttrezzatura
        Public Chiave As Integer
        Public CodiceAttrezzatura As String
        Public CodiceFinale As String
        Public TipoCodiceAssociazione As TipoCodiceAssociazione
    End Structure

    ''' <summary>
    ''' The date of the last control or maintenance is held as an Integer, not a DateTime, as are
    ''' the other dates in these structures.
    ''' </summary>
    Public Structure Attrezzatura
        Public CodiceProdotto As String
        Public Descrizione As String
        Public StatoAttrezzatura As StatoAttrezzatura
        Public UtilizzoBloccato As Boolean
        Public ChiaveUltimoContrManuten As Integer
        Public TipoUltimoContrManuten As TipoContrManutenAttrezzatura
        Public DataUltimoContrManuten As Integer
        Public DipendenteUltimoContrManuten As String
        Public CicloProdUltControllo As Integer
        Public TipoAttrezzo As String
        Public NumeroAttrezzo As String
    End Structure

    Public Enum AvanzamentoLavorazioneEsterna As Integer
        Nessuno = 0
        InOrdine = 1
        InLavorazioneEst = 2
        Rientrato = 3
    End Enum

    ''' <summary>
    ''' Besides the start and end data, it carries the supplier, the external processing stage and
    ''' the keys of the external work order and its line.
    ''' </summary>
    Public Structure ContrManutenAttrezzatura
        Public Chiave As Integer
        Public ChiavePianoContrManuten As Integer
        Public CodiceProdotto As String
        Public TipoControllo As TipoContrManutenAttrezzatura
        Public Descrizione As String
        Public DataInizio As Integer
        Public DipendenteInizio As String
        Public VariabileUtilizzo As Integer
        Public DataFine As Integer
        Public DipendenteFine As String
        Public Esito As String
        Public Fornitore As String
        Public DataConsegnaRichiesta As Integer
        Public AvanzamentoLavEst As AvanzamentoLavorazioneEsterna
        Public ChiaveOrdineLavEst As Integer
        Public ChiaveRigaOrdineLavEst As Integer
        Public ChiaveTicket As Integer
        Public Costo As Decimal
    End Structure

    Public Structure ContrManutenDaEffettuare
        Public Chiave As Integer
        Public ChiavePianoContrManuten As Integer
        Public CodiceProdotto As String
        Public TipoControllo As TipoContrManutenAttrezzatura
        Public Descrizione As String
        Public Data As Integer
        Public Dipendente As String
    End Structure

    Public Structure EsitoContrManutenAttrezzatura
        Public Codice As String
        Public Descrizione As String
        Public ImpostaStatoAttr As StatoAttrezzatura
        Public ImpostaBloccoUtil As ImpostaBloccoUtilizzoAttrezzatura
        Public Note As String
    End Structure

    Public Enum EsitoRilevazioneAnalisiControlloAttrezzatura As Integer
        Nessuno = 0
        Positivo = 1
        Negativo = 2
        PositivoForzato = 3
        NegativoForzato = 4
    End Enum

    ''' <summary>
    ''' Si is an alias of BloccaUtilizzo, both 0, so a field of this type left at its default value
    ''' means block use.
    ''' </summary>
    Public Enum ImpostaBloccoUtilizzoAttrezzatura As Integer
        BloccaUtilizzo = 0
        SbloccaUtilizzo = 1
        LasciaInvariato = 2
        Si = BloccaUtilizzo
    End Enum

    ''' <summary>
    ''' PianoContrManutenAttrezzaturaDefault below has the same fields minus CodiceProdotto.
    ''' </summary>
    Public Structure PianoContrManutenAttrezzatura
        Public Chiave As Integer
        Public CodiceProdotto As String
        Public TipoControllo As TipoContrManutenAttrezzatura
        Public Descrizione As String
        Public TipoCicloControllo As TipoCicloContrManutenAttrezzatura
        Public VariabileCicloControllo As Integer
        Public DescrizioneCicloControllo As String
        Public Avviso1 As Integer
        Public Avviso2 As Integer
        Public ImpostaStatoAttrezzo As StatoAttrezzatura
        Public ImpostaBloccoUtil As ImpostaBloccoUtilizzoAttrezzatura
        Public VariabileUltimoCiclo As Integer
    End Structure

    Public Structure PianoContrManutenAttrezzaturaDefault
        Public Chiave As Integer
        Public TipoControllo As TipoContrManutenAttrezzatura
        Public Descrizione As String
        Public TipoCicloControllo As TipoCicloContrManutenAttrezzatura
        Public VariabileCicloControllo As Integer
        Public DescrizioneCicloControllo As String
        Public Avviso1 As Integer
        Public Avviso2 As Integer
        Public ImpostaStatoAttrezzo As StatoAttrezzatura
        Public ImpostaBloccoUtil As ImpostaBloccoUtilizzoAttrezzatura
        Public VariabileUltimoCiclo As Integer
    End Structure

    ''' <summary>
    ''' Holds one reading with both a numeric and a text value, its outcome, and the time and
    ''' employee that created it.
    ''' </summary>
    Public Structure RilevazioneAnalisiControlloAttrezzatura
        Public Chiave As Integer
        Public ChiaveAnalisi As Integer
        Public ChiaveControllo As Integer
        Public ValoreNumerico As Decimal
        Public ValoreText As String
        Public Esito As EsitoRilevazioneAnalisiControlloAttrezzatura
        Public Nota As String
        Public DataOraCreazione As DateTime
        Public DipendenteCreazione As String
    End Structure

    ''' <summary>
    ''' Only the values 0 to 17 are distinct; every later member is an alias of one of them. Guasta
    ''' and Rottamata, for instance, both equal NonDisponibile (17) and compare equal. Turning a
    ''' stored number back into a name may yield any alias that shares it. The default value 0 is
    ''' Disponibile.
    ''' </summary>
    Public Enum StatoAttrezzatura As Integer
        Disponibile = 0
        NecessitaControlloInternoOrdinario = 1
        NecessitaControlloInternoStraordinario = 2
        NecessitaControlloEsternoOrdinario = 3
        NecessitaControlloEsternoStraordinario = 4
        InControlloInternoOrdinario = 5
        InControlloInternoStraordinario = 6
        InControlloEsternoOrdinario = 7
        InControlloEsternoStraordinario = 8
        NecessitaManutenzioneInternaOrdinario = 9
        NecessitaManutenzioneInternaStraordinario = 10
        NecessitaManutenzioneEsternaOrdinario = 11
        NecessitaManutenzioneEsternaStraordinario = 12
        InManutenzioneInternaOrdinario = 13
        InManutenzioneInternaStraordinario = 14
        InManutenzioneEsternaOrdinario = 15
        InManutenzioneEsternaStraordinario = 16
        NonDisponibile = 17
        ''' <summary>
        ''' Colons put several alias members on one line; everything on this line maps to
        ''' Disponibile (0), while the next lines start the NonDisponibile aliases.
        ''' </summary>
        Libero = Disponibile : GIACENZA = Disponibile : STOCCATA = Disponibile : InUso = Disponibile : PresoInCaricoDaDepositoCAR = Disponibile : ProblemaDisponibilitaRisolto = Disponibile
        AVVARIA = NonDisponibile : Bloccata = NonDisponibile : CONTAMINATA = NonDisponibile : Dismessa = NonDisponibile : FINEVITA = NonDisponibile : Guasta = NonDisponibile
        ImpegnataPerCommessa = NonDisponibile : InAcquisto = NonDisponibile : InArrivo = NonDisponibile : InComodato = NonDisponibile : InConto = NonDisponibile : InPrestito = NonDisponibile
        INSTALLAZIONE = NonDisponibile : NONATTIVO = NonDisponibile : OBSOLETO = NonDisponibile : ORDINATO = NonDisponibile : PressoFornitore = NonDisponibile : ProblemaDiProgrammazione = NonDisponibile
        ProblemaDisponibilita = NonDisponibile : RilevatoRitardoAttrezzaggio = NonDisponibile : Rottamata = NonDisponibile : Rotto = NonDisponibile : SINISTRO = NonDisponibile : SMALTITO = NonDisponibile
        ''' <summary>
        ''' This line mixes the last NonDisponibile aliases with the first aliases of the
        ''' control-needed states, e.g. ControlloInternoOrdinario equals 1.
        ''' </summary>
        Smarrita = NonDisponibile : StoricoReso = NonDisponibile : InAttesaRilevazione = NonDisponibile : ControlloInternoOrdinario = NecessitaControlloInternoOrdinario : ControlloInternoStraordinario = NecessitaControlloInternoStraordinario : ControlloEsternoOrdinario = NecessitaControlloEsternoOrdinario
        ControlloEsternoStraordinario = NecessitaControlloEsternoStraordinario : DaCollaudare = NecessitaControlloInternoOrdinario : DaRevisionare = NecessitaControlloInternoOrdinario : DaTarare = NecessitaControlloInternoOrdinario : DaVerificare = NecessitaControlloInternoOrdinario : PERVERIFICA = NecessitaControlloInternoOrdinario
        NecessitaVerificaDopoImpiegoInLavorazione = NecessitaControlloInternoOrdinario : NecessitaVerificaDopoMovimentazione = NecessitaControlloInternoOrdinario : NecessitaVerificaDopoMovimentazioneUscita = NecessitaControlloInternoOrdinario : InCollaudo = InControlloInternoOrdinario : InRevisione = InControlloInternoOrdinario : InTaratura = InControlloInternoOrdinario
        InVerifica = InControlloInternoOrdinario : INMANUTENZIONE = InManutenzioneInternaOrdinario : InRiparazione = InManutenzioneInternaOrdinario : Manut_STRAORDINARIA = InManutenzioneInternaStraordinario : PERMANUTENZIONE = NecessitaManutenzioneInternaOrdinario : PERPULIZIA = NecessitaManutenzioneInternaOrdinario
        inManutenzioneEsternoOrdinario = InManutenzioneEsternaOrdinario : inManutenzioneEsternoStraordinario = InManutenzioneEsternaStraordinario : inManutenzioneInternoOrdinario = InManutenzioneInternaOrdinario : inManutenzioneInternoStraordinario = InManutenzioneInternaStraordinario : NecessitaManutenzioneEsternoOrdinario = NecessitaManutenzioneEsternaOrdinario : NecessitaManutenzioneEsternoStraordinario = NecessitaManutenzioneEsternaStraordinario
        NecessitaManutenzioneInternoOrdinario = NecessitaManutenzioneInternaOrdinario : NecessitaManutenzioneInternoStraordinario = NecessitaManutenzioneInternaStraordinario
    End Enum

    Public Enum TipoCicloContrManutenAttrezzatura As Integer
        Temporale = 0
        AllaData = 1
        Utilizzo = 2
        InizioUtilizzo = 3
        FineUtilizzo = 4
        Cambio_Combinazione_Pressa_Stampo = 5
    End Enum

    ''' <summary>
    ''' NonImpostato is -1, so a field of this type left at its default value 0 means Prodotto, not
    ''' unset.
    ''' </summary>
    Public Enum TipoCodiceAssociazione As Integer
        NonImpostato = -1
        Prodotto = 0
        Famiglia = 1
    End Enum

    ''' <summary>
    ''' Numbered 0 to 7 and separate from StatoAttrezzatura: ControlloInternoOrdinario is 0 here but
    ''' 1 as an alias in StatoAttrezzatura, so casting between the two enums does not map like to
    ''' like.
    ''' </summary>
    Public Enum TipoContrManutenAttrezzatura As Integer
        ControlloInternoOrdinario = 0
        ControlloInternoStraordinario = 1
        ControlloEsternoOrdinario = 2
        ControlloEsternoStraordinario = 3
        ManutenzioneInternaOrdinaria = 4
        ManutenzioneInternaStraordinaria = 5
        ManutenzioneEsternaOrdinaria = 6
        ManutenzioneEsternaStraordinaria = 7
    End Enum

#End Region

End Class
