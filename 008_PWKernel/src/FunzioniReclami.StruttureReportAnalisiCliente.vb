' Declares the enums and structures of the complaint module, plus the routines that list complaint
' outcomes and read, insert and update the per-complaint customer analysis report kept in
' dt_reclami_reportxclie. Each data operation comes as layered overloads. The value-only variant
' opens its own connection from Login.DBAziendaString (and a transaction when it writes),
' delegates, then commits or rolls back and closes. The connection-plus-transaction variant builds
' the SQL and runs it inside whatever transaction the caller passes, so several calls can share
' one commit. Each routine catches its own exceptions, logs them through Utility.LogRecord and
' reports failure as Nothing or False instead of throwing.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniReclami


#Region "Campi & Proprietà"
#End Region

#Region "Strutture"

    ''' <summary>
    ''' Members take implicit values 0 to 3 in declaration order, so inserting or reordering a
    ''' member shifts the integer behind every later one.
    ''' </summary>
    Public Enum SezioneTipoReclamo
        Commerciale
        CommercialeRicezione
        CommercialeQualità
        CommercialeRicezioneQualità
    End Enum
    ''' <summary>
    ''' NonImpostato is pinned to -1, so Nuovo restarts the implicit count at 0 and the rest follow:
    ''' PresoInCarico 1, DaRitirare 2, AttesaRientro 3, Rientrato 4, AttesaAnalisi 5,
    ''' AnalisiCompletata 6, DaRimborsare 7, Chiuso 8, InviataMerceCliente 9, Rifiutato 10.
    ''' </summary>
    Public Enum StatoReclamo
        NonImpostato = -1
        Nuovo
        PresoInCarico
        DaRitirare
        AttesaRientro
        Rientrato
        AttesaAnalisi
        AnalisiCompletata
        DaRimborsare
        Chiuso
        InviataMerceCliente
        Rifiutato
        ''' <summary>
        ''' These are aliases, not new states: Aperto and Inviato equal Nuovo (0), InGestione equals
        ''' PresoInCarico (1), and Gestito equals Chiuso (8). A comparison or Select Case on an
        ''' alias therefore also matches the state it shares a value with.
        ''' </summary>
        Aperto = Nuovo : Inviato = Nuovo : InGestione = PresoInCarico : Gestito = Chiuso
    End Enum
    ''' <summary>
    ''' Interno is 0 and Cliente is 1 implicitly, while Sconosciuto is pinned to -1, outside the
    ''' range of the two real kinds.
    ''' </summary>
    Public Enum TipoRitiroReclamo
        Interno
        Cliente
        Sconosciuto = -1
    End Enum
    ''' <summary>
    ''' Values are explicit, so reordering the members keeps their integers; Sconosciuto is -1 and
    ''' sits apart from the 0 to 3 range.
    ''' </summary>
    Public Enum GaranziaReclamo
        NonInGaranzia = 0
        GaranziaPreviaVerifica = 1
        Garanzia = 2
        FuoriGaranziaSalvoAccordi = 3
        Sconosciuto = -1
    End Enum
    ''' <summary>
    ''' NonImpostato (-1) separates "not chosen yet" from Nessuna (0), which means an explicit
    ''' choice of no analysis.
    ''' </summary>
    Public Enum TipoAnalisi
        NonImpostato = -1
        Nessuna = 0
        InPresenza = 1
        Remota = 2
        InFabbrica = 3
    End Enum

    Public Enum Tipologia
        AutorizzazioneReso
        LetteraChiusura
    End Enum

    ''' <summary>
    ''' All is -1, outside the 0 and 1 used by the two conversation kinds.
    ''' </summary>
    Public Enum TipologiaConversazione
        All = -1
        Principale = 0
        Secondaria = 1
    End Enum


    ''' <summary>
    ''' Configuration of one complaint type. It pairs a notification user with a
    ''' FunzioniPegasoWeb.SendMail setting for each of six areas (Comm, Maga, Qual, Ammi, Close,
    ''' Msg). Copying the structure copies its fields, but DescrizioniInLingua is an ArrayList, so
    ''' both copies share one list.
    ''' </summary>
    Public Structure TipologiaReclamo
        Dim Chiave As Integer
        Dim Descrizione As String
        Dim TipoSezione As SezioneTipoReclamo
        Dim KCausaleMaga As String
        Dim KMaga As String
        Dim UserNotificaComm As String
        Dim SendMailComm As FunzioniPegasoWeb.SendMail
        Dim UserNotificaMaga As String
        Dim SendMailMaga As FunzioniPegasoWeb.SendMail
        Dim UserNotificaQual As String
        Dim SendMailQual As FunzioniPegasoWeb.SendMail
        Dim UserNotificaAmmi As String
        Dim SendMailAmmi As FunzioniPegasoWeb.SendMail
        Dim UserNotificaClose As String
        Dim SendMailClose As FunzioniPegasoWeb.SendMail
        Dim UserNotificaMsg As String
        Dim SendMailMsg As FunzioniPegasoWeb.SendMail
        Dim CostoFisso As Decimal
        Dim CostoOrario As Decimal
        Dim Motivi As String
        Dim DisabilitaChiusura As Boolean
        Dim DescrizioniInLingua As ArrayList
    End Structure


    ''' <summary>
    ''' In-memory image of one complaint. Most dates are Integer fields; DataAccettazione is the
    ''' only Date. A fresh instance has Chiave 0, and the insert path below relies on that to tell
    ''' "not found" from a loaded complaint.
    ''' </summary>
    Public Structure Reclamo
        Dim Chiave As Integer
        Dim NumeroReclamo As String
        Dim DataReclamo As Integer
        Dim TipologiaReclamo As Integer
        Dim Elemento As String
        Dim CodiceProdotto As String
        Dim StatoReclamo As StatoReclamo
        Dim QuantitaReclamo As Decimal
        Dim SegnalazioneCliente As String
        Dim ChiaveDDT As Integer
        Dim ChiaveRigaDDT As Integer
        Dim KFatturaOri As Integer
        Dim KRigaFattOri As Integer
        Dim ChiaveLotto As Integer
        Dim NumeroLotto As String
        Dim DataLotto As Integer
        Dim DataCreazione As Integer
        Dim UserCreazione As String
        Dim InviatoAS400 As Boolean
        Dim QtaRicevuta As Decimal
        Dim ColliRicevuti As Integer
        Dim DataRicezione As Integer
        Dim DescAnalisi As String
        Dim DataAnalisi As Integer
        Dim UserAnalisi As String
        Dim EsitoReclamo As String
        Dim CodiceCausa As String
        Dim DettaglioCausa As String
        Dim Responsabilita As String
        Dim Archiviato As Boolean
        Dim StatoChiusura As String
        Dim NotaChiusura As String
        Dim UserChiusura As String
        Dim DataChiusura As Integer
        Dim CategoriaDifetto As String
        Dim Motivo As String
        Dim QtaDifettosi As Decimal
        Dim KOrdineSost As Integer
        Dim KFattura As Integer
        Dim Garanzia As FunzioniReclami.GaranziaReclamo
        Dim NumAzCorr As String
        Dim DataAzCorr As Integer
        Dim TipoRitiro As TipoRitiroReclamo
        Dim CodiceRitiro As String
        Dim DataRitiro As Integer
        Dim DittaOrigine As String
        Dim Casistica As String
        Dim TipoInstallazione As String
        Dim KReclamoPadre As Integer
        Dim TipoAnalisi As FunzioniReclami.TipoAnalisi
        Dim MagazzinoDestComponenti As String
        Dim UserAccettazione As String
        Dim DataAccettazione As Date
        Dim OreAnalisi As Decimal
        Dim RotazioneManuale As String
        Dim CollegamentoOffline As String
        Dim Riprogrammazione As String
        Dim Allarme As String
        Dim Funzionamento As String
        Dim TestAnalisi As String
        Dim NumDDTColl As String
        Dim DataDDTColl As Integer
        Dim QtaDDTColl As Decimal
        Dim KOrdineColl As Integer
        Dim KRigaOrdineColl As Integer
        Dim NumOrdineColl As String
        Dim DataOrdineColl As Integer
        Dim DescOrdineColl As String
        Dim IDEsternoOrdineColl As String
        Dim NumeroFatturaOri As String
        Dim DataFatturaOri As Integer
        Dim Commento As String
        Dim NumeroReclamoCliente As String
        Dim AbilitaStampaEtichettaACliente As Boolean
        Dim NotaMagazzino As String
    End Structure
    ''' <summary>
    ''' One return-delivery row tied to a complaint through ChiaveReclamo. Quantity and parcels
    ''' received are kept per row next to the DDT number, line and lot.
    ''' </summary>
    Public Structure DDTRientroReclamo
        Dim Chiave As Integer
        Dim ChiaveReclamo As Integer
        Dim ChiaveDDT As Integer
        Dim ChiaveRigaDDT As Integer
        Dim NumeroDDT As String
        Dim DataDDT As Integer
        Dim CausaleDDt As String
        Dim MagaDestDDt As String
        Dim Lotto As String
        Dim QtaRicevuta As Decimal
        Dim ColliRicevuti As Integer
        Dim NotaRicezione As String
        Dim DataRicezione As Integer
        Dim UserRicezione As String
        Dim DittaOrigine As String
    End Structure
    ''' <summary>
    ''' Cost breakdown for the complaint given by KReclamo, with TotCosti held as its own field
    ''' beside the individual cost items.
    ''' </summary>
    Public Structure CostiReclamo
        Dim Chiave As Integer
        Dim KReclamo As Integer
        Dim CostoFisso As Decimal
        Dim CostoMateriePrime As Decimal
        Dim CostoLavorazione As Decimal
        Dim CostoTrasporto As Decimal
        Dim CostoImballo As Decimal
        Dim AccreditoACliente As Decimal
        Dim CostoStandard As Decimal
        Dim CostoDistintaBase As Decimal
        Dim AltriCosti As Decimal
        Dim TotCosti As Decimal
        Dim Nota As String
        Dim DataCompilazione As Integer
        Dim UserCompilazione As String
    End Structure
    Public Structure SegnalazioneReclamo
        Dim NumeroSegnalazione As Integer
        Dim DataSegnalazione As Integer
        Dim CodElemento As String
        Dim PeriodoDa As Integer
        Dim PeriodoA As Integer
        Dim AddebitaCosti As Boolean
        Dim SostituzioneInGaranzia As Boolean
        Dim ValutazionePeriodica As Boolean
        Dim CodiceDocumento As Integer
    End Structure
    Public Structure ComunicazioneReclamo
        Dim Chiave As Integer
        Dim KReclamo As Integer
        Dim CorpoMail As String
        Dim Destinatario As String
        Dim DataOraInvio As Date
        Dim Tipologia As FunzioniReclami.Tipologia
        Dim UtenteCreazione As String
        Dim CC As String
    End Structure
    ''' <summary>
    ''' One notification template, chosen by action, user type and language, with its subject and
    ''' body text.
    ''' </summary>
    Public Structure ConfigurazioneNotifica
        Dim Azione As String
        Dim TipoUtente As String
        Dim Lingua As String
        Dim Oggetto As String
        Dim Corpo As String
    End Structure
    ''' <summary>
    ''' The ArrayList in DescrizioniInLingua is shared between copies of the structure, as in
    ''' TipologiaReclamo.
    ''' </summary>
    Public Structure Motivo
        Dim Codice As String
        Dim Descrizione As String
        Dim StatiChiusura As String
        Dim CodCategorie As String
        Dim IncludiVociSpesa As Boolean
        Dim CasisticaObb As Boolean
        Dim DocumentoChiusura As String
        Dim DescrizioniInLingua As ArrayList
    End Structure
    Public Structure EsitoReclamo
        Dim Codice As String
        Dim Descrizione As String
        Dim UsrMailNotifica As String
        Dim Riparazione As Boolean
    End Structure

    ''' <summary>
    ''' One row of dt_reclami_reportxclie, filled column by column by
    ''' RiempiStrutturaReportAnalisiCliente; DataEsito is an Integer date like the date fields of
    ''' Reclamo.
    ''' </summary>
    Public Structure ReportAnalisiCliente
        Dim ChiaveReclamo As Integer
        Dim CausaDifetto As String
        Dim DettCausaDifetto As String
        Dim CategoriaDifetto As String
        Dim DescrizioneAnalisi As String
        Dim Esito As String
        Dim DataEsito As Integer
        Dim Firma As String
        Dim DittaOrigine As String
    End Structure

    Public Structure TestataCommento
        Dim Chiave As Integer
        Dim KReclamo As Integer
        Dim Oggetto As String
        Dim UtentiCoinvolti As String
        Dim DataCreazione As Date
        Dim UtenteCreazione As String
        Dim DataUltMod As Date
        Dim DittaOrigine As String
        Dim TipologiaConv As TipologiaConversazione
    End Structure

    Public Structure AllegatoReclamo
        Dim Chiave As Integer
        Dim KReclamo As Integer
        Dim CodiceDocumento As Integer
        Dim Descrizione As String
        Dim TipoDocumento As String
        Dim Auto As Boolean
    End Structure
    Public Structure AccessoConversazione
        Dim KReclamo As Integer
        Dim KConv As Integer
        Dim CodUtente As String
        Dim DataUltMod As DateTime
        Dim DittaOrigine As String
    End Structure
    Public Structure ComponenteReclamo
        Dim Chiave As Integer
        Dim KReclamo As Integer
        Dim Fornitore As String
        Dim Componente As String
        Dim ChiaveLotto As Integer
        Dim NumeroLotto As String
        Dim Quantita As Decimal
    End Structure
#End Region

#Region "Report Analisi"
    ''' <summary>
    ''' Convenience overload that runs the lookup outside any transaction by passing Nothing.
    ''' </summary>
    Public Overloads Function RecuperaListaEsitiReclami(ByRef DBdata As Odbc.OdbcConnection) As Dictionary(Of Integer, EsitoReclamo)
        Try
            Return RecuperaListaEsitiReclami(DBdata, Nothing)
        Catch ex As Exception
            Call Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    Public Overloads Function RecuperaListaEsitiReclami(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction) As Dictionary(Of Integer, EsitoReclamo)
        Try
            Dim Lista As New Dictionary(Of Integer, EsitoReclamo)
            ' Keeps only outcomes that belong to the current company or to no company (DITTA null
            ' or empty) and whose STATO is null or empty. This company filter is always applied
            ' here, unlike the report queries, which apply it only when UsaDittaNuovo is set.
            Dim Str As String = "SELECT CODICE FROM an_esiti_reclami WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Me.Login.Azienda & "') AND (STATO IS NULL OR STATO='')  "
            Dim dbc As OdbcCommand = Nothing

            ' A command run on a connection with a pending local transaction must carry that
            ' transaction in ADO.NET, so the command is bound to it whenever the caller supplies
            ' one.
            If DBdataTran Is Nothing Then
                dbc = New Odbc.OdbcCommand(Str, DBdata)
            Else
                dbc = New Odbc.OdbcCommand(Str, DBdata, DBdataTran)
            End If

            Dim da As New OdbcDataAdapter(dbc)
            Dim ds As New DataTable
            ' The code list is fully buffered in a DataTable before the per-code lookups below run
            ' on the same connection and transaction.
            da.Fill(ds)

            Dim DatiTrans As New Motivo

            For Each Dr As DataRow In ds.Rows
                ' Each CODICE is converted implicitly to the Integer key, so a non-numeric code
                ' throws. Dictionary.Add also throws on a duplicate code. Both cases end in the
                ' catch, and the caller gets Nothing rather than a partial list.
                Lista.Add(Dr("CODICE"), RecuperaEsitoReclamo(DBdata, DBdataTran, Dr("CODICE")))
            Next
            Return Lista
        Catch ex As Exception
            Call Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Maps the current reader row onto the structure with implicit conversions, so a DBNull in any
    ''' column throws. Because the return type is a Structure, Return Nothing in the catch yields a
    ''' default instance (ChiaveReclamo 0, strings Nothing), not a null reference.
    ''' </summary>
    Private Function RiempiStrutturaReportAnalisiCliente(ByRef DBRead As OdbcDataReader) As ReportAnalisiCliente
        Try
            Dim Dati As New ReportAnalisiCliente

            Dati.ChiaveReclamo = DBRead("CHIAVERECLAMO")
            Dati.CausaDifetto = DBRead("CAUSADIFETTO")
            Dati.DettCausaDifetto = DBRead("DETTCAUSADIFETTO")
            Dati.CategoriaDifetto = DBRead("CATEGORIADIFETTO")
            Dati.DescrizioneAnalisi = DBRead("DESCRIZIONEANALISI")
            Dati.Esito = DBRead("ESITO")
            Dati.DataEsito = DBRead("DATAESITO")
            Dati.Firma = DBRead("FIRMA")
            Dati.DittaOrigine = DBRead("DITTAORIGINE")
            Return Dati
        Catch ex As Exception
            Call Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Self-contained overload: it opens a connection from Login.DBAziendaString, delegates with no
    ''' transaction and closes the connection. On failure it yields the structure's default value.
    ''' </summary>
    Public Overloads Function RecuperaReportAnalisiCliente(ByVal Kreclamo As Integer) As ReportAnalisiCliente
        Dim DBData As New OdbcConnection

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim dati As ReportAnalisiCliente = RecuperaReportAnalisiCliente(DBData, Nothing, Kreclamo)
            DBData.Close()
            Return dati
        Catch ex As Exception
            Call Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            ' Closes the connection when an exception skipped the explicit Close above.
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Uses the caller's open connection without a transaction; the connection is left open.
    ''' </summary>
    Public Overloads Function RecuperaReportAnalisiCliente(ByRef DBdata As OdbcConnection, ByVal Kreclamo As Integer) As ReportAnalisiCliente
        Try
            Return RecuperaReportAnalisiCliente(DBdata, Nothing, Kreclamo)
        Catch ex As Exception
            Call Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Overloads Function RecuperaReportAnalisiCliente(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Kreclamo As Integer) As ReportAnalisiCliente
        Try
            Dim Dati As New ReportAnalisiCliente
            Dim Str As String = "SELECT * FROM dt_reclami_reportxclie WHERE "

            ' The company filter is added only when UsaDittaNuovo is set. With Kreclamo = 42 the
            ' statement ends "... WHERE (DITTA IS NULL OR DITTA='' OR DITTA='<company>') AND
            ' CHIAVERECLAMO=42"; without the flag it reads "... WHERE  CHIAVERECLAMO=42".
            Str &= If(UsaDittaNuovo, "(DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND ", "")
            Str &= " CHIAVERECLAMO=" & Kreclamo

            Dim dbc As OdbcCommand = Nothing

            If DBdataTran Is Nothing Then
                dbc = New Odbc.OdbcCommand(Str, DBdata)
            Else
                dbc = New Odbc.OdbcCommand(Str, DBdata, DBdataTran)
            End If

            Dim dbR As OdbcDataReader = dbc.ExecuteReader()
            Dim listaReclami As New ArrayList

            ' When several rows match, the last one read wins. When none match, Dati keeps its
            ' fresh default with ChiaveReclamo 0, which callers can test to detect a missing
            ' report.
            While dbR.Read()
                Dati = RiempiStrutturaReportAnalisiCliente(dbR)
            End While
            dbR.Close()
            Return Dati
        Catch ex As Exception
            Call Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Opens its own connection and transaction and runs the key-based overload inside them. A
    ''' False result is turned into an exception, so the catch rolls back and the insert is never
    ''' committed half-done.
    ''' </summary>
    Public Function InserisciaReportAnalisiCliente(ByVal KReclamo As Integer, ByVal CausaDifetto As String, ByVal DettCausaDifetto As String, ByVal CategoriaDifetto As String, ByVal DescrizioneAnalisi As String,
                                                   ByVal Esito As String, DataEsito As Integer, ByVal Firma As String) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            If Not InserisciaReportAnalisiCliente(DBData, DBDataTran, KReclamo, CausaDifetto, DettCausaDifetto, CategoriaDifetto, DescrizioneAnalisi, Esito, DataEsito, Firma) Then
                Throw New Exception("er_InserisciaReportAnalisiCliente_" & KReclamo)
            End If
            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Rolls back only when BeginTransaction got far enough to assign the transaction; a
            ' failure in Open leaves nothing to undo.
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Loads the complaint through RecuperaReclamo on the same connection and transaction, so a
    ''' complaint the caller created but has not yet committed in that transaction is found.
    ''' </summary>
    Public Function InserisciaReportAnalisiCliente(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal KReclamo As Integer, ByVal CausaDifetto As String, ByVal DettCausaDifetto As String,
                                                   ByVal CategoriaDifetto As String, ByVal DescrizioneAnalisi As String, ByVal Esito As String, DataEsito As Integer, ByVal Firma As String) As Boolean
        Try
            Dim Reclamo As Reclamo = RecuperaReclamo(DBdata, DBdataTran, KReclamo)

            ' A missing complaint comes back with Chiave 0, so any key that is not positive stops
            ' the insert before any SQL is built.
            If Not Reclamo.Chiave > 0 Then Throw New Exception("er_RecuperaReclamo_" & KReclamo)

            Return InserisciaReportAnalisiCliente(DBdata, DBdataTran, Reclamo, CausaDifetto, DettCausaDifetto, CategoriaDifetto, DescrizioneAnalisi, Esito, DataEsito, Firma)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Builds and runs the INSERT of the report row for an already loaded complaint. The key
    ''' written is ObjReclamo.Chiave, not a separate argument.
    ''' </summary>
    Public Function InserisciaReportAnalisiCliente(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ObjReclamo As Reclamo, ByVal CausaDifetto As String, ByVal DettCausaDifetto As String,
                                                   ByVal CategoriaDifetto As String, ByVal DescrizioneAnalisi As String, ByVal Esito As String, DataEsito As Integer, ByVal Firma As String) As Boolean
        Try
            ' Nothing is written without a valid license; the check runs before the statement is
            ' built.
            If Not Login.validLicense Then Throw New Exception("er_ValidLicense_InserisciaReportAnalisiCliente")
            Dim str As String = "INSERT INTO dt_reclami_reportxclie (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,STATO,DITTA,"
            str &= " CHIAVERECLAMO,CAUSADIFETTO,DETTCAUSADIFETTO,CATEGORIADIFETTO,DESCRIZIONEANALISI,ESITO,DATAESITO,FIRMA,DITTAORIGINE)"
            ' The row is written as not locked (INUSE 0) and tagged with the session id. PWDATA
            ' comes from the database server's CURRENT_TIMESTAMP, not the client clock.
            str &= " VALUES(0,'" & Login.SessionID & "','',"
            str &= "CURRENT_TIMESTAMP,'" & Login.Utente & "','" & Login.ApplicazioneDelTab & "',"
            str &= "'',"
            ' Without UsaDittaNuovo, DITTA is stored as ''. That still matches the "DITTA=''"
            ' branch of the read and update filters, so the row stays visible whichever way the
            ' flag is set later.
            If UsaDittaNuovo Then
                str &= "'" & Login.Azienda & "',"
            Else
                str &= "'',"
            End If
            str &= ObjReclamo.Chiave & ","
            ' Text values pass through Utility.ValidateString with MatchType.Nessuno and are
            ' placed inside single quotes. DataEsito is numeric and is concatenated without
            ' quotes.
            str &= "'" & Utility.ValidateString(CausaDifetto, MatchType.Nessuno) & "',"
            str &= "'" & Utility.ValidateString(DettCausaDifetto, MatchType.Nessuno) & "',"
            str &= "'" & Utility.ValidateString(CategoriaDifetto, MatchType.Nessuno) & "',"
            str &= "'" & Utility.ValidateString(DescrizioneAnalisi, MatchType.Nessuno) & "',"
            str &= "'" & Utility.ValidateString(Esito, MatchType.Nessuno) & "',"
            str &= DataEsito & ","
            str &= "'" & Utility.ValidateString(Firma, MatchType.Nessuno) & "',"
            ' DITTAORIGINE always receives the current company, whatever UsaDittaNuovo says.
            str &= "'" & Login.Azienda & "')"

            Dim dbCom As New OdbcCommand(str, DBdata, DBdataTran)

            ' The insert must affect exactly one row. Any other count is raised, logged and
            ' returned as False, and the wrapping overload then rolls back.
            If dbCom.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_InserisciTestataCommenti")
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Same open, transaction, delegate and commit-or-rollback pattern as the insert wrapper,
    ''' applied to the update.
    ''' </summary>
    Public Function ModificaReportAnalisiCliente(ByVal KReclamo As Integer, ByVal CausaDifetto As String, ByVal DettCausaDifetto As String, ByVal CategoriaDifetto As String,
                                                   ByVal DescrizioneAnalisi As String, ByVal Esito As String, DataEsito As Integer, ByVal Firma As String) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            If Not ModificaReportAnalisiCliente(DBData, DBDataTran, KReclamo, CausaDifetto, DettCausaDifetto, CategoriaDifetto, DescrizioneAnalisi, Esito, DataEsito, Firma) Then
                Throw New Exception("er_ModificaTestataCommento")
            End If
            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Updates the existing report row of a complaint in place. Audit columns PWDATA, PWUTENTE and
    ''' PWPROGRAMMA are refreshed on every call.
    ''' </summary>
    Public Function ModificaReportAnalisiCliente(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal KReclamo As Integer, ByVal CausaDifetto As String, ByVal DettCausaDifetto As String,
                                                    ByVal CategoriaDifetto As String, ByVal DescrizioneAnalisi As String, ByVal Esito As String, DataEsito As Integer, ByVal Firma As String) As Boolean
        Try
            If Not Login.validLicense Then Throw New Exception("er_ValidLicense_ModificaReportAnalisiCliente")
            Dim str As String = "UPDATE dt_reclami_reportxclie SET"
            str &= " PWDATA=CURRENT_TIMESTAMP,"
            str &= " PWUTENTE='" & Login.Utente & "',"
            str &= " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            ' If(x, "") turns a Nothing argument into an empty string before validation, so
            ' passing Nothing clears the column to '' instead of failing.
            str &= " CAUSADIFETTO='" & (Utility.ValidateString(If(CausaDifetto, ""), MatchType.Nessuno) & "',")
            str &= " DETTCAUSADIFETTO='" & (Utility.ValidateString(If(DettCausaDifetto, ""), MatchType.Nessuno) & "',")
            str &= " CATEGORIADIFETTO='" & (Utility.ValidateString(If(CategoriaDifetto, ""), MatchType.Nessuno) & "',")
            str &= " DESCRIZIONEANALISI='" & (Utility.ValidateString(If(DescrizioneAnalisi, ""), MatchType.Nessuno) & "',")
            str &= " ESITO='" & (Utility.ValidateString(If(Esito, ""), MatchType.Nessuno) & "',")
            str &= " DATAESITO=" & DataEsito & ","
            str &= " FIRMA='" & (Utility.ValidateString(If(Firma, ""), MatchType.Nessuno) & "'")
            ' The row is found by complaint key alone, plus the company filter when UsaDittaNuovo
            ' is set, matching the filter used by RecuperaReportAnalisiCliente.
            str &= " WHERE CHIAVERECLAMO = " & KReclamo
            If UsaDittaNuovo Then
                str &= " AND (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')"
            End If

            Dim dbCom As New OdbcCommand(str, DBdata, DBdataTran)

            ' Exactly one row must change. Zero rows, for example when no report was inserted yet
            ' for this complaint, or more than one matching row returns False, so a report must be
            ' created with InserisciaReportAnalisiCliente before it can be modified.
            If dbCom.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_dt_reclami_reportxclie")
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function


#End Region

End Class
