' Reads and writes print configuration records through ODBC. It also declares the enums and
' structures that describe print settings, printers, documents to print and sheet formats. Every
' write has up to three overloads. One opens a connection on Login.DBAziendaString, with a
' transaction for the status and delete operations. One takes a connection only. One takes a
' connection and transaction and runs the SQL. Inner overloads log and return False on any error,
' so the outer wrapper rolls back without an exception reaching the caller. Each record key comes
' from its CHIAVE column, and the status operations only switch the STATO column rather than
' deleting rows.
Imports TelnoVan
Imports System.IO
Imports System.Data.Odbc

Partial Public Class FunzioniStampe

    ''' <summary>
    ''' Two stored values, with lowercase and On/Off aliases, so settings stored in either
    ''' vocabulary compare equal.
    ''' </summary>
    Public Enum SovrascriviDefault
        UsaDefault = 0
        Sovrascrivi = 1
        ''' <summary>
        ''' Aliases share their target's value, so Off and usa_default cannot be told apart from
        ''' UsaDefault at run time.
        ''' </summary>
        usa_default = UsaDefault : Off = UsaDefault : [On] = Sovrascrivi
    End Enum
    ''' <summary>
    ''' Only five distinct values, 0 to 4, lie behind many screen-specific names, so any code that
    ''' tests one name also matches all its aliases.
    ''' </summary>
    Public Enum EnumAutoStampa
        Nessuno = 0
        Stampa = 1
        Invia = 2
        StampaInvia = 3
        ArchiviaStampa = 4
        ''' <summary>
        ''' Chained aliases resolve to numbers, for example ManGes = Manuale = ArchiviaStampa = 4.
        ''' Enum.ToString on a shared value may return any of the names that carry it.
        ''' </summary>
        ABILITATA = Stampa : ABILITATA_INV = StampaInvia : IN_INVIO = ArchiviaStampa : Si = Stampa : DaConfermaAutomatica = StampaInvia : Manuale = ArchiviaStampa
        StampaSenzaGenerare = Stampa : StampaGeneraInviaMail = Invia : StampaStampa = StampaInvia : StampaGeneraStampa = ArchiviaStampa
        ManualmenteDaStampa = Stampa : DopoSalvataggio = Invia : SalvataggioEStampa = StampaInvia : Modificato = ArchiviaStampa
        StampaSempre = Stampa : StampatoNessunaEtich = StampaInvia : StampaSempreSuStesso = ArchiviaStampa
        NONABILITATA = Nessuno : NonStamp = Nessuno : AutoStampa = Stampa : ManGes = Manuale
        Fatture = Stampa : Prefatture = Invia : Entrambe = StampaInvia : PrefatStampato = ArchiviaStampa
    End Enum
    ''' <summary>
    ''' Search filter on printed state, where -1 selects both printed and unprinted rows.
    ''' </summary>
    Public Enum RicercaStampato
        All = -1
        NotPrint = 0
        Print = 1
        ''' <summary>
        ''' Italian aliases for the same three filter values.
        ''' </summary>
        Tutti = All : SoloDaStampare = NotPrint : SoloGiaStampati = Print
    End Enum
    ''' <summary>
    ''' Label-printing software selector, stored as an integer and cast back to this enum when
    ''' formats are read.
    ''' </summary>
    Public Enum SoftwareEtichetta
        Nessuno = 0
        EasyLabel = 1
        CodeSoft = 2
        Spooler = 3
        ''' <summary>
        ''' NoSoftware, Standard and PDF all equal 0, and Windows equals Spooler (3), so these
        ''' cannot be distinguished once stored.
        ''' </summary>
        NoSoftware = Nessuno : Standard = Nessuno : PDF = Nessuno : Windows = Spooler
        ''' <summary>
        ''' From here each name has its own explicit value, 4 to 20, with no gaps or repeats.
        ''' </summary>
        TRest = 4 : SATO = 5 : HOROMA = 6 : SCRIPT = 7 : DRWE = 8 : MAGE = 9 : GSIE = 10 : NIIMBOT = 11 : BarcodeWriter = 12 : Siberix = 13
        Delphi = 14 : Sicelweb = 15 : Zebra = 16 : TAPWIN = 17 : Pagnoni = 18 : BarTender = 19 : Seagull = 20
    End Enum
    ''' <summary>
    ''' Document or label category with twenty distinct values, 0 to 19. All the names that follow
    ''' are aliases pointing back to one of them.
    ''' </summary>
    Public Enum Tipologia
        Generico = 0
        DDTFor = 1
        Produzione = 2
        OrdProduz = 3
        OrdTerz = 4
        DocAllestimento = 5
        DocDDTVen = 6
        DocOrdTer = 7
        Ubicazioni = 8
        DocFatturaVen = 9
        EtichVettore = 10
        EtichPkList = 11
        OrdAcq = 12
        TrasportoMerci = 13
        Cespite = 14
        PrelDDTVen = 15
        EtichettaOspite = 16
        EtichettaReclamo = 17
        TavolaProdotto = 18
        DistintaOrdineProduzione = 19
        ''' <summary>
        ''' Every alias below compares equal to its target, for example PKL = EtichPkList = 11 and
        ''' RegoleFatturazione = DocFatturaVen = 9.
        ''' </summary>
        Vuoto = Generico
        Generica = Generico : NESSUNO = Generico : EtichettaInfinity = Generico : DDTFornitore = DDTFor : Ddt_Fornitore = DDTFor : DDT_FORNITORE_IN_ENTRATA = DDTFor
        ProduzioneInterna = Produzione : PRODUZIONE_INTERNA = Produzione : Etichetta = Produzione : Etichette = Produzione : EtichettaProdotto = Produzione : EtichettaTestata = Produzione : EtichettaVersamento = Produzione : ProvaElettrica = Produzione
        EtichettatraceProduzione = Produzione : EtichettatricePrimaria = Produzione : ETICHETTE_VERSAMENTI_PRODUZIONE = Produzione : ETICHETTE_LOTTO_PRODUZIONE_FORNITORE = Produzione : DatiRiferimentoEtich = Produzione
        OrdineProduzione = OrdProduz : ORDINE_DI_PRODUZIONE = OrdProduz : FoglioDiLavoroOrdini = OrdProduz : TipoDocumento = OrdProduz : OrdineTerzista = OrdTerz : ORDINE_TERZISTA = OrdTerz : Terzista = OrdTerz
        OrdineAcquisto = OrdAcq : ORDINE_DI_ACQUISTO = OrdAcq : ALLESTIMENTO = DocAllestimento : DDT_CLIENTE_ENTRATA = DocDDTVen : DocOrdCli = DocOrdTer : Documento_Ordine_Ricezione = DocOrdTer : Ubicazione = Ubicazioni
        DocFattVen = DocFatturaVen : DocFatVen = DocFatturaVen : Documento_Fatture = DocFatturaVen : Fattura = DocFatturaVen : FatturaVendita = DocFatturaVen : FattureVendita = DocFatturaVen : documenti = DocFatturaVen : Archivia = DocFatturaVen : FTPDest = DocFatturaVen : BatchFatture = DocFatturaVen : RegoleFatturazione = DocFatturaVen
        EtichettaVettore = EtichVettore : ETICHETTA_VETTORE = EtichVettore : etichetteVettori = EtichVettore : EtichettaPklist = EtichPkList : ETICHETTA_PACKING_LIST = EtichPkList : PKL = EtichPkList : MultiPrinting = EtichPkList
        TRASPORTO_MERCI = TrasportoMerci : CespiteAmmortizzabile = Cespite : ASS_DICH_VENDITA = Cespite : DOCUMENTO_GENERICO_RESO = PrelDDTVen : prelevddtven = PrelDDTVen : PrelievoPallet = PrelDDTVen
        ETICHETTA_OSPITE = EtichettaOspite : RECLAMO = EtichettaReclamo : TAVOLA_PRODOTTO = TavolaProdotto : StampaTavole = TavolaProdotto : DISTINTA_ORDINE_PRODUZIONE = DistintaOrdineProduzione : RC_DISTINTA = DistintaOrdineProduzione : PrzP = DistintaOrdineProduzione
    End Enum
    ''' <summary>
    ''' How copies are counted. Zero means no copy mode, and its aliases also map to 0 except
    ''' NelleCopieStampaQtaPerUNO, which equals PerPezzo (1).
    ''' </summary>
    Public Enum enumModalitaCopie
        Nessuno = 0
        PerPezzo = 1
        PerImballo = 2
        Nessuna = Nessuno : nessunaCopia = Nessuno : NelleCopieNonStampareNulla = Nessuno : NelleCopieStampaQtaPerUNO = PerPezzo
    End Enum

    ''' <summary>
    ''' In-memory form of one print configuration, combining category, format, printer, copy mode
    ''' and the auto-print and overwrite flags.
    ''' </summary>
    Public Structure ConfigurazioneStampa
        Public Chiave As Integer
        Public Causale As String
        Public Tipologia As FunzioniStampe.Tipologia
        Public Prodotto As String
        Public Formato As String
        Public Stampante As String
        Public Loghi As String
        Public Nazione As Integer
        Public Elemento As String
        ''' <summary>
        ''' Copie is read together with this mode, which decides whether copies follow pieces,
        ''' packages or neither.
        ''' </summary>
        Public modCopie As FunzioniStampe.enumModalitaCopie
        Public Copie As Integer
        Public utente As String
        Public Sovrascrivi As FunzioniStampe.SovrascriviDefault
        Public AutoStampa As FunzioniStampe.EnumAutoStampa
        Public CodaStampa As String
        Public IncrementaEtich As Boolean
        Public UtilizzaPalletID As Boolean
        Public RichiediElemento As Boolean
    End Structure

    '''<summary>
    ''' Struttura contenente i parametri della mappa delle stampe
    ''' </summary>
    Public Structure ConfigurazioneStampante
        ''' <summary>
        ''' Holds the CHIAVE value that the insert generates and that the update and status methods
        ''' use to select the row.
        ''' </summary>
        Public Chiave As Integer
        Public Utente As String
        Public Stampante As String
        ''' <summary>
        ''' Paired with Stampante, matching the STAMPANTEORI and STAMPANTE columns written by the
        ''' insert and update methods.
        ''' </summary>
        Public StampanteOri As String
    End Structure

    ''' <summary>
    ''' One queued print job, linking a document path and printer to its category, quantities and
    ''' the label configuration keys it came from.
    ''' </summary>
    Public Structure DocumentoDaStampare
        Public Chiave As Integer
        Public PercorsoDocumento As String
        Public Stampante As String
        Public CodiceDoc As Integer
        Public Tipologia As FunzioniStampe.Tipologia
        Public Quantita As Decimal
        Public QuantitaEtichToPrint As Integer
        Public ChiaveOrigine As String
        Public KConfEtich As Integer
        Public KEtich As Integer
        Public CodaStampa As String
        Public IncrementaEtich As Boolean
        Public ParametriStampa As String
    End Structure

    ''' <summary>
    ''' Filled from a row of an_formatifoglio by RiempiStrutturaFormatoFoglio.
    ''' </summary>
    Public Structure FormatoFoglio
        Public Codice As String
        Public Descrizione As String
        Public NomeFile As String
        ''' <summary>
        ''' Read from the integer SOFTWARE column and cast to the enum.
        ''' </summary>
        Public Software As FunzioniStampe.SoftwareEtichetta
    End Structure

    ''' <summary>
    ''' Search filter that pairs a paper format with a document type.
    ''' </summary>
    Public Structure ParametriRicerca
        Public FormatoCarta As String
        Public TipoDocumento As String
    End Structure

    Public Structure Stampante
        Public Chiave As String
        Public Descrizione As String
        Public Indirizzo As String
        Public Formati As String
        Public TipiDocumento As String
        Public Aziendale As String
        Public CodaStampa As String
    End Structure

#Region "Configurazione etichette"

    ''' <summary>
    ''' Standalone entry point that owns its connection and transaction. It commits only when the
    ''' inner overload returns True and rolls back otherwise.
    ''' </summary>
    Public Function RipristinaConfig(ByVal ChiaveConfig As String) As Boolean
        Dim retValue As Boolean = False
        Dim DBconn As New OdbcConnection
        Dim DBTran As OdbcTransaction = Nothing
        Try

            DBconn.ConnectionString = Login.DBAziendaString
            DBconn.Open()
            ' Transaction is needed because the inner overload always builds its command with one.
            ' A False result leads to a rollback, not to an exception.
            DBTran = DBconn.BeginTransaction
            retValue = RipristinaConfig(DBconn, DBTran, ChiaveConfig)
            If retValue = True Then
                DBTran.Commit()
            Else
                DBTran.Rollback()
            End If
            DBconn.Close()
            Return retValue
        Catch ex As Exception
            ' Only reached for errors outside the inner overload, such as a failed Open. DBTran
            ' stays Nothing if BeginTransaction never ran.
            If DBTran IsNot Nothing Then DBTran.Rollback()
            Utility.LogRecord(ex, "PWNET")
            retValue = False
        Finally
            ' Makes sure the connection closes even when an exception skips the explicit Close
            ' above.
            If DBconn.State <> ConnectionState.Closed Then DBconn.Close()
        End Try
        Return retValue
    End Function

    ''' <summary>
    ''' Clears STATO on the pw_config_xstampa row with the given key for the current company, and
    ''' stamps user, time and program on it.
    ''' </summary>
    Public Function RipristinaConfig(ByRef DBdata As OdbcConnection,
                                      ByRef DBTrann As OdbcTransaction,
                              ByVal ChiaveConfig As String) As Boolean
        Dim retValue As Boolean = False
        Try

            Dim strSQL As String
            strSQL = "UPDATE pw_config_xstampa"
            strSQL = strSQL & " SET PWUTENTE='" & Login.Utente & "',"
            strSQL = strSQL & " PWDATA=CURRENT_TIMESTAMP,"
            strSQL = strSQL & " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            strSQL = strSQL & " STATO=''"
            strSQL = strSQL & " WHERE DITTA='" & Login.Azienda & "'"
            ' ODBC binds parameters by position, so the name given to AddWithValue is ignored and
            ' the value fills this single question mark.
            strSQL = strSQL & " AND CHIAVE=?"
            Dim DBCommand As New OdbcCommand(strSQL, DBdata, DBTrann)
            DBCommand.Parameters.AddWithValue("@CHIAVE", ChiaveConfig)
            ' A key that matches no row for this company counts as failure. Throwing here routes
            ' into the catch, which logs and returns False.
            If DBCommand.ExecuteNonQuery() <= 0 Then Throw New Exception("er_RipristinaConfig")
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            retValue = False
        End Try
        Return retValue
    End Function

    ''' <summary>
    ''' Opens its own connection without a transaction, so the insert commits immediately.
    ''' </summary>
    Public Function InserisciConfigurazioneStamp(ByVal Utente As String,
                                                ByVal StampanteOri As String, ByVal Stampante As String) As Boolean
        Dim retValue As Boolean = False
        Dim DBconn As New OdbcConnection
        Try

            DBconn.ConnectionString = Login.DBAziendaString
            DBconn.Open()
            retValue = InserisciConfigurazioneStamp(DBconn, Utente, StampanteOri, Stampante)
            DBconn.Close()
            Return retValue
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            retValue = False
        Finally
            If DBconn.State <> ConnectionState.Closed Then DBconn.Close()
        End Try
        Return retValue
    End Function

    Public Function InserisciConfigurazioneStamp(ByRef DBData As OdbcConnection,
                                                ByVal Utente As String,
                                                ByVal StampanteOri As String, ByVal Stampante As String) As Boolean
        Dim retValue As Boolean = False
        Try
            ' Passing Nothing as the transaction makes the inner overload create a command without
            ' one.
            retValue = InserisciConfigurazioneStamp(DBData, Nothing, Utente, StampanteOri, Stampante)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            retValue = False
        End Try
        Return retValue
    End Function

    ''' <summary>
    ''' Inserts one printer mapping row into pw_config_xstampa_prt with a generated key, empty STATO
    ''' and INUSE set to 0. USERINUSE is set to the session id.
    ''' </summary>
    Public Function InserisciConfigurazioneStamp(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction,
                                                ByVal Utente As String,
                                                ByVal StampanteOri As String, ByVal Stampante As String) As Boolean
        Dim retValue As Boolean = False
        Try
            ' Inserimento del record 
            Dim strSQL As String
            Dim DBInsertCommand As OdbcCommand
            strSQL = "INSERT INTO pw_config_xstampa_prt (INUSE,USERINUSE, PRGINUSE, PWDATA, PWUTENTE, PWPROGRAMMA, DITTA, STATO, CHIAVE, UTENTE, STAMPANTEORI, STAMPANTE) VALUES"
            ' USERINUSE takes Login.SessionID while PWUTENTE takes Login.Utente, so the row
            ' records both the session and the user.
            strSQL = strSQL & "(0,'" & Login.SessionID & "','',CURRENT_TIMESTAMP, '" & Login.Utente & "',"
            strSQL = strSQL & "'" & Login.ApplicazioneDelTab & "','" & Login.Azienda & "','',"
            ' Key is computed inside the INSERT over the whole table, not per company. With keys
            ' 1, 2 and 5 present the new key is 6, and on an empty table COALESCE turns NULL+1
            ' into 1.
            strSQL = strSQL & "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM pw_config_xstampa_prt AS NEWK),"
            strSQL = strSQL & "'" & Utility.ValidateString(Utente, TelnoVan.TelnoVan.MatchType.String) & "',"
            strSQL = strSQL & "'" & Utility.ValidateString(StampanteOri, TelnoVan.TelnoVan.MatchType.String) & "',"
            strSQL = strSQL & "'" & Utility.ValidateString(Stampante, TelnoVan.TelnoVan.MatchType.String) & "')"
            ' Commands used inside an open transaction must be bound to it, which is why the
            ' transaction is attached only when one is given.
            If DBDataTran Is Nothing Then
                DBInsertCommand = New OdbcCommand(strSQL, DBData)
            Else
                DBInsertCommand = New OdbcCommand(strSQL, DBData, DBDataTran)
            End If

            ' Zero affected rows is turned into an exception so the catch logs it and the method
            ' returns False.
            If DBInsertCommand.ExecuteNonQuery() <= 0 Then Throw New Exception("er_InserisciConfigurazioneStamp")
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            retValue = False
        End Try
        Return retValue
    End Function

    ''' <summary>
    ''' Opens its own connection and updates without a transaction.
    ''' </summary>
    Public Function ModificaConfigurazioneStamp(ByVal Chiave As Integer,
                                                ByVal Utente As String,
                                                ByVal StampanteOri As String, ByVal Stampante As String) As Boolean
        Dim retValue As Boolean = False
        Dim DBconn As New OdbcConnection
        Try

            DBconn.ConnectionString = Login.DBAziendaString
            DBconn.Open()
            retValue = ModificaConfigurazioneStamp(DBconn, Chiave, Utente, StampanteOri, Stampante)
            DBconn.Close()
            Return retValue
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            retValue = False
        Finally
            If DBconn.State <> ConnectionState.Closed Then DBconn.Close()
        End Try
        Return retValue
    End Function

    ''' <summary>
    ''' Forwards with a Nothing transaction, so the update runs outside any transaction.
    ''' </summary>
    Public Function ModificaConfigurazioneStamp(ByRef DBData As OdbcConnection, ByVal Chiave As Integer,
                                                ByVal Utente As String,
                                                ByVal StampanteOri As String, ByVal Stampante As String) As Boolean
        Dim retValue As Boolean = False
        Try
            retValue = ModificaConfigurazioneStamp(DBData, Nothing, Chiave, Utente, StampanteOri, Stampante)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            retValue = False
        End Try
        Return retValue
    End Function

    ''' <summary>
    ''' Overwrites user and both printer fields of one pw_config_xstampa_prt row selected by CHIAVE
    ''' alone, with no company filter, and refreshes the audit columns.
    ''' </summary>
    Public Function ModificaConfigurazioneStamp(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction,
                                                ByVal Chiave As Integer,
                                                ByVal Utente As String,
                                                ByVal StampanteOri As String, ByVal Stampante As String) As Boolean
        Dim retValue As Boolean = False
        Try
            Dim strSQL As String
            Dim DBInsertCommand As OdbcCommand
            strSQL = "UPDATE pw_config_xstampa_prt SET "
            strSQL = strSQL & "PWDATA = CURRENT_TIMESTAMP,"
            strSQL = strSQL & "PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            strSQL = strSQL & "PWUTENTE='" & Login.Utente & "',"
            strSQL = strSQL & "UTENTE = '" & Utility.ValidateString(Utente, TelnoVan.TelnoVan.MatchType.String) & "',"
            strSQL = strSQL & "STAMPANTEORI = '" & Utility.ValidateString(StampanteOri, TelnoVan.TelnoVan.MatchType.String) & "',"
            strSQL = strSQL & "STAMPANTE = '" & Utility.ValidateString(Stampante, TelnoVan.TelnoVan.MatchType.String) & "'"
            ' Chiave is an Integer, so it is appended as a bare number without quotes.
            strSQL = strSQL & " WHERE CHIAVE = " & Chiave
            If DBDataTran Is Nothing Then
                DBInsertCommand = New OdbcCommand(strSQL, DBData)
            Else
                DBInsertCommand = New OdbcCommand(strSQL, DBData, DBDataTran)
            End If
            ' Stricter than the other methods: anything other than exactly one updated row,
            ' including zero or several, is reported as failure.
            If DBInsertCommand.ExecuteNonQuery() <> 1 Then Throw New Exception("er_ModificaConfigurazioneStamp")
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            retValue = False
        End Try
        Return retValue
    End Function

    ''' <summary>
    ''' Wraps the status change in its own transaction, committing on True and rolling back on False
    ''' or on error.
    ''' </summary>
    Public Function AnnullaConfigStamp(ByVal ChiaveConfig As String) As Boolean
        Dim retValue As Boolean = False
        Dim DBconn As New OdbcConnection
        Dim DBTran As OdbcTransaction = Nothing
        Try

            DBconn.ConnectionString = Login.DBAziendaString
            DBconn.Open()
            DBTran = DBconn.BeginTransaction
            retValue = AnnullaConfigStamp(DBconn, DBTran, ChiaveConfig)
            If retValue = True Then
                DBTran.Commit()
            Else
                DBTran.Rollback()
            End If
            DBconn.Close()
            Return retValue
        Catch ex As Exception
            If DBTran IsNot Nothing Then DBTran.Rollback()
            Utility.LogRecord(ex, "PWNET")
            retValue = False
        Finally
            If DBconn.State <> ConnectionState.Closed Then DBconn.Close()
        End Try
        Return retValue
    End Function

    ''' <summary>
    ''' Marks the mapping row as cancelled by setting STATO to 'A'. RipristinaConfigStamp reverses
    ''' this by clearing STATO.
    ''' </summary>
    Public Function AnnullaConfigStamp(ByRef DBdata As OdbcConnection,
                                      ByRef DBTrann As OdbcTransaction,
                              ByVal ChiaveConfig As String) As Boolean
        Dim retValue As Boolean = False
        Try

            Dim strSQL As String
            strSQL = "UPDATE pw_config_xstampa_prt"
            strSQL = strSQL & " SET PWUTENTE='" & Login.Utente & "',"
            strSQL = strSQL & " PWDATA=CURRENT_TIMESTAMP,"
            strSQL = strSQL & " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            ' Row stays in the table. Only the status flag changes, so the mapping can be restored
            ' later.
            strSQL = strSQL & " STATO='A'"
            strSQL = strSQL & " WHERE DITTA='" & Login.Azienda & "'"
            strSQL = strSQL & " AND CHIAVE=?"
            Dim DBCommand As New OdbcCommand(strSQL, DBdata, DBTrann)
            DBCommand.Parameters.AddWithValue("@CHIAVE", ChiaveConfig)
            If DBCommand.ExecuteNonQuery() <= 0 Then Throw New Exception("er_AnnullaConfigStamp")
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            retValue = False
        End Try
        Return retValue
    End Function

    ''' <summary>
    ''' Transaction wrapper around the physical delete, committing only when at least one row was
    ''' removed.
    ''' </summary>
    Public Function EliminaConfigStamp(ByVal ChiaveConfig As String) As Boolean
        Dim retValue As Boolean = False
        Dim DBconn As New OdbcConnection
        Dim DBTran As OdbcTransaction = Nothing
        Try

            DBconn.ConnectionString = Login.DBAziendaString
            DBconn.Open()
            DBTran = DBconn.BeginTransaction
            retValue = EliminaConfigStamp(DBconn, DBTran, ChiaveConfig)
            If retValue = True Then
                DBTran.Commit()
            Else
                DBTran.Rollback()
            End If
            DBconn.Close()
            Return retValue
        Catch ex As Exception
            If DBTran IsNot Nothing Then DBTran.Rollback()
            Utility.LogRecord(ex, "PWNET")
            retValue = False
        Finally
            If DBconn.State <> ConnectionState.Closed Then DBconn.Close()
        End Try
        Return retValue
    End Function

    ''' <summary>
    ''' Removes rows for the current company and key, with the conditions passed to
    ''' Utility.DeleteRecord as a string collection.
    ''' </summary>
    Public Function EliminaConfigStamp(ByRef DBdata As OdbcConnection,
                                       ByRef DBTrann As OdbcTransaction,
                                       ByVal ChiaveConfig As String) As Boolean
        Dim retValue As Boolean = False
        Try

            Dim Condizione As New System.Collections.Specialized.StringCollection
            Condizione.Add("DITTA='" & Login.Azienda & "'")
            ' Key is placed inside quotes with each single quote doubled, so a key such as O'1
            ' becomes 'O''1'.
            Condizione.Add("CHIAVE='" & Replace(ChiaveConfig, "'", "''") & "'")

            ' DeleteRecord's return value is treated as a row count: zero or less means nothing
            ' was deleted and becomes a failure.
            If Utility.DeleteRecord(DBdata, DBTrann, "pw_config_xstampa_prt", Condizione, True) <= 0 Then Throw New Exception("er_EliminaConfigStamp")
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            retValue = False
        End Try
        Return retValue
    End Function

    ''' <summary>
    ''' Transaction wrapper for restoring a cancelled mapping. It follows the same commit-on-True
    ''' pattern as the other wrappers.
    ''' </summary>
    Public Function RipristinaConfigStamp(ByVal ChiaveConfig As String) As Boolean
        Dim retValue As Boolean = False
        Dim DBconn As New OdbcConnection
        Dim DBTran As OdbcTransaction = Nothing
        Try

            DBconn.ConnectionString = Login.DBAziendaString
            DBconn.Open()
            DBTran = DBconn.BeginTransaction
            retValue = RipristinaConfigStamp(DBconn, DBTran, ChiaveConfig)
            If retValue = True Then
                DBTran.Commit()
            Else
                DBTran.Rollback()
            End If
            DBconn.Close()
            Return retValue
        Catch ex As Exception
            If DBTran IsNot Nothing Then DBTran.Rollback()
            Utility.LogRecord(ex, "PWNET")
            retValue = False
        Finally
            If DBconn.State <> ConnectionState.Closed Then DBconn.Close()
        End Try
        Return retValue
    End Function

    ''' <summary>
    ''' Counterpart of AnnullaConfigStamp on pw_config_xstampa_prt: clears STATO for the key within
    ''' the current company.
    ''' </summary>
    Public Function RipristinaConfigStamp(ByRef DBdata As OdbcConnection,
                                      ByRef DBTrann As OdbcTransaction,
                                      ByVal ChiaveConfig As String) As Boolean
        Dim retValue As Boolean = False
        Try

            Dim strSQL As String
            strSQL = "UPDATE pw_config_xstampa_prt"
            strSQL = strSQL & " SET PWUTENTE='" & Login.Utente & "',"
            strSQL = strSQL & " PWDATA=CURRENT_TIMESTAMP,"
            strSQL = strSQL & " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            ' Empty STATO is the active state that the insert also writes, so a restored row looks
            ' like a fresh one apart from its audit fields.
            strSQL = strSQL & " STATO=''"
            strSQL = strSQL & " WHERE DITTA='" & Login.Azienda & "'"
            strSQL = strSQL & " AND CHIAVE=?"
            Dim DBCommand As New OdbcCommand(strSQL, DBdata, DBTrann)
            DBCommand.Parameters.AddWithValue("@CHIAVE", ChiaveConfig)
            If DBCommand.ExecuteNonQuery() <= 0 Then Throw New Exception("er_RipristinaConfigStamp")
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            retValue = False
        End Try
        Return retValue
    End Function

#End Region

#Region " Caricamento Formato del foglio"
    ''' <summary>
    ''' Builds a FormatoFoglio from the enumerator's current DataRow. The caller must already have
    ''' called MoveNext, or Current is not valid.
    ''' </summary>
    Private Function RiempiStrutturaFormatoFoglio(ByVal RigheDati As System.Collections.IEnumerator) As FormatoFoglio
        Dim retStruttura As FormatoFoglio
        Try
            retStruttura = New FormatoFoglio
            retStruttura.Codice = RigheDati.Current("CODICE")
            retStruttura.Descrizione = RigheDati.Current("DESCRIZIONE")
            retStruttura.NomeFile = RigheDati.Current("NOMEFILE")
            ' Current is an Object, so these column reads are late-bound. A value that cannot
            ' convert throws and lands in the catch.
            retStruttura.Software = CInt(RigheDati.Current("SOFTWARE"))

            ' On error the function returns Nothing, which for a structure means an empty
            ' FormatoFoglio with Software equal to 0, not a null reference.
            Return retStruttura
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection, reads without a transaction and closes the connection in every
    ''' case.
    ''' </summary>
    Public Function RecuperaFormatoFoglio(ByVal Codice As String) As FormatoFoglio
        Dim DBconn As New OdbcConnection
        Try
            DBconn.ConnectionString = Login.DBAziendaString
            DBconn.Open()
            Dim retStrutture As FormatoFoglio

            ' Nothing is passed as the transaction, so the command is built without one.
            retStrutture = RecuperaFormatoFoglio(DBconn, Nothing, Codice)

            DBconn.Close()
            Return retStrutture
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBconn.State <> ConnectionState.Closed Then DBconn.Close()
        End Try

    End Function

    ''' <summary>
    ''' Uses the caller's open connection and leaves it open.
    ''' </summary>
    Public Function RecuperaFormatoFoglio(ByRef DBdata As OdbcConnection,
                                         ByVal Codice As String) As FormatoFoglio
        Try
            Dim retStrutture As FormatoFoglio

            retStrutture = RecuperaFormatoFoglio(DBdata, Nothing, Codice)
            Return retStrutture
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Reads an_formatifoglio by CODICE into a FormatoFoglio, using the transaction only when one
    ''' is supplied.
    ''' </summary>
    Public Function RecuperaFormatoFoglio(ByRef DBdata As OdbcConnection,
                                         ByRef DBdataTran As OdbcTransaction,
                                         ByVal Codice As String) As FormatoFoglio
        Try
            Dim retStrutture As FormatoFoglio
            ' Starting from an empty structure means a code with no row returns blank fields and
            ' Software 0 instead of failing.
            retStrutture = New FormatoFoglio
            '-- Costruisce stringa SELECT
            Dim strSQL As String
            strSQL = "SELECT * FROM an_formatifoglio WHERE CODICE='" & Utility.ValidateString(Codice, TelnoVan.TelnoVan.MatchType.String) & "'"

            Dim DBCommand As OdbcCommand
            DBCommand = New OdbcCommand(strSQL, DBdata)
            ' Command is rebuilt with the transaction when one is present, because a command run
            ' on a connection with an active transaction must be attached to it.
            If DBdataTran IsNot Nothing Then DBCommand = New OdbcCommand(strSQL, DBdata, DBdataTran)
            Dim DBReader As OdbcDataAdapter = New OdbcDataAdapter(DBCommand)
            Dim Righe As DataTable = New DataTable
            '-- Carica la tabella con le righe trovate 
            DBReader.Fill(Righe)
            '-- Esamina se ci sono righe e riempie struttura 
            Dim RigheDati As System.Collections.IEnumerator = Righe.Rows.GetEnumerator
            ' Each row overwrites the previous result, so if several rows share the code the last
            ' one returned is kept.
            While RigheDati.MoveNext = True
                retStrutture = RiempiStrutturaFormatoFoglio(RigheDati)
            End While
            ' Callers cannot tell "not found" from "error" by the return value alone, since both
            ' give default field values.
            Return retStrutture

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#End Region
End Class
