Imports System.ComponentModel
Imports System.Data.Odbc
Imports System.Text.RegularExpressions
Imports TelnoVan.TelnoVan
Partial Public Class FunzioniScadenziari


#Region "Dichiarazioni"

#Region "Variabili"
    'Variabili close-source
    'INIZIO---------------------------------------
    'FINE-----------------------------------------
#End Region

#Region "Strutture"
    ''' <summary>
    ''' One scadenza row as passed around by the class; CategoryAttribute from System.ComponentModel
    ''' only groups the members under the labels "Dati scadenza" and "Dati testata" for display and
    ''' has no effect on how the values are stored.
    ''' </summary>
    Public Structure Scadenza
        <Category("Dati scadenza")>
        Public Stato As String

        <Category("Dati scadenza")>
        Public Chiave As String

        ''' <summary>
        ''' Held as a String, unlike the other keys; EliminaPianoRientro compares it numerically
        ''' with 0, which relies on the text converting to a number.
        ''' </summary>
        <Category("Dati scadenza")>
        Public ChiaveFattura As String

        <Category("Dati scadenza")>
        Public ChiaveDistinta As Integer

        <Category("Dati scadenza")>
        Public TipoPagamento As String

        <Category("Dati scadenza")>
        Public Valuta As String

        <Category("Dati scadenza")>
        Public Importo As Decimal

        <Category("Dati scadenza")>
        Public TotalePagato As Decimal

        ''' <summary>
        ''' Dates in this structure, such as this one, DataFattura and DataScadenzaOrigine, are
        ''' Integer values rather than Date.
        ''' </summary>
        <Category("Dati scadenza")>
        Public DataScadenza As Integer

        <Category("Dati scadenza")>
        Public TipoRata As String

        <Category("Dati scadenza")>
        Public Intestatario As String

        <Category("Dati scadenza")>
        Public NumeroFattura As String

        <Category("Dati scadenza")>
        Public DataFattura As Integer

        <Category("Dati scadenza")>
        Public Ordine As Integer

        <Category("Dati scadenza")>
        Public AvanzamentoPagamento As String

        <Category("Dati scadenza")>
        Public Causale As String

        <Category("Dati scadenza")>
        Public CausaleContabile As String

        <Category("Dati scadenza")>
        Public Segno As String

        <Category("Dati scadenza")>
        Public BancaAppoggio As String

        <Category("Dati scadenza")>
        Public BancaCliente As String

        <Category("Dati scadenza")>
        Public TipoScad As String

        <Category("Dati testata")>
        Public Nota As String

        <Category("Dati scadenza")>
        Public ChiaveEffetto As Integer

        <Category("Dati scadenza")>
        Public LivelloSoll As Integer

        <Category("Dati scadenza")>
        Public TipoScadenziario As TipoScadenziario

        <Category("Dati testata")>
        Public KRegCont As Integer

        <Category("Dati scadenza")>
        Public KSepa As Integer

        ''' <summary>
        ''' A non-zero value makes EliminaPianoRientro restore an unpaid original with PAGAMENTO 'Z'
        ''' instead of 'N'.
        ''' </summary>
        <Category("Dati scadenza")>
        Public ImportoAbbuono As Decimal

        <Category("Dati scadenza")>
        Public Cambio As Decimal

        <Category("Dati scadenza")>
        Public BancaAppForz As Boolean

        <Category("Dati scadenza")>
        Public KScadRichiamata As Integer

        ''' <summary>
        ''' With a value above 0, EliminaPianoRientro restores the original to PAGAMENTO 'Z' without
        ''' looking at its payments.
        ''' </summary>
        <Category("Dati scadenza")>
        Public KAntBon As Integer

        <Category("Dati scadenza")>
        Public KScadColl As Integer

        <Category("Dati scadenza")>
        Public StatoApprovazione As StatoApprovazioneDoc

        <Category("Dati scadenza")>
        Public DataScadenzaOrigine As Integer

        ''' <summary>
        ''' Set in dt_scad on the scadenze that InserisciPianoRientro creates;
        ''' RecuperaListaScadenzeDaKpianoRientro selects rows by this column.
        ''' </summary>
        <Category("Dati testata")>
        Public KPianoRientro As Integer
    End Structure


    Public Structure Effetto
        <Category("Dati testata")>
        Public Stato As String

        <Category("Dati testata")>
        Public Chiave As Integer

        <Category("Dati testata")>
        Public DataRegistrazione As Integer

        <Category("Dati testata")>
        Public DataDoc As Integer

        <Category("Dati testata")>
        Public NumeroDoc As String

        <Category("Dati testata")>
        Public Cliente As String

        <Category("Dati testata")>
        Public Valuta As String

        <Category("Dati testata")>
        Public Importo As Decimal

        <Category("Dati testata")>
        Public BancaAppoggio As String

        <Category("Dati testata")>
        Public BancaCliente As String

        <Category("Dati testata")>
        Public DataScadenza As Integer

        <Category("Dati scadenza")>
        Public ChiaveTestataPagamento As Integer

        <Category("Dati testata")>
        Public Nota As String

        ''' <summary>
        ''' Holds one of the three StatoInvioContabilita values 0, 1 or 2.
        ''' </summary>
        <Category("Dati scadenza")>
        Public Inviato As StatoInvioContabilita

        <Category("Dati scadenza")>
        Public PortafoglioRiba As String

        <Category("Dati scadenza")>
        Public ChiaviScadenzeDaAgg As String

        <Category("Dati scadenza")>
        Public StrErrore As String

        <Category("Dati testata")>
        Public KRegCont As Integer
    End Structure


    Public Structure Abbuono
        Public Chiave As Integer
        Public ChiaveScadenza As Integer
        Public Importo As Decimal
        Public Cambio As Integer
        Public KRegCont As String
        Public DataDoc As Integer
        Public DataReg As Integer
    End Structure


    ''' <summary>
    ''' Configuration record in which seven filter fields (Elemento, CategApp, Capozona, Agente,
    ''' Associazione, Consorzio, TipoPagamento) each sit beside a Mod-prefixed field of the same
    ''' type; Nazione has no such partner.
    ''' </summary>
    Public Structure ConfAging
        Public PWData As Date
        Public Chiave As Integer
        Public Ditta As String
        Public Utente As String
        Public Titolo As String
        Public Elemento As String
        Public ModElemento As String
        Public CategApp As String
        Public ModCategApp As String
        Public Capozona As String
        Public ModCapozona As String
        Public Agente As String
        Public ModAgente As String
        Public Associazione As String
        Public ModAssociazione As String
        Public Consorzio As String
        Public ModConsorzio As String
        Public Nazione As String
        Public TipoPagamento As String
        Public ModTipoPagamento As String
        Public ItaEst As FunzioniAnagrafiche.LocaEst
        Public TipoScadenziario As TipoScadenziario
        Public ConfDefault As Boolean

        ''' <summary>
        ''' Eight Sc/TestoSc pairs follow; a structure gives no indexed access, so code that handles
        ''' them has to name all eight.
        ''' </summary>
        Public Sc1 As String
        Public TestoSc1 As String

        Public Sc2 As String
        Public TestoSc2 As String

        Public Sc3 As String
        Public TestoSc3 As String

        Public Sc4 As String
        Public TestoSc4 As String

        Public Sc5 As String
        Public TestoSc5 As String

        Public Sc6 As String
        Public TestoSc6 As String

        Public Sc7 As String
        Public TestoSc7 As String

        Public Sc8 As String
        Public TestoSc8 As String
    End Structure


    ''' <summary>
    ''' Nessuno is pinned to -1, so the rest take 0, 1 and 2 in declaration order: Giornaliero 0,
    ''' Settimanale 1, Mensile 2.
    ''' </summary>
    Public Enum PeriodoAvviso
        Nessuno = -1
        Giornaliero
        Settimanale
        Mensile
    End Enum

    'Ambito  AVVISO PAGAMENTO
    Public Structure ConfAvvisoPagamento
        Public Chiave As Integer
        Public CodCausCont As String
        Public Periodo As PeriodoAvviso
        Public TipoDoc As String
        Public DataUltimaEsecuz As Date
        ''' <summary>
        ''' Untyped ArrayList, so each element has to be cast by the reader;
        ''' ConfSollecito.TestiInLingua is the same.
        ''' </summary>
        Public TestiInLingua As ArrayList
        Public TipoPagamento As String
        Public UsrNotificaErroreReport As String
    End Structure


    Public Structure Distinta
        Public Stato As String
        Public Chiave As Integer
        Public Data As Integer
        Public Descrizione As String
        Public ChiaveDocumento As Integer
        Public ContoCorrente As String
        Public Totale As Decimal
        Public KRegCont As Integer

        Public AnticipoRiba As Boolean
        Public TotalePagato As Decimal
        Public TotaleRespinto As Decimal
        Public TotaleRichiamato As Decimal
    End Structure


    ''' <summary>
    ''' Explicit values keep 0, 1 and 2 fixed even if members are reordered.
    ''' </summary>
    Enum StatoInvioContabilita
        NonInviato = 0
        Parziale = 1
        Inviato = 2
    End Enum

    Public Structure Pagamento
        Public Stato As String
        Public Chiave As Integer
        Public ChiaveScadenza As Integer
        Public ValorePagato As Decimal
        Public DataPagamento As Integer
        Public LegameScadenza As String
        Public ChiavePagamento As Integer
        Public DiffCambi As Boolean
        Public KregContDiffCambi As Integer
    End Structure


    ''' <summary>
    ''' Nessuno is 0, so a default-initialised AnticipoBonificoBanca starts in Nessuno; Pagato,
    ''' Respinto and Riaperto follow as 1, 2 and 3.
    ''' </summary>
    Public Enum StatoAntBon
        Nessuno = 0
        Pagato
        Respinto
        Riaperto
    End Enum

    Public Structure AnticipoBonificoBanca
        Public Chiave As Integer
        Public DataRegistrazione As Integer
        Public NumDoc As String
        Public Cliente As String
        Public Valuta As String
        Public KRegCont As Integer
        Public CodBancaAzienda As String
        Public ContoAnt As String
        Public ContoTransAnt As String
        Public PercAnt As Decimal
        Public Importo As Decimal
        Public ImportoRes As Decimal
        Public StatoAntBon As StatoAntBon
    End Structure

    ''' <summary>
    ''' Members take 0 through 9 in declaration order, so inserting a member shifts every later
    ''' value; Nessuno, being 0, is what an uninitialised variable holds.
    ''' </summary>
    Public Enum AzionePagamenti
        Nessuno
        PagaSoloScad
        PagaSoloDistinte
        PagaScadDististeNoCoge
        PagaSoloDistinteCoge
        PagaScadDistinteCoge
        PagaSoloDistinteExe
        PagaScadDististeNoCogeExe
        PagaSoloDistinteCogeExe
        PagaScadDistinteCogeExe
    End Enum


    ''' <summary>
    ''' Private, so only code inside FunzioniScadenziari can use it; ListaScad is an untyped
    ''' ArrayList.
    ''' </summary>
    Private Structure PagaDaSEPA
        Public Fornitore As String
        Public NumeroFattura As String
        Public DataFattura As Integer
        Public Valuta As String
        Public Totale As Decimal
        Public ListaScad As ArrayList
    End Structure


    Public Structure ConfSollecito
        Public Chiave As Integer
        Public Livello As Integer
        Public TipoPag As String
        Public LocEstEu As FunzioniAnagrafiche.LocaEst
        ''' <summary>
        ''' Integer here, whereas ConfAging.Nazione is a String.
        ''' </summary>
        Public Nazione As Integer
        Public Causale As String
        Public TipoCaus As String
        Public Giorni As Integer
        Public TipoDoc As String
        Public UsrNotificaErroreReport As String
        Public TestiInLingua As ArrayList
    End Structure


    ''' <summary>
    ''' Nessuno, No, NoRaggruppamento and Singola all equal 0 and are interchangeable in
    ''' comparisons; converting 0 back to a name may give any of the four, so code should compare
    ''' values, not names.
    ''' </summary>
    Enum ModalitaRaggruppamentoScad
        Nessuno = 0
        No = 0
        NoRaggruppamento = 0
        Singola = 0
        IntestatarioValutaBancaClie = 1
        IntestatarioValutaBancaClieDataScad = 2
    End Enum


    ''' <summary>
    ''' Matches the dt_scad_pianor columns CHIAVE, KSCAD and DATAREGPIANO that InserisciPianoRientro
    ''' writes: KScadOri is a String because KSCAD holds a comma-separated key list, and
    ''' DATAREGPIANO is written as today's date in yyyyMMdd digits.
    ''' </summary>
    Public Structure PianoRientro
        Public Chiave As Integer
        Public KScadOri As String
        Public DataRegPiano As Integer
    End Structure

    ''' <summary>
    ''' One slice of a plan: InserisciPianoRientro creates one new scadenza per element, taking
    ''' DataScad and Importo from here and most other values from the original scadenza whose key is
    ''' KScadOri.
    ''' </summary>
    Public Structure SuddivisionePiano
        Public DataScad As Integer
        Public Importo As Decimal
        Public KScadOri As Integer
    End Structure
#End Region

#End Region

#Region "Funzioni Varie Private"

    ''' <summary>
    ''' Imposta la data di ultima esecuzione della configurazione delle notifiche avviso pagamento a partire dal Chiave della configurazione stessa
    ''' </summary>
    ''' <param name="DBdata">Connessione ODBC</param>
    ''' <param name="DBdataTran">Transaction ODBC</param>
    ''' <param name="KConf">Chiave della configurazione</param>
    ''' <param name="DataEsecuzione">Data da assegnare all'esecuzione della configurazione</param>
    ''' <returns>True/False</returns>
    Public Function ImpostaUltimaEsecuzioneConfigurazioneAvvisoPag(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal KConf As Integer, ByVal DataEsecuzione As Date) As Boolean
        ' Works inside the caller's connection and transaction; committing or rolling back is left
        ' to the caller.
        Try
            ' Utility.SetFlag receives its row selection as a collection of condition strings;
            ' here a single CHIAVE condition.
            Dim SelNoMod As New Collections.Specialized.StringCollection
            SelNoMod.Add("CHIAVE=" & KConf)

            ' Any return value other than 1 is treated as failure and ends in the exception, which
            ' is logged and turned into False.
            If Utility.SetFlag(DBdata, DBdataTran, "pw_conf_avvipagscad", DataEsecuzione, "DATAULTIMAESEC", SelNoMod) <> 1 Then
                Throw New Exception("er_ImpostaUltimaEsecuzioneConfigurazioneAvvisoPag_" & KConf)
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex)
            Return False
        End Try
    End Function
#End Region

#Region "Schedulazione"
#Region "Piano di resa dei conti"

    ''' <summary>
    ''' Verifica la presenza di piani rientro sulle scadenze
    ''' </summary>
    ''' <param name="KScad">KScad</param>
    ''' <returns>Il numero del piano di rientro se esiste.
    ''' 0, se non esiste il piano di rientro
    ''' -1, se c'è errore
    ''' </returns>
    Public Function VerificaPresenzaPianoRientroCollegato(ByVal KScad As Integer) As Integer
        ' Opens a private connection, runs the transaction-less query, and also closes the
        ' connection in Finally so it is released when the query throws; failures return -1.
        Dim DBdata = New OdbcConnection()
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim output = VerificaPresenzaPianoRientroCollegato(DBdata, Nothing, KScad)
            DBdata.Close()
            Return output
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Verifica la presenza di piani rientro sulle scadenze
    ''' </summary>
    ''' <param name="DBdata">Connessione</param>
    ''' <param name="KScad">KScad</param>
    ''' <returns>Il numero del piano di rientro se esiste.
    ''' -1, se c'è errore
    ''' </returns>
    Public Function VerificaPresenzaPianoRientroCollegato(ByRef DBdata As OdbcConnection, ByVal KScad As Integer) As Integer
        Try
            ' Passes Nothing as the transaction, so the query runs outside any transaction on the
            ' caller's open connection; no plan found still gives 0.
            Return VerificaPresenzaPianoRientroCollegato(DBdata, Nothing, KScad)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Verifica la presenza di piani rientro sulle scadenze
    ''' </summary>
    ''' <param name="DBdata">Connessione</param>
    ''' <param name="DBdataTran">Transazione</param>
    ''' <param name="KScad">KScad</param>
    ''' <returns>Il numero del piano di rientro se esiste.
    ''' -1, se c'è errore
    ''' </returns>
    Public Function VerificaPresenzaPianoRientroCollegato(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal KScad As Integer) As Integer
        Try
            Dim SelCmd As OdbcCommand = Nothing
            Dim output As Integer = 0
            ' Only plans whose STATO is null or empty count, and the company filter takes
            ' Login.Azienda as the single positional parameter.
            Dim SQLSel As String = "" & _
                "SELECT CHIAVE FROM dt_scad_pianor" & _
                " WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?)" & _
                " AND (STATO IS NULL OR STATO='')"
            ' KSCAD holds comma-separated keys; wrapping it in commas and searching for ',key,'
            ' matches whole keys only. With KSCAD '10,123,45' the searched text is ',10,123,45,',
            ' which contains ',123,' but not ',12,', so key 12 does not match that plan.
            SQLSel &= " AND CONCAT(',',KSCAD,',') LIKE '%," & KScad & ",%'"
            If DBdataTran Is Nothing Then
                SelCmd = New OdbcCommand(SQLSel, DBdata)
            Else
                SelCmd = New OdbcCommand(SQLSel, DBdata, DBdataTran)
            End If
            SelCmd.Parameters.AddWithValue("?", "" & Login.Azienda)
            ' ExecuteScalar returns the first column of the first row, so if several active plans
            ' contain the key only one plan key comes back; no row gives Nothing, which
            ' concatenates to an empty string and leaves output at 0.
            Dim sOut As String = SelCmd.ExecuteScalar & ""
            If sOut <> "" Then
                output = Integer.Parse(sOut)
            End If
            Return output
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

#Region "Recupera lista Chiavi scadenze coinvolte in un piano"


    ''' <summary>
    ''' Restituisce la lista delle chiavi delle scadenze coinvolte in un piano di rientro
    ''' </summary>
    ''' <param name="KpianoRientro">chiave del piano rientro</param>
    ''' <returns>la lista delle chiavi delle scadenze  (separate da virgola) se c'è almeno una scadenza coinvolta
    ''' "" se non c'è scadenza coinvolta o se c'è errore
    ''' </returns>
    Public Function RecuperaChiaviScadenzeOriDaKpianoRientro(ByVal KpianoRientro As Integer) As String
        ' A failure while opening the connection is returned as an empty string; an error inside
        ' the query comes back as Nothing from the inner overload and is returned unchanged.
        Dim DBdata = New OdbcConnection()
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim output = RecuperaChiaviScadenzeOriDaKpianoRientro(DBdata, Nothing, KpianoRientro)
            DBdata.Close()
            Return output
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Restituisce la lista delle chiavi delle scadenze coinvolte in un piano di rientro
    ''' </summary>
    ''' <param name="DBdata">Connessione</param>
    ''' <param name="KpianoRientro">chiave del piano rientro</param>
    ''' <returns>la lista delle chiavi delle scadenze  (separate da virgola) se c'è almeno una scadenza coinvolta
    ''' "" se non c'è scadenza coinvolta
    ''' Nulla, se c'è errore
    ''' </returns>
    Public Function RecuperaChiaviScadenzeOriDaKpianoRientro(ByRef DBdata As OdbcConnection, ByVal KpianoRientro As Integer) As String
        Try
            ' Pass-through with no transaction; errors inside the inner overload already arrive
            ' here as Nothing.
            Return RecuperaChiaviScadenzeOriDaKpianoRientro(DBdata, Nothing, KpianoRientro)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Restituisce la lista delle chiavi delle scadenze coinvolte in un piano di rientro
    ''' </summary>
    ''' <param name="DBdata">Connessione</param>
    ''' <param name="DBdataTran">Transazione</param>
    ''' <param name="KpianoRientro">chiave del piano rientro</param>
    ''' <returns>
    ''' la lista delle chiavi delle scadenze  (separate da virgola) se c'è almeno una scadenza coinvolta
    ''' Nulla, se c'è errore
    ''' </returns>
    Public Function RecuperaChiaviScadenzeOriDaKpianoRientro(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal KpianoRientro As Integer) As String
        Try
            Dim output As String = ""
            ' CHIAVE picks one header; KSCAD is returned as stored, e.g. '101,102' for a plan
            ' built from scadenze 101 and 102.
            Dim SQL As String = "SELECT KSCAD FROM dt_scad_pianor WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND CHIAVE=" & KpianoRientro

            Dim SelCmd As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                SelCmd = New OdbcCommand(SQL, DBdata)
            Else
                SelCmd = New OdbcCommand(SQL, DBdata, DBdataTran)
            End If
            SelCmd.Parameters.AddWithValue("?", "" & Login.Azienda)


            Dim DBAdp As New OdbcDataAdapter(SelCmd)
            Dim DTSelectScadenze As New DataTable
            DBAdp.Fill(DTSelectScadenze)

            ' If several rows matched, the loop keeps the KSCAD of the last one; with no rows
            ' output stays an empty string, which EliminaPianoRientro treats as nothing to
            ' restore.
            For Each DrScadPres As DataRow In DTSelectScadenze.Rows
                output = DrScadPres!KSCAD
            Next
            Return output
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Restituisce la lista delle scadenze coinvolte in un piano di rientro
    ''' </summary>
    ''' <param name="KpianoRientro">chiave del piano rientro</param>
    ''' <returns>la lista delle scadenze se c'è almeno una scadenza coinvolta
    ''' Nulla, se c'è errore
    ''' </returns>
    Public Function RecuperaListaScadenzeDaKpianoRientro(ByVal KpianoRientro As Integer) As List(Of Scadenza)
        ' Opens its own connection and closes it in Finally on every path; any failure returns
        ' Nothing.
        Dim DBdata = New OdbcConnection()
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim output = RecuperaListaScadenzeDaKpianoRientro(DBdata, Nothing, KpianoRientro)
            DBdata.Close()
            Return output
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Restituisce la lista delle scadenze coinvolte in un piano di rientro
    ''' </summary>
    ''' <param name="DBdata">Connessione</param>
    ''' <param name="KpianoRientro">chiave del piano rientro</param>
    ''' <returns>la lista delle scadenze se c'è almeno una scadenza coinvolta
    ''' Nulla, se c'è errore
    ''' </returns>
    Public Function RecuperaListaScadenzeDaKpianoRientro(ByRef DBdata As OdbcConnection, ByVal KpianoRientro As Integer) As List(Of Scadenza)
        Try
            ' Pass-through with no transaction; Nothing from the inner overload already means an
            ' error.
            Return RecuperaListaScadenzeDaKpianoRientro(DBdata, Nothing, KpianoRientro)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Restituisce la lista delle scadenze coinvolte in un piano di rientro
    ''' </summary>
    ''' <param name="DBdata">Connessione</param>
    ''' <param name="DBdataTran">Transazione</param>
    ''' <param name="KpianoRientro">chiave del piano rientro</param>
    ''' <returns>la lista delle scadenze se c'è almeno una scadenza coinvolta
    ''' Nulla, se c'è errore
    ''' </returns>
    Public Function RecuperaListaScadenzeDaKpianoRientro(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal KpianoRientro As Integer) As List(Of Scadenza)
        Try
            Dim RightList As New List(Of Scadenza)
            ' Reads the scadenze created by the plan, not the originals: only rows whose
            ' KPIANORIENTRO was set to this key by InserisciPianoRientro match.
            Dim SQL As String = "SELECT * FROM dt_scad " & _
                " WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?)" & _
                " AND KPIANORIENTRO=" & KpianoRientro

            Dim SelCmd As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                SelCmd = New OdbcCommand(SQL, DBdata)
            Else
                SelCmd = New OdbcCommand(SQL, DBdata, DBdataTran)
            End If
            SelCmd.Parameters.AddWithValue("?", "" & Login.Azienda)


            Dim DBAdp As New OdbcDataAdapter(SelCmd)
            Dim DTSelectScadenze As New DataTable
            DBAdp.Fill(DTSelectScadenze)

            ' Each row is converted by RiempiStrutturaScadenza; no matching rows give an empty
            ' list, which differs from the Nothing returned on error.
            For Each DrScad As DataRow In DTSelectScadenze.Rows
                RightList.Add(RiempiStrutturaScadenza(DrScad))
            Next
            Return RightList
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
#End Region

#Region "Inserimento\Modifica piano"


    ''' <summary>
    ''' Inserisce un nuovo piano di Rientro
    ''' </summary>
    ''' <param name="ListaSuddivisioni">Parametri da iniettare nel database</param>
    ''' <returns>True, se il piano è stato inserito;
    ''' False, altrimenti.
    ''' </returns>
    Public Function InserisciPianoRientro(ByVal ListaSuddivisioni As List(Of SuddivisionePiano), ByVal ListaChiaviScadCoinvolte As String, ByVal TipologiaPagamentoNewScad As String) As Boolean
        ' Owns the transaction: the inner overload's work is committed only when it returns True;
        ' on False or an exception it is rolled back, and since the Catch has no Return the
        ' function yields False, the Boolean default.
        Dim DBdata = New OdbcConnection()
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction
            If Not InserisciPianoRientro(DBdata, DBdataTran, ListaSuddivisioni, ListaChiaviScadCoinvolte, TipologiaPagamentoNewScad) Then
                Throw New Exception("er_InserisciPianoRientro_scad_" & ListaChiaviScadCoinvolte)
            End If
            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Inserisce un nuovo piano di Rientro
    ''' </summary>
    ''' <param name="DBdata">Connessione</param>
    ''' <param name="DBdataTran">Transazione</param>
    ''' <param name="ListaSuddivisioni">Parametri da iniettare nel database</param>
    ''' <returns>True, se il piano è stato inserito;
    ''' False, altrimenti.
    ''' </returns>
    Public Function InserisciPianoRientro(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ListaSuddivisioni As List(Of SuddivisionePiano), ByVal ListaChiaviScadCoinvolte As String, ByVal TipologiaPagamentoNewScad As String) As Boolean
        Try
            ' The key list is spliced into IN (...) clauses below, so only digits, commas and
            ' whitespace are accepted; '12, 15' passes, '12;15' throws.
            If Not Regex.IsMatch(ListaChiaviScadCoinvolte & "", "^[0-9,\s]*$") Then
                Throw New Exception("er_ListaChiaviScadCoinvolte_non_valida")
            End If

            Dim SelCmd As OdbcCommand = Nothing
            'Calcolo della chiave
            Dim Chiave As Integer = 1
            ' The next key is MAX(CHIAVE)+1 over the whole table, without the company filter; an
            ' empty table gives NULL, which concatenates to an empty string, so Chiave stays 1.
            ' With existing keys 1 to 7 the new plan gets 8.
            Dim SQLSel As String = "SELECT MAX(CHIAVE) FROM dt_scad_pianor "
            If DBdataTran Is Nothing Then
                SelCmd = New OdbcCommand(SQLSel, DBdata)
            Else
                SelCmd = New OdbcCommand(SQLSel, DBdata, DBdataTran)
            End If
            Dim sOut As String = SelCmd.ExecuteScalar & ""
            If sOut <> "" Then
                Chiave = Integer.Parse(sOut) + 1
            End If

            'Inserimento della testata nella tabella dt_scad_pianor
            Dim SQLIns As String = "INSERT INTO dt_scad_pianor(INUSE, USERINUSE, PRGINUSE, PWDATA, PWUTENTE, PWPROGRAMMA, DITTA, STATO, CHIAVE, KSCAD,DATAREGPIANO)" & _
                                  "VALUES"
            ' ODBC binds the five ? markers by position, so the AddWithValue calls below must stay
            ' in the order USERINUSE, PWUTENTE, PWPROGRAMMA, DITTA, KSCAD. STATO is written empty,
            ' which is what VerificaPresenzaPianoRientroCollegato needs to find the plan.
            SQLIns &= "(0, ?, '', CURRENT_TIMESTAMP, ?, ?, ?, ''," & Chiave & ",?," & Date.Today.ToString("yyyyMMdd") & ")"

            If DBdataTran Is Nothing Then
                SelCmd = New OdbcCommand(SQLIns, DBdata)
            Else
                SelCmd = New OdbcCommand(SQLIns, DBdata, DBdataTran)
            End If
            ' USERINUSE receives the session id, not the user name.
            SelCmd.Parameters.AddWithValue("?", "" & Login.SessionID)
            SelCmd.Parameters.AddWithValue("?", "" & Login.Utente)
            SelCmd.Parameters.AddWithValue("?", "" & Login.ApplicazioneDelTab)
            SelCmd.Parameters.AddWithValue("?", "" & Login.Azienda)
            SelCmd.Parameters.AddWithValue("?", "" & ListaChiaviScadCoinvolte)
            ' Zero inserted rows count as failure.
            If SelCmd.ExecuteNonQuery() <= 0 Then
                Throw New Exception("er_insert_dt_scad_pianor")
            End If


            'Update delle scadenze coinvolte per assegnare la tipologia di pagamento del nuovo Piano
            Dim SQLUp As String = "UPDATE dt_scad Set "
            SQLUp &= " PWDATA=CURRENT_TIMESTAMP,"
            SQLUp &= " PWUTENTE=?,"
            SQLUp &= " PWPROGRAMMA=?,"
            ' Every original listed in the header is switched to PAGAMENTO 'W' in one statement.
            SQLUp &= " PAGAMENTO='W' WHERE CHIAVE IN (" & ListaChiaviScadCoinvolte & ")"
            If DBdataTran Is Nothing Then
                SelCmd = New OdbcCommand(SQLUp, DBdata)
            Else
                SelCmd = New OdbcCommand(SQLUp, DBdata, DBdataTran)
            End If
            SelCmd.Parameters.AddWithValue("?", "" & Login.Utente)
            SelCmd.Parameters.AddWithValue("?", "" & Login.ApplicazioneDelTab)
            ' Only a negative count fails here, so an update that touches no rows is accepted.
            If SelCmd.ExecuteNonQuery() < 0 Then
                Throw New Exception("er_ModificaPagamentoScad_ " & ListaChiaviScadCoinvolte)
            End If

            'Si inseriscono le scadenze riportando le informazioni delle scadenze originali
            Dim ScadenzaOriginale As Scadenza = Nothing
            Dim nScad As Integer = 0
            Dim DizionarioScad As New Dictionary(Of Integer, Scadenza)
            Dim ContatoriScad As New Dictionary(Of Integer, Integer)

            'Composizione della nuova lista di scadenze
            Dim ListaScadCreate As String = ""

            Dim PrgScad As Integer = 0

            For Each Suddivisione As SuddivisionePiano In ListaSuddivisioni
                ' Each original installment is read once and cached. nScad numbers the new
                ' installments: it restarts at 1 for an original seen for the first time and
                ' otherwise adds one to the last value given to that original. Splits A,A,B,B get
                ' 1,2,1,2. Splits A,B,A get 1,1,2.
                If Not DizionarioScad.ContainsKey(Suddivisione.KScadOri) Then
                    ' Reads through the same connection and transaction, so earlier uncommitted
                    ' changes in this transaction are visible; a Chiave of 0 or less in the result
                    ' means the read failed.
                    ScadenzaOriginale = PrelevaScadenza(DBdata, DBdataTran, Suddivisione.KScadOri)
                    If ScadenzaOriginale.Chiave <= 0 Then
                        Throw New Exception("er_PrelevaScadenza_" & Suddivisione.KScadOri)
                    End If
                    ' The cache is keyed by the returned Chiave while lookups use
                    ' Suddivisione.KScadOri, so the two must be equal for later splits of the same
                    ' original to hit the cache.
                    DizionarioScad.Add(ScadenzaOriginale.Chiave, ScadenzaOriginale)
                    nScad = 1
                Else
                    ScadenzaOriginale = DizionarioScad.Item(Suddivisione.KScadOri)
                    nScad = ContatoriScad.Item(Suddivisione.KScadOri) + 1
                End If
                ' Stored after both branches so the counter is current for the next split of the
                ' same original.
                ContatoriScad.Item(Suddivisione.KScadOri) = nScad
                'genera le rate
                PrgScad = InserisciRigaScadenziario_Dati(DBdata, DBdataTran, ScadenzaOriginale.ChiaveFattura, TipologiaPagamentoNewScad, ScadenzaOriginale.Valuta, Suddivisione.Importo, Suddivisione.DataScad, ScadenzaOriginale.TipoRata, ScadenzaOriginale.Intestatario, ScadenzaOriginale.NumeroFattura, ScadenzaOriginale.DataFattura, nScad, ScadenzaOriginale.Causale, ScadenzaOriginale.Segno, "", ScadenzaOriginale.BancaAppoggio, ScadenzaOriginale.BancaCliente, ScadenzaOriginale.CausaleContabile, ScadenzaOriginale.TipoScadenziario, ScadenzaOriginale.Cambio, ScadenzaOriginale.BancaAppForz, ScadenzaOriginale.Chiave, ScadenzaOriginale.StatoApprovazione, ScadenzaOriginale.DataScadenza)
                If PrgScad <= 0 Then
                    Throw New Exception("er_InserisciScadenza")
                Else
                    ' Builds e.g. '201,202,203,' for three new rows.
                    ListaScadCreate &= "" & PrgScad & ","
                End If
            Next

            ' Removes the trailing comma, turning '201,202,203,' into '201,202,203' for the IN
            ' clause.
            If If(ListaScadCreate, "").Trim.EndsWith(",") Then ListaScadCreate = If(ListaScadCreate, "").Trim.TrimEnd(",")
            SQLUp = "UPDATE dt_scad SET "
            SQLUp &= " PWDATA=CURRENT_TIMESTAMP,"
            SQLUp &= " PWUTENTE=?,"
            SQLUp &= " PWPROGRAMMA=?,"
            ' Tags the new rows with the plan key; this is the link that
            ' RecuperaListaScadenzeDaKpianoRientro and EliminaPianoRientro follow.
            SQLUp &= " KPIANORIENTRO=" & Chiave & " WHERE CHIAVE IN (" & ListaScadCreate & ")"

            If DBdataTran Is Nothing Then
                SelCmd = New OdbcCommand(SQLUp, DBdata)
            Else
                SelCmd = New OdbcCommand(SQLUp, DBdata, DBdataTran)
            End If
            SelCmd.Parameters.AddWithValue("?", "" & Login.Utente)
            SelCmd.Parameters.AddWithValue("?", "" & Login.ApplicazioneDelTab)
            If SelCmd.ExecuteNonQuery() < 0 Then
                Throw New Exception("er_UpdateKPiano_Scad_ " & ListaScadCreate)
            End If

            Return True
        Catch ex As Exception
            ' No rollback here; undoing the partial work is left to the caller that owns the
            ' transaction.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
#End Region

#Region "Elimina piano"


    ''' <summary>
    ''' Elimina il piano rientro dato in input
    ''' </summary>
    ''' <param name="KPiano">chiave del piano rientro da eliminare</param>
    ''' <returns>True se riesce a cancellare il piano
    ''' False altrimenti</returns>
    Public Function EliminaPianoRientro(ByVal KPiano As Integer) As Boolean
        ' Same pattern as the InserisciPianoRientro wrapper: commit only on success, rollback and
        ' a default False return otherwise.
        Dim DBdata = New OdbcConnection()
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction
            If Not EliminaPianoRientro(DBdata, DBdataTran, KPiano) Then
                Throw New Exception("er_EliminaPianoRientro_" & KPiano)
            End If
            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function


    ''' <summary>
    ''' Elimina il piano rientro dato in input
    ''' </summary>
    ''' <param name="DBdata">Connessione</param>
    ''' <param name="DBdataTran">Transaction</param>
    ''' <param name="KPiano">chiave del piano rientro da eliminare</param>
    ''' <returns>True se riesce a cancellare il piano
    ''' False altrimenti</returns>
    Public Function EliminaPianoRientro(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal KPiano As Integer) As Boolean
        Try
            'Recupero della lista delle chiavi delle scadenze originali
            Dim ListaChiaviScadOri As String = RecuperaChiaviScadenzeOriDaKpianoRientro(DBdata, DBdataTran, KPiano)
            If ListaChiaviScadOri Is Nothing Then
                Throw New Exception("er_RecuperaChiaviScadenzeOri_" & KPiano)
            End If
            ' Nothing signals a read error; an empty list is valid and means there are no plan
            ' scadenze to delete.
            Dim ListaScadRientro As List(Of Scadenza) = RecuperaListaScadenzeDaKpianoRientro(DBdata, DBdataTran, KPiano)
            If ListaScadRientro Is Nothing Then
                Throw New Exception("er_RecuperaListaScadenzePiano_" & KPiano)
            End If
            If ListaScadRientro IsNot Nothing AndAlso ListaScadRientro.Count > 0 Then
                For Each Sc In ListaScadRientro
                    ' Each plan scadenza is deleted in the same transaction, and the first failure
                    ' aborts the whole removal.
                    If Not EliminaScadenze(DBdata, DBdataTran, Sc.Chiave, Sc.TipoScadenziario, False) Then
                        Throw New Exception("er_EliminaScadenze_" & Sc.Chiave)
                    End If
                Next
            End If

            Dim SQL As String = ""
            'Ripristino delle scadenze originali come era prima dell'inserimento in piano di rientro
            Dim SelCmd As OdbcCommand = Nothing
            Dim StrutturaScadenza As Scadenza = Nothing
            ' An empty key list skips restoration, but the header is still deleted below.
            If If(ListaChiaviScadOri, "").Trim <> "" Then
                ' Each element of KSCAD is passed to PrelevaScadenza as text, e.g. '101' and '102'
                ' from '101,102'.
                For Each ChiaveScad As String In ListaChiaviScadOri.Split(",")
                    StrutturaScadenza = PrelevaScadenza(DBdata, DBdataTran, ChiaveScad)
                    If StrutturaScadenza.Chiave <= 0 Then
                        Throw New Exception("er_PrelevaScadenza_" & ChiaveScad)
                    End If

                    If StrutturaScadenza.KAntBon > 0 Then
                        SQL = "UPDATE dt_scad SET"
                        SQL &= " PWDATA=CURRENT_TIMESTAMP,"
                        SQL &= " PWUTENTE=?,"
                        SQL &= " PWPROGRAMMA=?,"
                        SQL &= " PAGAMENTO='Z' "
                        SQL &= " WHERE CHIAVE=" & StrutturaScadenza.Chiave
                        SelCmd = New OdbcCommand(SQL, DBdata, DBdataTran)
                        SelCmd.Parameters.AddWithValue("?", "" & Login.Utente)
                        SelCmd.Parameters.AddWithValue("?", "" & Login.ApplicazioneDelTab)
                        If SelCmd.ExecuteNonQuery() <= 0 Then
                            Throw New Exception("er_update")
                        End If
                    Else
                        ' Sums every payment row recorded against the original; with no rows SUM
                        ' yields NULL, which arrives as DBNull and leaves TotPagato at 0.
                        SQL = "SELECT SUM(VALOREPAGATO) FROM dt_scad_pag WHERE CHIAVESCADENZA =" & StrutturaScadenza.Chiave
                        SelCmd = New OdbcCommand(SQL, DBdata, DBdataTran)
                        Dim VPagato As Object = SelCmd.ExecuteScalar()
                        Dim TotPagato As Decimal = 0
                        If VPagato IsNot DBNull.Value Then TotPagato = Decimal.Parse(VPagato)

                        SQL = "UPDATE dt_scad SET"
                        SQL &= " PWDATA=CURRENT_TIMESTAMP,"
                        SQL &= " PWUTENTE=?,"
                        SQL &= " PWPROGRAMMA=?,"
                        ' No payments and no abbuono give 'N'; no payments with a non-zero
                        ' ImportoAbbuono, or any payment total other than 0, give 'Z'. With
                        ' payments of 150 the row becomes 'Z'; with none and ImportoAbbuono 0 it
                        ' becomes 'N'.
                        If TotPagato = 0 Then
                            If StrutturaScadenza.ImportoAbbuono <> 0 Then
                                SQL &= " PAGAMENTO='Z'"
                            Else
                                SQL &= " PAGAMENTO='N'"
                            End If
                        Else
                            SQL &= " PAGAMENTO='Z'"
                        End If
                        SQL &= " WHERE CHIAVE =" & StrutturaScadenza.Chiave
                        SelCmd = New OdbcCommand(SQL, DBdata, DBdataTran)
                        SelCmd.Parameters.AddWithValue("?", "" & Login.Utente)
                        SelCmd.Parameters.AddWithValue("?", "" & Login.ApplicazioneDelTab)
                        ' Both restore updates need at least one affected row, so an original that
                        ' no longer exists makes the whole removal fail.
                        If SelCmd.ExecuteNonQuery() <= 0 Then
                            Throw New Exception("er_update")
                        End If

                    End If

                    ' Runs for each restored original with an invoice key, so an invoice shared by
                    ' several originals is updated once per original.
                    If StrutturaScadenza.ChiaveFattura > 0 Then
                        'Ripristino della Fattura ad aperto
                        If Not AggiornaPagamentoFattura(DBdata, DBdataTran, StrutturaScadenza.ChiaveFattura, True, StrutturaScadenza.TipoScadenziario) Then
                            Throw New Exception("er_AggiornaPagamentoFattura_" & StrutturaScadenza.ChiaveFattura)
                        End If
                    End If
                Next

            End If

            'Si cancella il piano effettivamente 
            Dim RecordDaSelezionare As New Collections.Specialized.StringCollection()
            ' Utility.DeleteRecord receives the condition as text, so the company code is written
            ' into it; the DITTA rule is the same as in the other reads.
            RecordDaSelezionare.Add("(DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND CHIAVE=" & KPiano)
            ' Exactly one deleted header is required; any other result fails the removal and,
            ' through the wrapper, rolls back the scadenze already deleted and restored.
            If Not Utility.DeleteRecord(DBdata, DBdataTran, "dt_scad_pianor", RecordDaSelezionare, True) = 1 Then
                Throw New Exception("er_EliminaPiano_" & KPiano)
            End If
            Return True
        Catch ex As Exception
            ' As in InserisciPianoRientro, no rollback here; the owner of the transaction decides.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region
#End Region
#End Region

End Class
