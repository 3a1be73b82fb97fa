' Keeps the per-product warehouse alert table and the obsolescence fields of products up to date
' over ODBC, and declares the enums, structures and filter class used for product data. The
' insert, update and obsolescence writes each come in two overloads: one opens its own connection
' from Login.DBAziendaString, starts a transaction, calls the other and commits, while the other
' works on a connection and transaction the caller owns and never commits. Failures are logged
' through Utility.LogRecord and reported as False rather than thrown. CostoStandard carries
' arithmetic operators so cost values can be scaled by a factor and added together.
Imports System.Data.Odbc
Imports System.Runtime.Serialization
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniProdotti

#Region "Member Variables"

#End Region

#Region "Functions"

    ''' <summary>
    ''' Works only inside the caller's connection and transaction, so the deletion commits or rolls
    ''' back with whatever else the caller does. The license check runs first, and its failure is
    ''' logged like any other error; the method then returns False instead of throwing.
    ''' </summary>
    Public Function EliminaRigheTempAlertProd(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction) As Boolean
        Try
            If Not Login.validLicense Then Throw New Exception("er_validLicense")
            ' Only a negative result from Utility.DeleteRecord counts as failure, so a result of
            ' zero still returns True.
            If Utility.DeleteRecord(DBData, DBDataTran, "tm_prod_alertmaga", Nothing, True) < 0 Then Throw New Exception("er_EliminaRigheTempAlertProd")
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Convenience overload that owns its own connection and transaction around the
    ''' connection-based overload below.
    ''' </summary>
    Public Function InserisciAlertProdMaga(ByVal CodiceProdotto As String, ByVal Critici As Boolean, ByVal AltaRotazione As Boolean, ByVal Strategici As Boolean) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction
            ' The inner overload reports failure by returning False, so that result is turned into
            ' an exception here to reach the Catch block and the rollback; the product code in the
            ' message shows in the log which insert failed.
            If Not InserisciAlertProdMaga(DBData, DBDataTran, CodiceProdotto, Critici, AltaRotazione, Strategici) Then Throw New Exception("er_InserisciAlertProdMaga_" & CodiceProdotto)
            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' DBDataTran stays Nothing when Open or BeginTransaction fails, so the rollback is
            ' attempted only once a transaction exists.
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            ' Closes the connection on every failure path; on success it was already closed after
            ' the commit, and this check skips it.
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Accepts a Nothing transaction, in which case both commands run without one. The next CODICE
    ''' is read first and then used in the INSERT, so the two statements must run in this order.
    ''' </summary>
    Public Function InserisciAlertProdMaga(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceProdotto As String, ByVal Critici As Boolean, ByVal AltaRotazione As Boolean, ByVal Strategici As Boolean) As Boolean
        Try
            Dim NuovoCodice As Integer = 0
            ' COALESCE gives the first row the code 1: on an empty table MAX(CODICE) is NULL and
            ' the query returns 1, while with a highest CODICE of 41 it returns 42.
            Dim sql As String = "SELECT COALESCE(MAX(CODICE)+1,1) FROM an_prod_alertmaga  "
            Dim cmd As OdbcCommand = Nothing
            ' A command must carry the transaction when one is open on its connection; the branch
            ' lets the same code also run on a connection with no transaction.
            If DBdataTran Is Nothing Then
                cmd = New OdbcCommand(sql, DBdata)
            Else
                cmd = New OdbcCommand(sql, DBdata, DBdataTran)
            End If
            ' Appending an empty string turns a Nothing result into "", in which case NuovoCodice
            ' keeps its initial 0.
            Dim Risultato As String = cmd.ExecuteScalar() & ""
            If Risultato <> "" Then NuovoCodice = Integer.Parse(Risultato)

            ' INUSE, USERINUSE, PRGINUSE and STATO are written as literals (0 and empty strings),
            ' and PWDATA comes from the database clock.
            sql = "INSERT INTO an_prod_alertmaga (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,"
            sql &= "CODICE,CODICEPRODOTTO,CRITICO,ALTAROTAZIONE,STRATEGICI)"
            sql &= " VALUES(0,'','',"
            ' The three ? markers receive PWUTENTE, PWPROGRAMMA and DITTA, in that order.
            sql = sql & "CURRENT_TIMESTAMP,?,?,?,'',"
            sql = sql & NuovoCodice & ","
            ' A Nothing product code becomes an empty string before Utility.ValidateString
            ' processes it with MatchType.SQL, and the result is embedded between quotes.
            sql = sql & "'" & Utility.ValidateString(If(CodiceProdotto, ""), MatchType.SQL) & "',"
            ' The three flags are written as the values Utility.Convert_BooleanToInt returns, in
            ' the column order CRITICO, ALTAROTAZIONE, STRATEGICI.
            sql = sql & Utility.Convert_BooleanToInt(Critici) & ","
            sql = sql & Utility.Convert_BooleanToInt(AltaRotazione) & ","
            sql = sql & Utility.Convert_BooleanToInt(Strategici) & ")"
            If DBdataTran Is Nothing Then
                cmd = New OdbcCommand(sql, DBdata)
            Else
                cmd = New OdbcCommand(sql, DBdata, DBdataTran)
            End If
            ' ODBC binds ? markers by position, not by the names given here, so these three
            ' AddWithValue calls must stay in the same order as the markers; Nothing session
            ' values are sent as empty strings.
            cmd.Parameters.AddWithValue("PWUTENTE", If(Login.Utente, ""))
            cmd.Parameters.AddWithValue("PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))
            cmd.Parameters.AddWithValue("DITTA", If(Login.Azienda, ""))
            ' Any result other than exactly one inserted row is treated as failure, logged and
            ' reported as False.
            If Not cmd.ExecuteNonQuery() = 1 Then Throw New Exception("er_insert_an_prod_coqu")
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Follows the same pattern as the InserisciAlertProdMaga wrapper: its own connection and
    ''' transaction, a commit on success, and a rollback plus False on failure.
    ''' </summary>
    Public Function ModificaAlertProdMaga(ByVal Codice As Integer, ByVal Critici As Boolean, ByVal AltaRotazione As Boolean, ByVal Strategici As Boolean) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction
            If Not ModificaAlertProdMaga(DBData, DBDataTran, Codice, Critici, AltaRotazione, Strategici) Then Throw New Exception("er_ModificaAlertProdMaga_" & Codice)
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
    ''' Unlike the insert overload, this one always builds the command with DBdataTran as given.
    ''' Only the audit fields and the three flags are rewritten; the row's product code is left
    ''' unchanged.
    ''' </summary>
    Public Function ModificaAlertProdMaga(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Codice As Integer, ByVal Critici As Boolean, ByVal AltaRotazione As Boolean, ByVal Strategici As Boolean) As Boolean
        Try
            Dim sql As String = "UPDATE an_prod_alertmaga"
            sql = sql & " SET PWUTENTE=?,"
            sql &= " PWDATA=CURRENT_TIMESTAMP,"
            sql = sql & " CRITICO=" & Utility.Convert_BooleanToInt(Critici) & ","
            sql = sql & " ALTAROTAZIONE=" & Utility.Convert_BooleanToInt(AltaRotazione) & ","
            sql = sql & " STRATEGICI=" & Utility.Convert_BooleanToInt(Strategici)
            ' Codice selects the row by its key; if no row has that key, ExecuteNonQuery returns 0
            ' and the method logs and returns False.
            sql = sql & " WHERE CODICE=" & Codice
            Dim cmd As New OdbcCommand(sql, DBdata, DBdataTran)
            cmd.Parameters.AddWithValue("PWUTENTE", If(Login.Utente, ""))
            ' Requiring exactly one affected row means that both a missing key and more than one
            ' match count as failure.
            If Not cmd.ExecuteNonQuery() = 1 Then Throw New Exception("er_update_an_prod_alertmaga")
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection and transaction, delegates to the connection-based overload and
    ''' commits on success; any failure is logged and returned as False, and the Finally block
    ''' closes the connection.
    ''' </summary>
    Public Function SettaObsoleto(ByVal Codice As String, ByVal Obsoleto As Boolean, ByVal DataObsolescenza As Integer, ByVal ProdottoSostitutivo As String) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction
            If Not SettaObsoleto(DBData, DBDataTran, Codice, Obsoleto, DataObsolescenza, ProdottoSostitutivo) Then Throw New Exception("er_SettaObsoleto_" & Codice)
            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Writes the obsolescence flag, the date and the substitute product into the an_prod row whose
    ''' CODICE matches, together with the user and the timestamp of the change.
    ''' </summary>
    Public Function SettaObsoleto(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Codice As String, ByVal Obsoleto As Boolean, ByVal DataObsolescenza As Integer, ByVal ProdottoSostitutivo As String) As Boolean
        Try
            Dim sql As String = "UPDATE an_prod"
            sql = sql & " SET PWUTENTE=?,"
            sql &= " PWDATA=CURRENT_TIMESTAMP,"
            ' Boolean.ToString yields "True" or "False", so OBSOLETO is stored as that text in
            ' quotes, not in the form Utility.Convert_BooleanToInt gives the alert flags.
            sql = sql & " OBSOLETO='" & Obsoleto.ToString() & "',"
            ' DataObsolescenza is an Integer and goes into the statement as its plain digits,
            ' without quotes.
            sql = sql & " DATAOBSOLESCENZA=" & DataObsolescenza & ","
            sql = sql & " PRODOTTOSOSTITUTIVO='" & Utility.ValidateString(ProdottoSostitutivo, MatchType.SQL) & "'"
            sql = sql & " WHERE CODICE='" & Utility.ValidateString(Codice, MatchType.SQL) & "'"
            Dim cmd As New OdbcCommand(sql, DBdata, DBdataTran)
            cmd.Parameters.AddWithValue("PWUTENTE", If(Login.Utente, ""))
            ' The product code is part of the error text so the log shows which product failed;
            ' zero matched rows, as for an unknown code, also counts as failure.
            If Not cmd.ExecuteNonQuery() = 1 Then Throw New Exception("er_update_an_prod_obsoleto_" & Codice)
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The -1 member lets a stored value differ from both explicit choices, 0 and 1.
    ''' </summary>
    Public Enum CalcPuntoRiordino
        defaultAzienda = -1
        nonCalcolare = 0
        Calcola = 1
    End Enum
    ''' <summary>
    ''' Nessuno is 0, so a field of this type that was never set holds Nessuno, since enum fields
    ''' default to zero.
    ''' </summary>
    Public Enum CosaMaggiorare
        Nessuno = 0
        Manodopera = 1
        Materiali = 2
        Macchinari = 3
        LavEsterna = 4
        Totale = 5
    End Enum
    ''' <summary>
    ''' As with CosaMaggiorare, 0 is Nessuno, which is the value of any field of this type that was
    ''' never set.
    ''' </summary>
    Public Enum DoveAggiungere
        Nessuno = 0
        Costi_Altri = 1
        Costi_Indiretti = 2
        Costi_Direzionali = 3
        Costi_Agg1 = 4
        Costi_Agg2 = 5
        Costi_Agg3 = 6
    End Enum

#End Region

#Region "Structs"

    ''' <summary>
    ''' The + operator of CostoStandard merges two values of this enum: equal values stay as they
    ''' are, two different non-Nessuno values become ErroreProdottoEComponente, and Nessuno gives
    ''' way to the other side.
    ''' </summary>
    Public Enum ErroreConferma
        Nessuno
        ErroreProdotto
        ErroreComponente
        ErroreProdottoEComponente
    End Enum

    Public Structure BloccoMovProdotto
        Dim Inuse As Boolean
        Dim Userinuse As String
        Dim Prginuse As String
        Dim PWData As Date
        Dim PWUtente As String
        Dim PWProgramma As String
        Dim Stato As String
        Dim Ditta As String
        Dim CodiceProdotto As String
        Dim BlkOffVen As TipoBloccoMov
        Dim BlkOrdVen As TipoBloccoMov
        Dim BlkDDTVen As TipoBloccoMov
        Dim BlkAllVen As TipoBloccoMov
        Dim BlkFatVen As TipoBloccoMov
        Dim BlkFatPro As TipoBloccoMov
        Dim BlkNotCre As TipoBloccoMov
        Dim BlkOrdTer As TipoBloccoMov
        Dim BlkOrdAcq As TipoBloccoMov
        Dim BlkDDTTra As TipoBloccoMov
        Dim BlkOrdPrz As TipoBloccoMov
        Dim NotaBlk As String
    End Structure

    Public Structure AllegatoProdotto
        Dim Chiave As Integer
        Dim CodiceProdotto As String
        Dim CodiceDocumento As Integer
        Dim Descrizione As String
        Dim TipoDocumento As String
        Dim TipoImmagine As String
        Dim Predefinito As Boolean
        Dim VisualizzaSulWeb As Boolean
        Dim CriterioPubblicazione As String
    End Structure

    Public Structure CriterioPubblicazione
        Dim Codice As String
        Dim Descrizione As String
        Dim UtentiAutorizzati As String
        Dim TipiDocAutorizzati As String
        Dim SoloAttivi As Boolean
        Dim VisualizzaTutto As Boolean
        Dim Nota As String
    End Structure

    Public Structure ConfigurazioneParametroAggiuntivoProdotti
        Dim Campo As String
        Dim TipologiaCampo As TelnoVan.TelnoVan.TipologiaCampo
        Dim Valore As String
        Dim DataBase As String
        Dim CampoCodice As String
        Dim CampoDescrizione As String
        Dim CondizioneRicerca As String
        Dim Obbligatorio As Boolean
        Dim Ordine As Integer
        Dim UtilizzaComeFiltro As Boolean
        Dim VisualizzaInRicerca As Boolean
    End Structure

    ''' <summary>
    ''' Serialised as a data contract; EmitDefaultValue False leaves out any member that is Nothing,
    ''' so only the filters that were actually set appear in the output.
    ''' </summary>
    <DataContractAttribute()>
    Public Class FiltriAnagrafica
        <DataMember(EmitDefaultValue:=False)>
        Public CercaStato As String
        <DataMember(EmitDefaultValue:=False)>
        Public CercaCodice As String
        <DataMember(EmitDefaultValue:=False)>
        Public CercaDescrizione As String
        <DataMember(EmitDefaultValue:=False)>
        Public CercaTipoProdotto As String
        <DataMember(EmitDefaultValue:=False)>
        Public CercaCodiceCommerciale As String
        <DataMember(EmitDefaultValue:=False)>
        Public CercaMateriale As String
        <DataMember(EmitDefaultValue:=False)>
        Public CercaCaratteristiche As String
        <DataMember(EmitDefaultValue:=False)>
        Public CercaClasseMerc As String
        <DataMember(EmitDefaultValue:=False)>
        Public CercaFamiglia As String
        <DataMember(EmitDefaultValue:=False)>
        Public CercaGruppo As String
        <DataMember(EmitDefaultValue:=False)>
        Public CercaSottogruppo As String
        <DataMember(EmitDefaultValue:=False)>
        Public CercaMarca As String
        <DataMember(EmitDefaultValue:=False)>
        Public CercaRefCodice As String
        <DataMember(EmitDefaultValue:=False)>
        Public CercaRefFornitore As String
        <DataMember(EmitDefaultValue:=False)>
        Public CercaCespite As String
        <DataMember(EmitDefaultValue:=False)>
        Public CercaMacrofamiglia As String
        <DataMember(EmitDefaultValue:=False)>
        Public CercaObsoleto As String
        ''' <summary>
        ''' Peso, LottoMinimo and the piece counts are strings like the other filters, so they are
        ''' Nothing when unset and are left out of the serialised output.
        ''' </summary>
        <DataMember(EmitDefaultValue:=False)>
        Public Peso As String
        <DataMember(EmitDefaultValue:=False)>
        Public LottoMinimo As String
        <DataMember(EmitDefaultValue:=False)>
        Public PezziPerConf As String
        <DataMember(EmitDefaultValue:=False)>
        Public PezziPerPallet As String
        <DataMember(EmitDefaultValue:=False)>
        Public CercaEan13 As String
        <DataMember(EmitDefaultValue:=False)>
        Public CercaRagMacroFamiglia As String
        <DataMember(EmitDefaultValue:=False)>
        Public CercaCodiceParte As String
        <DataMember(EmitDefaultValue:=False)>
        Public CercaAlienato As String
        <DataMember(EmitDefaultValue:=False)>
        Public CercaCapitalizzato As String
        <DataMember(EmitDefaultValue:=False)>
        Public CercaCategoriaContabile As String
        <DataMember(EmitDefaultValue:=False)>
        Public CercaFornitoreSuggerito As String
    End Class



    Public Structure Adr
        Dim Codice As String
        Dim Descrizione As String
        Dim QtaMax As Decimal
        Dim Rischio As Decimal
    End Structure

    Public Structure DescrizioneProdotto
        Dim Codice As String
        Dim Lingua As String
        Dim Valore As String
        Dim TipoDescrizione As TipoDesc
    End Structure

    Public Structure ClasseMerceologica
        Dim Codice As String
        Dim Descrizione As String
        Dim ContoStdAcquisti As String
        Dim ContoStdVendite As String
        Dim CentroDiCosto As String
        Dim VoceDiCosto As String
        Dim VoceDiRicavo As String
        Dim TariffaDoganale As String
        Dim RagCls As String
        Dim MadeIn As String
        Dim OriPrefEU As OriginePreferenziale
    End Structure

    Public Structure ClasseConai
        Dim Codice As String
        Dim Descrizione As String
        Dim ContributiKG As Decimal
        Dim VoceSpesa As String
    End Structure

    ''' <summary>
    ''' Holds a separate level, AQL and inspection plan for the Acquisti and Terzisti sides, plus a
    ''' minimum plan and a control count for each side.
    ''' </summary>
    Public Structure COQU_LivelFor
        Dim Ditta As String
        Dim Stato As String
        Dim Chiave As Integer
        Dim CodiceProdotto As String
        Dim Fornitore As String
        Dim CoAcquisti_Liv As String
        Dim CoAcquisti_AQL As Decimal
        Dim CoAcquisti_Pia As FunzioniControlloQualita.PianoIspezione
        Dim CoTerzisti_Liv As String
        Dim CoTerzisti_AQL As Decimal
        Dim CoTerzisti_Pia As FunzioniControlloQualita.PianoIspezione
        Dim PianoMinAcquisti As FunzioniControlloQualita.PianoIspezione
        Dim PianoMinTerzista As FunzioniControlloQualita.PianoIspezione
        Dim DataInizioControlli As Integer
        Dim DataUltimoControllo As Integer
        Dim NumeroControlliTer As Integer
        Dim NumeroControlliAcq As Integer
    End Structure

    ''' <summary>
    ''' The CP and CD fields form two parallel groups of ten cost amounts each, and the M flags
    ''' exist for only four CP components. The operators below keep this layout: they scale or sum
    ''' every amount and combine the flags and states.
    ''' </summary>
    Public Structure CostoStandard

        Dim ValiditaDa As Integer
        Dim ValiditaA As Integer
        Dim LineaPrz As String
        Dim Prodotto As String
        Dim Magazzino As String
        Dim CPManodopera As Decimal
        Dim CPMateriale As Decimal
        Dim CPMacchina As Decimal
        Dim CPLavEsterna As Decimal
        Dim CPIndiretto As Decimal
        Dim CPAltri As Decimal
        Dim CPAgg1 As Decimal
        Dim CPAgg2 As Decimal
        Dim CPAgg3 As Decimal
        Dim CPDirezionali As Decimal
        Dim CDManodopera As Decimal
        Dim CDMateriale As Decimal
        Dim CDMacchina As Decimal
        Dim CDLavEsterna As Decimal
        Dim CDIndiretto As Decimal
        Dim CDAltri As Decimal
        Dim CDAgg1 As Decimal
        Dim CDAgg2 As Decimal
        Dim CDAgg3 As Decimal
        Dim CDDirezionali As Decimal

        ''' <summary>
        ''' The * operator copies these four flags unchanged, and the + operator ORs them, so a sum
        ''' has a flag set if either part had it.
        ''' </summary>
        Dim CPManodoperaM As Boolean
        Dim CPMaterialeM As Boolean
        Dim CPMacchinaM As Boolean
        Dim CPLavEsternaM As Boolean

        Dim Confermato As Boolean
        Dim ErrConfermato As ErroreConferma

        Dim MaterialeDaConf As StatoConfermaCosti
        Dim LavEsternaDaConf As StatoConfermaCosti


        ''' <summary>
        ''' Unlike the state fields above, these are amounts: * scales them and + sums them like the
        ''' cost components, but they are not part of CPTotale or CDTotale.
        ''' </summary>
        Dim Commesse_CPMaterialeDaConf As Decimal
        Dim Commesse_CDMaterialeDaConf As Decimal
        Dim Commesse_CPLavEsternaDaConf As Decimal
        Dim Commesse_CDLavEsternaDaConf As Decimal

        ''' <summary>
        ''' Sums all ten CP components; the Commesse fields are not included.
        ''' </summary>
        ReadOnly Property CPTotale() As Decimal
            Get
                Return CPManodopera + CPMateriale + CPMacchina + CPLavEsterna + CPIndiretto + CPDirezionali + CPAltri + CPAgg1 + CPAgg2 + CPAgg3
            End Get
        End Property
        ReadOnly Property CDTotale() As Decimal
            Get
                Return CDManodopera + CDMateriale + CDMacchina + CDLavEsterna + CDIndiretto + CDDirezionali + CDAltri + CDAgg1 + CDAgg2 + CDAgg3
            End Get
        End Property
        ''' <summary>
        ''' For example, a CPTotale of 12.50 and a CDTotale of 3.00 give 15.50.
        ''' </summary>
        ReadOnly Property CostoTotale() As Decimal
            Get
                Return CPTotale + CDTotale
            End Get
        End Property

        ''' <summary>
        ''' Returns a copy in which every amount, including the four Commesse fields, is multiplied
        ''' by b, while dates, codes, flags and confirmation states are copied as they are. For
        ''' example, a CPManodopera of 2.50 times 4 gives 10.00, and CPTotale scales by the same
        ''' factor.
        ''' </summary>
        Public Shared Operator *(ByVal a As CostoStandard, ByVal b As Decimal) As CostoStandard
            Dim C As New CostoStandard
            C.ValiditaDa = a.ValiditaDa
            C.ValiditaA = a.ValiditaA
            C.LineaPrz = a.LineaPrz
            C.Prodotto = a.Prodotto
            C.Magazzino = a.Magazzino
            C.CPManodopera = a.CPManodopera * b
            C.CPMateriale = a.CPMateriale * b
            C.CPMacchina = a.CPMacchina * b
            C.CPLavEsterna = a.CPLavEsterna * b
            C.CPIndiretto = a.CPIndiretto * b
            C.CPAltri = a.CPAltri * b
            C.CPAgg1 = a.CPAgg1 * b
            C.CPAgg2 = a.CPAgg2 * b
            C.CPAgg3 = a.CPAgg3 * b
            C.CPDirezionali = a.CPDirezionali * b
            C.CDManodopera = a.CDManodopera * b
            C.CDMateriale = a.CDMateriale * b
            C.CDMacchina = a.CDMacchina * b
            C.CDLavEsterna = a.CDLavEsterna * b
            C.CDIndiretto = a.CDIndiretto * b
            C.CDAltri = a.CDAltri * b
            C.CDAgg1 = a.CDAgg1 * b
            C.CDAgg2 = a.CDAgg2 * b
            C.CDAgg3 = a.CDAgg3 * b
            C.CDDirezionali = a.CDDirezionali * b
            C.CPManodoperaM = a.CPManodoperaM
            C.CPMaterialeM = a.CPMaterialeM
            C.CPMacchinaM = a.CPMacchinaM
            C.CPLavEsternaM = a.CPLavEsternaM
            C.Confermato = a.Confermato
            C.ErrConfermato = a.ErrConfermato
            C.MaterialeDaConf = a.MaterialeDaConf
            C.LavEsternaDaConf = a.LavEsternaDaConf

            C.Commesse_CPMaterialeDaConf = a.Commesse_CPMaterialeDaConf * b
            C.Commesse_CDMaterialeDaConf = a.Commesse_CDMaterialeDaConf * b
            C.Commesse_CPLavEsternaDaConf = a.Commesse_CPLavEsternaDaConf * b
            C.Commesse_CDLavEsternaDaConf = a.Commesse_CDLavEsternaDaConf * b

            Return C
        End Operator

        ''' <summary>
        ''' Sums every amount field of a and b, but ValiditaDa, ValiditaA, LineaPrz, Prodotto and
        ''' Magazzino come from a only, so a + b and b + a can differ in those fields.
        ''' </summary>
        Public Shared Operator +(ByVal a As CostoStandard, ByVal b As CostoStandard) As CostoStandard
            Dim C As New CostoStandard
            Dim ErrConf As ErroreConferma = ErroreConferma.Nessuno
            Dim MatConf As StatoConfermaCosti = StatoConfermaCosti.Nessuno
            Dim LavConf As StatoConfermaCosti = StatoConfermaCosti.Nessuno
            ' Not applies after the comparison here, so each test reads "is not Nessuno". With
            ' ErroreProdotto on a and ErroreComponente on b the result is
            ' ErroreProdottoEComponente; with ErroreProdotto on a and Nessuno on b it stays
            ' ErroreProdotto; when both are Nessuno, ErrConf keeps its initial Nessuno.
            If Not a.ErrConfermato = ErroreConferma.Nessuno And Not b.ErrConfermato = ErroreConferma.Nessuno Then
                If a.ErrConfermato = b.ErrConfermato Then
                    ErrConf = a.ErrConfermato
                Else
                    ErrConf = ErroreConferma.ErroreProdottoEComponente
                End If
            ElseIf Not a.ErrConfermato = ErroreConferma.Nessuno Or Not b.ErrConfermato = ErroreConferma.Nessuno Then
                If Not a.ErrConfermato = ErroreConferma.Nessuno Then ErrConf = a.ErrConfermato
                If Not b.ErrConfermato = ErroreConferma.Nessuno Then ErrConf = b.ErrConfermato
            End If

            ' The same merge rule applies to materials: two equal non-Nessuno states are kept, two
            ' different ones become Parzialmente, and Nessuno gives way to the other side.
            If Not a.MaterialeDaConf = StatoConfermaCosti.Nessuno And Not b.MaterialeDaConf = StatoConfermaCosti.Nessuno Then
                If a.MaterialeDaConf = b.MaterialeDaConf Then
                    MatConf = a.MaterialeDaConf
                Else
                    MatConf = StatoConfermaCosti.Parzialmente
                End If
            ElseIf Not a.MaterialeDaConf = StatoConfermaCosti.Nessuno Or Not b.MaterialeDaConf = StatoConfermaCosti.Nessuno Then
                If Not a.MaterialeDaConf = StatoConfermaCosti.Nessuno Then MatConf = a.MaterialeDaConf
                If Not b.MaterialeDaConf = StatoConfermaCosti.Nessuno Then MatConf = b.MaterialeDaConf
            End If

            ' The external-work state follows the same rule as materials.
            If Not a.LavEsternaDaConf = StatoConfermaCosti.Nessuno And Not b.LavEsternaDaConf = StatoConfermaCosti.Nessuno Then
                If a.LavEsternaDaConf = b.LavEsternaDaConf Then
                    LavConf = a.LavEsternaDaConf
                Else
                    LavConf = StatoConfermaCosti.Parzialmente
                End If
            ElseIf Not a.LavEsternaDaConf = StatoConfermaCosti.Nessuno Or Not b.LavEsternaDaConf = StatoConfermaCosti.Nessuno Then
                If Not a.LavEsternaDaConf = StatoConfermaCosti.Nessuno Then LavConf = a.LavEsternaDaConf
                If Not b.LavEsternaDaConf = StatoConfermaCosti.Nessuno Then LavConf = b.LavEsternaDaConf
            End If

            C.ValiditaDa = a.ValiditaDa
            C.ValiditaA = a.ValiditaA
            C.LineaPrz = a.LineaPrz
            C.Prodotto = a.Prodotto
            C.Magazzino = a.Magazzino
            C.CPManodopera = a.CPManodopera + b.CPManodopera
            C.CPMateriale = a.CPMateriale + b.CPMateriale
            C.CPMacchina = a.CPMacchina + b.CPMacchina
            C.CPLavEsterna = a.CPLavEsterna + b.CPLavEsterna
            C.CPIndiretto = a.CPIndiretto + b.CPIndiretto
            C.CPAltri = a.CPAltri + b.CPAltri
            C.CPAgg1 = a.CPAgg1 + b.CPAgg1
            C.CPAgg2 = a.CPAgg2 + b.CPAgg2
            C.CPAgg3 = a.CPAgg3 + b.CPAgg3
            C.CPDirezionali = a.CPDirezionali + b.CPDirezionali
            C.CDManodopera = a.CDManodopera + b.CDManodopera
            C.CDMateriale = a.CDMateriale + b.CDMateriale
            C.CDMacchina = a.CDMacchina + b.CDMacchina
            C.CDLavEsterna = a.CDLavEsterna + b.CDLavEsterna
            C.CDIndiretto = a.CDIndiretto + b.CDIndiretto
            C.CDAltri = a.CDAltri + b.CDAltri
            C.CDAgg1 = a.CDAgg1 + b.CDAgg1
            C.CDAgg2 = a.CDAgg2 + b.CDAgg2
            C.CDAgg3 = a.CDAgg3 + b.CDAgg3
            C.CDDirezionali = a.CDDirezionali + b.CDDirezionali
            ' ORing means a flag set on either operand stays set in the sum.
            C.CPManodoperaM = a.CPManodoperaM Or b.CPManodoperaM
            C.CPMaterialeM = a.CPMaterialeM Or b.CPMaterialeM
            C.CPMacchinaM = a.CPMacchinaM Or b.CPMacchinaM
            C.CPLavEsternaM = a.CPLavEsternaM Or b.CPLavEsternaM
            ' The sum counts as confirmed only when both operands are confirmed.
            C.Confermato = a.Confermato And b.Confermato
            C.ErrConfermato = ErrConf
            C.MaterialeDaConf = MatConf
            C.LavEsternaDaConf = LavConf

            C.Commesse_CPMaterialeDaConf = a.Commesse_CPMaterialeDaConf + b.Commesse_CPMaterialeDaConf
            C.Commesse_CDMaterialeDaConf = a.Commesse_CDMaterialeDaConf + b.Commesse_CDMaterialeDaConf
            C.Commesse_CPLavEsternaDaConf = a.Commesse_CPLavEsternaDaConf + b.Commesse_CPLavEsternaDaConf
            C.Commesse_CDLavEsternaDaConf = a.Commesse_CDLavEsternaDaConf + b.Commesse_CDLavEsternaDaConf


            Return C
        End Operator
    End Structure

    ''' <summary>
    ''' Aggiunta and Maggiorare use the DoveAggiungere and CosaMaggiorare enums declared above, so
    ''' an unset field of either holds Nessuno (0).
    ''' </summary>
    Public Structure ConfigMagg
        Dim Chiave As Integer
        Dim Descrizione As String
        Dim TipoCost As TipoCosto
        Dim TipoVal As TipoValore
        Dim Valore As Decimal
        Dim ClsMerc As String
        Dim Famiglia As String
        Dim LivelloProd As LivelloProdotto
        Dim Rae As UtilizzareRae
        Dim Conai As Utilizzare
        Dim Aggiunta As DoveAggiungere
        Dim Maggiorare As CosaMaggiorare
    End Structure

    Public Structure DistribuzioneTavola
        Dim Chiave As Integer
        Dim Fornitore As String
        Dim Prodotto As String
        Dim EdizioneAtt As String
        Dim EdizioneCons As String
        Dim DataVarEdizione As Integer
        Dim DataCons As Integer
        Dim Manuale As Boolean
        Dim DataUltimoOrd As Integer
        Dim Aggiornare As Boolean
        Dim Stampato As Boolean
        Dim Inviato As FunzioniDocumentale.StatoInvioDocumento
    End Structure

    Public Structure DettStampo
        Dim Chiave As Integer
        Dim CodiceProdotto As String
        Dim NumeroStampo As String
        Dim TipoStampo As String
        Dim NumeroPosizioni As Integer
        Dim Specifica As String
        Dim Lineato As String
        Dim StampoRetro As String
        Dim LineatoStampoRetro As String
        Dim PesoGrs As Decimal
    End Structure

    Public Structure ApprovigionamentoProdotto
        Dim Chiave As Integer
        Dim CodiceProdotto As String
        Dim TipoApprovigionamento As TipologiaApprovigionamentoProdotto
        Dim CodiceFornitore As String
        Dim Predefinito As Boolean
        Dim TempiDiConsegna As Integer
        Dim GiorniAnticipoOrdine As Integer
        Dim LottoMinimo As Decimal
        Dim UtilizzaMultipliLottoMin As Boolean
        Dim LineaProduzione As String
        Dim GiorniFissiProduzione As Integer
        Dim LottoStandard As Decimal
        Dim TempoProdLottoStandard As Decimal
        Dim GeneraProposteOrdinePariFabbisogno As Boolean
        Dim GeneraProposteOrdineQuantitaFissa As Boolean
        Dim GeneraProposteOrdineConMinimoQuantita As Boolean
        Dim GeneraProposteOrdineCoperturePeriodo As Boolean
        Dim PeriodoDiCopertura As Integer
        Dim LineaAutomatica As Boolean
        Dim Confermato As Boolean
        Dim PezziConf As Integer
        Dim PezziPallet As Integer
        Dim MagazzinoImpegno As String
        Dim MagazzinoImpegnoComponenti As String
    End Structure

#End Region

End Class
