' Declares the data shapes for fixed-asset requests, practices, activities, costs, depreciation
' and budget tiers, and reads budget tiers from the dt_ces_scabud table. Each lookup comes in
' three overloads. One opens its own connection from Login.DBAziendaString, one takes an already
' open connection, and one also takes an optional transaction; the first two delegate to the
' third, which builds and runs the query. Every method catches its own exceptions, logs them
' through Utility.LogRecord with Login.Utente, and returns a default structure or an empty string,
' so callers cannot tell a failure from an empty result.
Imports PWKernel.PWDB.SQL
Imports PWKernel.FunzioniCespiti
Imports TelnoVan.TelnoVan
Imports System.Data.Odbc
Imports System.Data.SqlClient
Imports Amministrazione.PWKernel


Partial Public Class FunzioniCespiti

#Region " Dichiarazioni "

    ''' <summary>
    ''' Waiting is -1 rather than 0, so a default-initialised Approvata field (0) reads as
    ''' NonApprovvata; code that creates an activity must set inAttesa explicitly to mark it as
    ''' pending.
    ''' </summary>
    Public Enum ApprovazioneAttivitaPratica
        inAttesa = -1
        NonApprovvata = 0
        Approvata = 1
    End Enum

    Public Enum StatoPratica
        Nuova = 0
        Assegnata = 1
        Confermata = 2
        Approvata = 3
        NonApprovata = 4
        ConfermataConOrdine = 5
        ApprovataConOrdine = 6
        ''' <summary>
        ''' InsertaMod shares the value 0 with Nuova, so comparing a stored state with either name
        ''' matches the same records, and Enum.ToString on 0 may return either name.
        ''' </summary>
        InsertaMod = Nuova
    End Enum

    ''' <summary>
    ''' The numbers 0, 1, 3 and 4 have parallel names in StatoPratica, but 2 is Rilasciata here and
    ''' Confermata there; a stored integer means different things depending on which enum it is cast
    ''' to.
    ''' </summary>
    Public Enum StatoRichiesta
        Nuova = 0
        Assegnata = 1
        Rilasciata = 2
        Approvata = 3
        NonApprovata = 4
    End Enum

    ''' <summary>
    ''' Typed as this enum in AttivitaOrdine and CostoFattura, while Pratica.TipoCosto holds a
    ''' String, so moving a value between them needs an explicit conversion.
    ''' </summary>
    Public Enum TipoCosto
        CostoIniziale = 0
        CostoGenerico = 1
        Acquisto = 2
        ContoLavoro = 3
        Vendita = 4
    End Enum

    ''' <summary>
    ''' RiempiStrutturaScaglioneBudget converts the TIPOLIMITE column into this enum without range
    ''' checks, so a stored value outside 0 to 3 becomes an unnamed enum value instead of raising an
    ''' error.
    ''' </summary>
    Public Enum TipoLimiteScaglione
        OneShot = 0
        Mensile = 1
        Trimestrale = 2
        Semestrale = 3
    End Enum

    ''' <summary>
    ''' Only the first member has an explicit value, so Manuale is 1 and DaRaggruppamento is 2;
    ''' inserting a member before them would shift the numbers already stored.
    ''' </summary>
    Public Enum TipoAmmortamento
        DaCostoFattura = 0
        Manuale
        DaRaggruppamento
    End Enum

    ''' <summary>
    ''' Implicit values 0, 1 and 2: a freshly declared AttivitaOrdine or CostoFattura has Manuale =
    ''' ManualeDaPegaso until the field is set.
    ''' </summary>
    Public Enum Manuale
        ManualeDaPegaso
        ManualeDaAS400
        Inserita
    End Enum

    ''' <summary>
    ''' No member has the value 0, so the TipoRiga of a default Attivita matches none of the named
    ''' rows until it is assigned.
    ''' </summary>
    Public Enum TipoRigaPratica
        Classica = 1
        ClassicaLibera = 5
        Asset = 99
    End Enum

    ''' <summary>
    ''' DataImmissione is a DateTime while DataAssegnazione and DataRilascio are Integer, so the
    ''' request's dates need different handling when compared or stored.
    ''' </summary>
    Public Structure NuovaRichiesta
        Dim Chiave As Integer
        Dim DataImmissione As DateTime
        Dim DataAssegnazione As Integer
        Dim UtenteImmissione As String
        Dim UtenteAssegnato As String
        Dim Oggetto As String
        Dim Descrizione As String
        Dim StatoRichiesta As StatoRichiesta
        'eventuali campi di supporto al rilascio
        Dim DataRilascio As Integer
        Dim UtenteRilascio As String
    End Structure

    ''' <summary>
    ''' TipoCosto is a String here, unlike the TipoCosto enum used by the cost structures.
    ''' </summary>
    Public Structure Pratica
        Dim Chiave As Integer
        Dim DataImmissione As DateTime
        Dim DataAssegnazione As Integer
        Dim UtenteImmissione As String
        Dim UtenteAssegnato As String
        Dim Oggetto As String
        Dim Descrizione As String
        Dim StatoPratica As StatoPratica
        Dim DataChiusura As Integer
        Dim UtenteChiusura As String
        Dim UnitaProduttiva As String
        Dim TipoProgetto As String
        Dim TipoCosto As String
        Dim Cespiti As String
        Dim ChiaveRichiesta As Integer
        Dim Numero As String
        Dim ChiaveTicket As Integer
    End Structure

    ''' <summary>
    ''' The fields map one-to-one to the columns read in RiempiStrutturaScaglioneBudget. A default
    ''' instance (Nothing strings, LimiteBudget 0, TipoLimite OneShot) is what
    ''' RecuperaScaglioneBudget returns both when no tier matches and when an error occurs.
    ''' </summary>
    Public Structure ScaglioneBudget
        Dim Argomento As String
        Dim CentroDiCosto As String
        Dim VoceDiCosto As String
        Dim Utente As String
        Dim UtenteOrdine As String
        Dim LimiteBudget As Decimal
        Dim TipoLimite As TipoLimiteScaglione
    End Structure

    Public Structure Attivita
        Dim Chiave As Integer
        Dim Ditta As String
        Dim ChiavePratica As Integer
        Dim Oggetto As String
        Dim Prodotto As String
        Dim TipoRiga As TipoRigaPratica
        Dim TipoAtt As String
        Dim Cespite As String
        Dim CentroDiCosto As String
        Dim VoceDiCosto As String
        Dim Fornitore As String
        Dim DescFornitore As String
        Dim Componenti As String
        Dim QTANecessaria As Decimal
        Dim CUPrevisto As Decimal
        Dim DataConsPrevista As Integer
        Dim PeriodoConsPrevisto As String
        Dim Note As String
        Dim Valuta As String
        Dim IncrementoVita As Integer
        Dim ConfermaPrz As StatoConfermaPrezzo
        Dim Approvata As ApprovazioneAttivitaPratica
        Dim UM As String
        Dim Rateale As Boolean
        Dim PeriodoRate As Periodo
        Dim NumRate As Integer
        Dim DataInizioRate As Integer
        Dim Famiglia As String
    End Structure

    Public Structure AllegatoPratica
        Dim Chiave As Integer
        Dim ChiavePratica As Integer
        Dim CodiceDocumento As Integer
        Dim Descrizione As String
        Dim TipoDocumento As String
    End Structure

    Public Structure AllegatoAttivitaPratica
        Dim Chiave As Integer
        Dim ChiaveAttivita As Integer
        Dim ChiavePratica As Integer
        Dim CodiceDocumento As Integer
        Dim Descrizione As String
        Dim TipoDocumento As String
    End Structure

    Public Structure AllegatoNuovaRichiesta
        Dim Chiave As Integer
        Dim ChiaveRichiesta As Integer
        Dim CodiceDocumento As Integer
        Dim Descrizione As String
        Dim TipoDocumento As String
    End Structure

    ''' <summary>
    ''' ChiaveOrdine is an Integer while ChiaveRigaOrdine is a String; CostoFattura repeats the same
    ''' layout for invoices with the same split between ChiaveFattura and ChiaveRigaFattura.
    ''' </summary>
    Public Structure AttivitaOrdine
        Dim Chiave As Integer
        Dim TipoCosto As TipoCosto
        Dim Cespite As String
        Dim ChiavePratica As Integer
        Dim ChiaveAttivitaPratica As Integer
        Dim NumeroPratica As String
        Dim DataPratica As Integer
        Dim OggettoPratica As String
        Dim TipoCostoPratica As String
        Dim ChiaveOrdine As Integer
        Dim ChiaveRigaOrdine As String
        Dim NumeroOrdine As String
        Dim DataOrdine As Integer
        Dim Fornitore As String
        Dim Valore As Decimal
        Dim Valuta As String
        Dim Cambio As Decimal
        Dim ValoreInValuta As Decimal
        Dim UM As String
        Dim Quantita As Decimal
        Dim Analizzato As Boolean
        Dim Manuale As Manuale
    End Structure

    Public Structure CategContabileCespite
        Dim Codice As String
        Dim Descrizione As String
        Dim PercentualeAmmortamento As Decimal
        Dim PercAmmoPrimoAnno As Decimal
        Dim CodContoConta As String
        Dim CodContoContaAmmo As String
    End Structure

    Public Structure Ammortamento
        Dim Chiave As Integer
        Dim ChiaveAmmoOrigine As Integer
        Dim ChiaveCostoFattura As Integer
        Dim ChiaveRaggruppamento As Integer
        Dim Descrizione As String
        Dim Cespite As String
        Dim Componente As String
        Dim Anno As Integer
        Dim AnnoCosto As Integer
        Dim ValoreAcquisto As Decimal
        Dim ValoreAmmortamento As Decimal
        Dim ValoreFondo As Decimal
        Dim ValoreResiduo As Decimal
        Dim ValoreResiduoAnnoPrecedente As Decimal
        Dim PercentualeAmmortamento As Decimal
        Dim Chiusura As Boolean
        Dim KregCont As Integer
    End Structure

    Public Structure CostoFattura
        Dim Chiave As Integer
        Dim ChiaveRaggruppamento As Integer
        Dim TipoCosto As TipoCosto
        Dim Cespite As String
        Dim ChiavePratica As Integer
        Dim ChiaveAttivitaPratica As Integer
        Dim NumeroPratica As String
        Dim DataPratica As Integer
        Dim OggettoPratica As String
        Dim TipoCostoPratica As String
        Dim ChiaveFattura As Integer
        Dim ChiaveRigaFattura As String
        Dim NumeroFattura As String
        Dim DataFattura As Integer
        Dim Fornitore As String
        Dim Valore As Decimal
        Dim Valuta As String
        Dim Cambio As Decimal
        Dim ValoreInValuta As Decimal
        Dim UM As String
        Dim Quantita As Decimal
        Dim Analizzato As Boolean
        Dim Manuale As Manuale
        Dim DataCompetenza As Integer
        Dim CostoAggiuntivo As Boolean
        Dim Nota As String
        Dim Capitalizzato As Boolean
        Dim Chiusura As Boolean
        Dim KRegCont As Integer
    End Structure

    Public Structure Cespite
        Dim Inuse As Boolean
        Dim Userinuse As String
        Dim Prginuse As String
        'Dati del record PegasoWin
        Dim PWData As DateTime
        Dim PWUtente As String
        Dim PWProgramma As String
        'Dati del pegaso
        Dim Stato As String
        Dim Ditta As String
        Dim CodiceProdotto As String
        Dim CodiceAlias1 As String
        Dim CodiceAlias2 As String
        Dim DescCespite As String
        Dim Alienato As Integer
        Dim DataAlienazione As Integer
        Dim Matricola As String
        Dim Categoria As String
        Dim NormaCEE As Boolean
        Dim Marca As String
        Dim Modello As String
        Dim DataCostruzione As Integer
        Dim AnnoAmmortamentoIniziale As Integer
        Dim AnnoAmmortamentoAttuale As Integer
        Dim CategoriaContabile As String
        Dim LineaProdotto As String
        Dim UnitaProduttiva As String
        Dim AnnoAcquisto As Integer
        Dim ValoreAcquisto As Decimal
        Dim ValoreResiduo As Decimal
        Dim ValoreFondoAtt As Decimal
        Dim ValoreTotCespite As Decimal
        Dim RifAcquisto As String
        Dim Nota As String
        Dim Capitalizzato As Boolean
        Dim ImportoAlienazione As Decimal
        Dim RifAlienazione As String
        Dim DipendenteAssegnato As String
        Dim DataAssegnazione As Integer
        Dim Famiglia As String
        Dim CespitePadre As String
    End Structure

#End Region

#Region " Metodi "

#Region "ScaglioneBudget"

    ''' <summary>
    ''' Reads the row the enumerator currently points at, so the caller must already have called
    ''' MoveNext and got True. Current is an Object, so late binding both indexes the DataRow by
    ''' column name and converts each value to the field type. A missing column or a value that
    ''' cannot convert is logged, and the default structure is returned.
    ''' </summary>
    Private Function RiempiStrutturaScaglioneBudget(ByVal RigheDati As IEnumerator) As ScaglioneBudget
        Try
            Return New ScaglioneBudget With
            {
            .Argomento = RigheDati.Current("ARGOMENTO"),
            .CentroDiCosto = RigheDati.Current("CENTRODICOSTO"),
            .VoceDiCosto = RigheDati.Current("VOCEDICOSTO"),
            .Utente = RigheDati.Current("UTENTE"),
            .UtenteOrdine = RigheDati.Current("UTENTEORDINE"),
            .LimiteBudget = RigheDati.Current("LIMITEBUDGET"),
            .TipoLimite = RigheDati.Current("TIPOLIMITE")
            }
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens a private connection, delegates to the transaction overload with no transaction, and
    ''' closes the connection before returning the tier.
    ''' </summary>
    Public Function RecuperaScaglioneBudget(
        ByVal CentroDiCosto As String,
        ByVal VoceDiCosto As String,
        ByVal Cifra As Decimal,
        ByVal UsaDitta As Boolean,
        ByVal ArgomentoTicket As String
        ) As ScaglioneBudget

        Dim DBData As New OdbcConnection

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim s As ScaglioneBudget = RecuperaScaglioneBudget(DBData, Nothing, CentroDiCosto, VoceDiCosto, Cifra, UsaDitta, ArgomentoTicket)
            DBData.Close()
            Return s
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            ' Also runs when an exception is thrown after Open, so the connection is released on
            ' the error path as well.
            If Not DBData.State = ConnectionState.Closed Then DBData.Close()
        End Try

    End Function

    ''' <summary>
    ''' Use this overload when the caller already owns an open connection with no pending
    ''' transaction; the connection is left open.
    ''' </summary>
    Public Function RecuperaScaglioneBudget(
        ByRef DBData As OdbcConnection,
        ByVal CentroDiCosto As String,
        ByVal VoceDiCosto As String,
        ByVal Cifra As Decimal,
        ByVal UsaDitta As Boolean,
        ByVal ArgomentoTicket As String
        ) As ScaglioneBudget

        Try
            Return RecuperaScaglioneBudget(DBData, Nothing, CentroDiCosto, VoceDiCosto, Cifra, UsaDitta, ArgomentoTicket)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Picks the single tier whose limit is the smallest one that still covers Cifra for the given
    ''' cost centre and cost item.
    ''' </summary>
    Public Function RecuperaScaglioneBudget(
        ByRef DBData As OdbcConnection,
        ByRef DBDataTran As OdbcTransaction,
        ByVal CentroDiCosto As String,
        ByVal VoceDiCosto As String,
        ByVal Cifra As Decimal,
        ByVal UsaDitta As Boolean,
        ByVal ArgomentoTicket As String
        ) As ScaglioneBudget

        Try

            ' Only rows with a null or empty STATO take part in the lookup.
            Dim Query As String = "SELECT * FROM dt_ces_scabud WHERE (STATO IS NULL OR STATO = '') "

            ' With UsaDitta, rows with no company qualify alongside rows for the current
            ' Login.Azienda; without it, rows of every company qualify.
            If UsaDitta Then Query += " AND (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') "

            ' A null or blank argument adds no ARGOMENTO condition, so tiers of any argument can
            ' match.
            If Not (ArgomentoTicket Is Nothing OrElse ArgomentoTicket.Trim = "") Then
                Query += " AND ARGOMENTO = '" & Utility.ValidateString(ArgomentoTicket.Trim, MatchType.MatchEqual) & "'"
            End If

            ' ODBC binds the ? markers by position, not by name, so the two AddWithValue calls
            ' below must stay in this order: cost centre first, cost item second.
            Query += " AND CENTRODICOSTO=? AND VOCEDICOSTO=? "

            'l'ultimo scaglione dovrebbe essere ad esempio 99999999.99; lo sforzo di arrivare a effettuare la cifra fattura non giustifica il rallentamento del sistema
            'inoltre, fatto due conti, anche immaginando di avere ben 10 scaglioni in ballo, la risposta arriverebbe comunque sempre true al massimo su una decina
            Query += " AND LIMITEBUDGET >= " & Math.Round(Cifra, 6).ToString.Replace(",", ".")

            ' Ascending order puts the tightest covering tier first, which is the only row the
            ' loop below reads.
            Query += " ORDER BY LIMITEBUDGET ASC "

            'Esecuzione della query
            Dim DBCommand As OdbcCommand = Nothing
            ' A command on a connection with a pending transaction must be enlisted in that
            ' transaction, so the transaction is passed whenever the caller supplies one.
            If DBDataTran Is Nothing Then
                DBCommand = New OdbcCommand(Query, DBData)
            Else
                DBCommand = New OdbcCommand(Query, DBData, DBDataTran)
            End If
            ' A null cost centre or cost item is bound as an empty string, so it matches rows
            ' stored with '' and not rows stored with NULL.
            DBCommand.Parameters.AddWithValue("@CentroDiCosto", If(CentroDiCosto, ""))
            DBCommand.Parameters.AddWithValue("@VoceDiCosto", If(VoceDiCosto, ""))
            Dim DBDataAdapter As New OdbcDataAdapter(DBCommand)
            Dim MyDataTable As New DataTable

            DBDataAdapter.Fill(MyDataTable)

            Dim RigheDati As IEnumerator = MyDataTable.Rows.GetEnumerator()

            ' Remains a default structure when the query returns no rows, for example when Cifra
            ' exceeds every limit.
            Dim r As New ScaglioneBudget 'struttura di esito da valorizzare da quella arrivata dal db

            ' Exits after the first row. With limits 1000, 5000 and 99999999 and a Cifra of 1200,
            ' the rows returned are 5000 and 99999999, so the 5000 tier is returned.
            While (RigheDati.MoveNext())
                r = RiempiStrutturaScaglioneBudget(RigheDati)
                Exit While
            End While

            Return r

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Same lookup as RecuperaScaglioneBudget, but returns only the UTENTE of the chosen tier,
    ''' using its own connection.
    ''' </summary>
    Public Function RecuperaUtenteScaglioneBudget(
        ByVal CentroDiCosto As String,
        ByVal VoceDiCosto As String,
        ByVal Cifra As Decimal,
        ByVal UsaDitta As Boolean,
        ByVal ArgomentoTicket As String
        ) As String

        Dim DBData As New OdbcConnection

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim u As String = RecuperaUtenteScaglioneBudget(DBData, CentroDiCosto, VoceDiCosto, Cifra, UsaDitta, ArgomentoTicket)
            DBData.Close()
            Return u
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        Finally
            If Not DBData.State = ConnectionState.Closed Then DBData.Close()
        End Try

    End Function

    ''' <summary>
    ''' Runs on the caller's open connection without a transaction and leaves the connection open.
    ''' </summary>
    Public Function RecuperaUtenteScaglioneBudget(
        ByRef DBdata As OdbcConnection,
        ByVal CentroDiCosto As String,
        ByVal VoceDiCosto As String,
        ByVal Cifra As Decimal,
        ByVal UsaDitta As Boolean,
        ByVal ArgomentoTicket As String
        ) As String

        Try
            Return RecuperaUtenteScaglioneBudget(DBdata, Nothing, CentroDiCosto, VoceDiCosto, Cifra, UsaDitta, ArgomentoTicket)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Applies the same filters and ordering as RecuperaScaglioneBudget, so for the same inputs
    ''' both methods settle on the same tier.
    ''' </summary>
    Public Function RecuperaUtenteScaglioneBudget(
        ByRef DBdata As OdbcConnection,
        ByRef DBdataTran As OdbcTransaction,
        ByVal CentroDiCosto As String,
        ByVal VoceDiCosto As String,
        ByVal Cifra As Decimal,
        ByVal UsaDitta As Boolean,
        ByVal ArgomentoTicket As String
        ) As String

        Try

            ' Selects only UTENTE because only the user of the first covering tier is returned.
            Dim Query As String = "SELECT UTENTE FROM dt_ces_scabud WHERE (STATO IS NULL OR STATO = '') "

            If UsaDitta Then Query += " AND (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') "

            If Not (ArgomentoTicket Is Nothing OrElse ArgomentoTicket.Trim = "") Then
                Query += " AND ARGOMENTO = '" & Utility.ValidateString(ArgomentoTicket.Trim, MatchType.MatchEqual) & "'"
            End If

            Query += " AND CENTRODICOSTO=? AND VOCEDICOSTO=? "

            'l'ultimo scaglione dovrebbe essere ad esempio 99999999.99; lo sforzo di arrivare a effettuare la cifra fattura non giustifica il rallentamento del sistema
            'inoltre, fatto due conti, anche immaginando di avere ben 10 scaglioni in ballo, la risposta arriverebbe comunque sempre true al massimo su una decina
            Query += " AND LIMITEBUDGET >= " & Math.Round(Cifra, 6).ToString.Replace(",", ".")

            Query += " ORDER BY LIMITEBUDGET ASC "

            'Esecuzione della query
            Dim DBCommand As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                DBCommand = New OdbcCommand(Query, DBdata)
            Else
                DBCommand = New OdbcCommand(Query, DBdata, DBdataTran)
            End If
            DBCommand.Parameters.AddWithValue("@CentroDiCosto", If(CentroDiCosto, ""))
            DBCommand.Parameters.AddWithValue("@VoceDiCosto", If(VoceDiCosto, ""))
            Dim DBDataAdapter As New OdbcDataAdapter(DBCommand)
            Dim MyDataTable As New DataTable

            DBDataAdapter.Fill(MyDataTable)

            Dim RigheDati As IEnumerator = MyDataTable.Rows.GetEnumerator()

            ' Stays empty when no tier covers Cifra, which is also the value returned on error.
            Dim r As String = "" 'struttura di esito da valorizzare da quella arrivata dal db

            While (RigheDati.MoveNext())
                ' The first row is the tier with the smallest limit of at least Cifra; with the
                ' limits 1000, 5000 and 99999999 and a Cifra of 1200, this is the user of the 5000
                ' tier.
                r = RigheDati.Current("UTENTE")
                Exit While
            End While

            Return r

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Builds a comma-separated list of the users of every tier whose limit lies at or below Cifra,
    ''' using its own connection.
    ''' </summary>
    Public Function RecuperaListaUtentiDaCoinvolgereScaglioneBudget(
        ByVal CentroDiCosto As String,
        ByVal VoceDiCosto As String,
        ByVal Cifra As Decimal,
        ByVal UsaDitta As Boolean,
        ByVal ArgomentoTicket As String
        ) As String

        Dim DBData As New OdbcConnection

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim u As String = RecuperaListaUtentiDaCoinvolgereScaglioneBudget(DBData, Nothing, CentroDiCosto, VoceDiCosto, Cifra, UsaDitta, ArgomentoTicket)
            DBData.Close()
            Return u
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        Finally
            If Not DBData.State = ConnectionState.Closed Then DBData.Close()
        End Try

    End Function

    ''' <summary>
    ''' Runs on the caller's open connection without a transaction and leaves the connection open.
    ''' </summary>
    Public Function RecuperaListaUtentiDaCoinvolgereScaglioneBudget(
        ByRef DBdata As OdbcConnection,
        ByVal CentroDiCosto As String,
        ByVal VoceDiCosto As String,
        ByVal Cifra As Decimal,
        ByVal UsaDitta As Boolean,
        ByVal ArgomentoTicket As String
        ) As String

        Try
            Return RecuperaListaUtentiDaCoinvolgereScaglioneBudget(DBdata, Nothing, CentroDiCosto, VoceDiCosto, Cifra, UsaDitta, ArgomentoTicket)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Uses the same filters as the single-tier lookups, but with the opposite comparison on
    ''' LIMITEBUDGET, so it collects every tier the amount reaches or passes.
    ''' </summary>
    Public Function RecuperaListaUtentiDaCoinvolgereScaglioneBudget(
        ByRef DBdata As OdbcConnection,
        ByRef DBdataTran As OdbcTransaction,
        ByVal CentroDiCosto As String,
        ByVal VoceDiCosto As String,
        ByVal Cifra As Decimal,
        ByVal UsaDitta As Boolean,
        ByVal ArgomentoTicket As String
        ) As String

        Try

            Dim Query As String = "SELECT UTENTE FROM dt_ces_scabud WHERE (STATO IS NULL OR STATO = '') "

            If UsaDitta Then
                Query += " AND (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') "
            End If

            If Not (ArgomentoTicket Is Nothing OrElse ArgomentoTicket.Trim = "") Then
                Query += " AND ARGOMENTO = '" & Utility.ValidateString(ArgomentoTicket.Trim, MatchType.MatchEqual) & "'"
            End If

            Query += " AND CENTRODICOSTO=? AND VOCEDICOSTO=? "

            ' Uses <= where the single-tier lookups use >=. With limits 1000, 5000 and 10000 and a
            ' Cifra of 6000, the tiers at 1000 and 5000 qualify, and the 10000 tier, which the
            ' single lookup would pick, is excluded.
            Query += " AND LIMITEBUDGET <= " & Math.Round(Cifra, 6).ToString.Replace(",", ".")

            ' Ascending order makes the list run from the lowest tier to the highest.
            Query += " ORDER BY LIMITEBUDGET ASC "

            'Esecuzione della query
            Dim DBCommand As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                DBCommand = New OdbcCommand(Query, DBdata)
            Else
                DBCommand = New OdbcCommand(Query, DBdata, DBdataTran)
            End If
            DBCommand.Parameters.AddWithValue("@CentroDiCosto", If(CentroDiCosto, ""))
            DBCommand.Parameters.AddWithValue("@VoceDiCosto", If(VoceDiCosto, ""))
            Dim DBDataAdapter As New OdbcDataAdapter(DBCommand)
            Dim MyDataTable As New DataTable

            DBDataAdapter.Fill(MyDataTable)

            Dim RigheDati As IEnumerator = MyDataTable.Rows.GetEnumerator()

            Dim r As String = "" 'struttura di esito da valorizzare da quella arrivata dal db

            ' Appends every row followed by a comma; a user who appears on several qualifying
            ' tiers is listed once per tier.
            While (RigheDati.MoveNext())
                r &= RigheDati.Current("UTENTE") & ","
            End While

            ' Removes the final separator, so users A and B give "A,B"; with no rows the result
            ' stays an empty string.
            r = r.TrimEnd(","c)

            Return r

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        End Try

    End Function

    Public Const ValoreMassimoScaglione As Decimal = 999999999

#End Region

#End Region

End Class
