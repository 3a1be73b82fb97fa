' Defines the data shapes used by sales-order code: an API address, a flattened order record with
' three addresses, serializable search filters, queue and packaging structures, and status enums.
' It also holds a few ODBC routines that all follow one pattern. A public overload opens a
' connection from Login.DBAziendaString, and for writes a transaction, then hands it to an
' overload that takes an open connection and transaction. That overload then commits or rolls
' back, and the connection is closed in Finally. The inner overloads log through Utility.LogRecord
' and report failure as False, stResult.Errore or Nothing rather than throwing, so callers must
' check the returned value.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniOrdiniVendita


#Region "Dichiarazioni"
#End Region

    ''' <summary>
    ''' Flat address used on the API side; unlike the order structures below, Nazione holds the
    ''' country's ISO3166 value as a string rather than an internal numeric code.
    ''' </summary>
    Public Structure IndirizzoAPI
        Dim Id As Long
        ''' <summary>
        ''' CopiaDaIndirizzo never assigns Azienda, so a copied address leaves it Nothing.
        ''' </summary>
        Dim Azienda As String
        Dim Descrizione As String
        Dim Indirizzo As String
        Dim Localita As String
        Dim Provincia As String
        Dim Cap As String
        Dim Nazione As String
        Dim Telefono As String
        Dim NoteSpedizione As String
        Dim PersonaRiferimento As String
        Dim Prenotazione As FunzioniElementi.PrenotazioneSpedizione

        ''' <summary>
        ''' Builds an IndirizzoAPI from an AnagraficaIndirizzo. It renames fields as it copies:
        ''' Codice to Id, Via to Indirizzo and DettagliRitiro to NoteSpedizione. The country is
        ''' resolved through HashNazioni, which must be non-Nothing and keyed by the string form of
        ''' the internal country code, with Nazione objects as values. There is no Try here, so a
        ''' wrongly typed value or a Nothing list raises to the caller.
        ''' </summary>
        Public Shared Function CopiaDaIndirizzo(ByVal ObjIndirizzo As FunzioniElementi.AnagraficaIndirizzo, ByVal HashNazioni As SortedList) As IndirizzoAPI
            Dim Indirizzo As New IndirizzoAPI
            Indirizzo.Id = ObjIndirizzo.Codice
            Indirizzo.Descrizione = ObjIndirizzo.Descrizione
            Indirizzo.Indirizzo = ObjIndirizzo.Via
            Indirizzo.Localita = ObjIndirizzo.Localita
            Indirizzo.Provincia = ObjIndirizzo.Provincia
            Indirizzo.Cap = ObjIndirizzo.CAP


            Dim ObjNazione As FunzioniAnagrafiche.Nazione
            ' Non-generic SortedList returns Nothing for a missing key instead of throwing, which
            ' is what the branch below relies on.
            Dim CodNazione As Object = HashNazioni.Item(ObjIndirizzo.Nazione.ToString)
            If CodNazione Is Nothing Then
                ' An unknown country code still yields an address: a freshly constructed Nazione
                ' is used, and the output then carries whatever ISO3166 a new Nazione holds.
                Dim NazUnknown As New FunzioniAnagrafiche.Nazione
                ObjNazione = NazUnknown
            Else
                ObjNazione = CType(CodNazione, FunzioniAnagrafiche.Nazione)
            End If
            ' Only the ISO3166 field of the resolved country is kept; the internal code is not
            ' exposed in the result.
            Indirizzo.Nazione = ObjNazione.ISO3166

            Indirizzo.Telefono = ObjIndirizzo.Telefono
            Indirizzo.NoteSpedizione = ObjIndirizzo.DettagliRitiro
            Indirizzo.PersonaRiferimento = ObjIndirizzo.PersonaRiferimento
            Indirizzo.Prenotazione = ObjIndirizzo.PrenotazioneSpedizione
            Return Indirizzo
        End Function
    End Structure

#Region " Indirizzi di spedizione quando la testata ordine vendita NON deve avere ripetizioni degli indirizzi"
    ''' <summary>
    ''' One record per order carrying three parallel address blocks side by side: holder (_Int),
    ''' billing (_Fatt) and shipping (_Sped). Each block has the same eight fields, with the country
    ''' held as an Integer code.
    ''' </summary>
    Public Structure IndizzoOrdineVendita


        Dim ChiaveOrdine As Integer   ' chiave dell'ordine
        Dim NumeroOrdine As String    ' numero dell'ordine
        Dim DataOrdine As Integer     ' data ordine
        Dim CodIntestatario As String  ' codice intestatario ordine
        Dim RagioneIntestatario As String  ' ragione sociale dell'intestatario ordine

        ' ======= SEZIONE INDIRIZZO INTESTATARIO =======
        Dim KInd_Int As Integer           ' chiave indirizzo
        Dim Desc_Int As String            ' descrizione indirizzo
        Dim Indi_Int As String            ' indirizzo
        Dim Civ_Int As String             ' civico
        Dim Loc_Int As String             ' località
        Dim Prov_Int As String            ' provincia
        Dim Cap_Int As String             ' cap
        Dim Naz_Int As Integer           ' nazione

        ' ======= SEZIONE INDIRIZZO FATTURAZIONE =======
        Dim KInd_Fatt As Integer           ' chiave indirizzo
        Dim Desc_Fatt As String            ' descrizione indirizzo
        Dim Indi_Fatt As String            ' indirizzo
        Dim Civ_Fatt As String             ' civico
        Dim Loc_Fatt As String             ' località
        Dim Prov_Fatt As String            ' provincia
        Dim Cap_Fatt As String             ' cap
        Dim Naz_Fatt As Integer           ' nazione

        ' ======= SEZIONE INDIRIZZO SPEDIZIONE =======
        Dim KInd_Sped As Integer           ' chiave indirizzo
        Dim Desc_Sped As String            ' descrizione indirizzo
        Dim Indi_Sped As String            ' indirizzo
        Dim Civ_Sped As String             ' civico
        Dim Loc_Sped As String             ' località
        Dim Prov_Sped As String            ' provincia
        Dim Cap_Sped As String             ' cap
        Dim Naz_Sped As Integer           ' nazione

    End Structure
#End Region

    ''' <summary>
    ''' Header search criteria for sales orders. Every criterion, including dates and yes/no flags,
    ''' is a String, so parsing and validation fall to whoever reads them. With EmitDefaultValue
    ''' False, fields left Nothing are omitted from the serialized data contract instead of being
    ''' sent as null.
    ''' </summary>
    <System.Runtime.Serialization.DataContract()> _
    Public Class FiltriTestateOrdiniVendita
        <System.Runtime.Serialization.DataMember(EmitDefaultValue:=False)> _
        Public CercaNumeroOrdine As String
        <System.Runtime.Serialization.DataMember(EmitDefaultValue:=False)> _
        Public CercaDataOrdineDa As String
        <System.Runtime.Serialization.DataMember(EmitDefaultValue:=False)> _
        Public CercaDataOrdineA As String
        <System.Runtime.Serialization.DataMember(EmitDefaultValue:=False)> _
        Public CercaCausale As String
        <System.Runtime.Serialization.DataMember(EmitDefaultValue:=False)> _
        Public CercaIntestatario As String
        <System.Runtime.Serialization.DataMember(EmitDefaultValue:=False)> _
        Public CercaClienteFatt As String
        <System.Runtime.Serialization.DataMember(EmitDefaultValue:=False)> _
        Public CercaDescrizione As String
        <System.Runtime.Serialization.DataMember(EmitDefaultValue:=False)> _
        Public CercaApprovato As String
        <System.Runtime.Serialization.DataMember(EmitDefaultValue:=False)> _
        Public CercaAllestimento As String
        <System.Runtime.Serialization.DataMember(EmitDefaultValue:=False)> _
        Public CercaBollettazione As String
        <System.Runtime.Serialization.DataMember(EmitDefaultValue:=False)> _
        Public CercaFatturazione As String
        <System.Runtime.Serialization.DataMember(EmitDefaultValue:=False)> _
        Public CercaPagato As String
        <System.Runtime.Serialization.DataMember(EmitDefaultValue:=False)> _
        Public CercaStampato As String
        <System.Runtime.Serialization.DataMember(EmitDefaultValue:=False)> _
        Public CercaInvioMail As String
        <System.Runtime.Serialization.DataMember(EmitDefaultValue:=False)> _
        Public CercaLocaleEstero As String
        <System.Runtime.Serialization.DataMember(EmitDefaultValue:=False)> _
        Public CercaNazione As String
        <System.Runtime.Serialization.DataMember(EmitDefaultValue:=False)> _
        Public CercaMagazzino As String
        <System.Runtime.Serialization.DataMember(EmitDefaultValue:=False)> _
        Public CercaAssociazione As String
        <System.Runtime.Serialization.DataMember(EmitDefaultValue:=False)> _
        Public CercaConsorzio As String
        <System.Runtime.Serialization.DataMember(EmitDefaultValue:=False)> _
        Public CercaAgente As String
        <System.Runtime.Serialization.DataMember(EmitDefaultValue:=False)> _
        Public CercaCapozona As String
        <System.Runtime.Serialization.DataMember(EmitDefaultValue:=False)> _
        Public CercaAreamanager As String
        <System.Runtime.Serialization.DataMember(EmitDefaultValue:=False)> _
        Public CercaIdEsterno As String
        <System.Runtime.Serialization.DataMember(EmitDefaultValue:=False)> _
        Public CercaUserInput As String
    End Class

    ''' <summary>
    ''' Order portfolio search criteria with the same string-only, omit-when-Nothing serialization.
    ''' Date ranges are split into Inizio/Fine pairs, and the three Stato fields filter on
    ''' processing progress.
    ''' </summary>
    <System.Runtime.Serialization.DataContract()> _
    Public Class FiltriPortafoglio
        <System.Runtime.Serialization.DataMember(EmitDefaultValue:=False)> _
        Public CercaDataOrdineInizio As String
        <System.Runtime.Serialization.DataMember(EmitDefaultValue:=False)> _
        Public CercaDataOrdineFine As String
        <System.Runtime.Serialization.DataMember(EmitDefaultValue:=False)> _
        Public CercaDataConsegnaInizio As String
        <System.Runtime.Serialization.DataMember(EmitDefaultValue:=False)> _
        Public CercaDataConsegnaFine As String
        <System.Runtime.Serialization.DataMember(EmitDefaultValue:=False)> _
        Public CercaProposta As String
        <System.Runtime.Serialization.DataMember(EmitDefaultValue:=False)> _
        Public CercaDataPropostaInizio As String
        <System.Runtime.Serialization.DataMember(EmitDefaultValue:=False)> _
        Public CercaDataPropostaFine As String
        <System.Runtime.Serialization.DataMember(EmitDefaultValue:=False)> _
        Public StatoAllestimento As String
        <System.Runtime.Serialization.DataMember(EmitDefaultValue:=False)> _
        Public StatoBollettazione As String
        <System.Runtime.Serialization.DataMember(EmitDefaultValue:=False)> _
        Public StatoFatturazione As String
        <System.Runtime.Serialization.DataMember(EmitDefaultValue:=False)> _
        Public CercaChiaveOrdine As String
        <System.Runtime.Serialization.DataMember(EmitDefaultValue:=False)> _
        Public CercaNazione As String
        <System.Runtime.Serialization.DataMember(EmitDefaultValue:=False)> _
        Public CercaRiferimenti As String
        <System.Runtime.Serialization.DataMember(EmitDefaultValue:=False)> _
        Public CercaTipoRiga As String
        <System.Runtime.Serialization.DataMember(EmitDefaultValue:=False)> _
        Public CercaNumero As String
        <System.Runtime.Serialization.DataMember(EmitDefaultValue:=False)> _
        Public CercaCausale As String
        <System.Runtime.Serialization.DataMember(EmitDefaultValue:=False)> _
        Public CercaIdEsterno As String
        <System.Runtime.Serialization.DataMember(EmitDefaultValue:=False)> _
        Public CercaIntestatario As String
        <System.Runtime.Serialization.DataMember(EmitDefaultValue:=False)> _
        Public CercaClienteFatturazione As String
        <System.Runtime.Serialization.DataMember(EmitDefaultValue:=False)> _
        Public CercaProdotto As String
        <System.Runtime.Serialization.DataMember(EmitDefaultValue:=False)> _
        Public CercaCommessa As String
        <System.Runtime.Serialization.DataMember(EmitDefaultValue:=False)> _
        Public CercaGiorniRitardo As String
        <System.Runtime.Serialization.DataMember(EmitDefaultValue:=False)> _
        Public CercaAssociazione As String
        <System.Runtime.Serialization.DataMember(EmitDefaultValue:=False)> _
        Public CercaLocaleEstero As String
        <System.Runtime.Serialization.DataMember(EmitDefaultValue:=False)> _
        Public CercaConsorzio As String
        <System.Runtime.Serialization.DataMember(EmitDefaultValue:=False)> _
        Public CercaMagazzino As String
        <System.Runtime.Serialization.DataMember(EmitDefaultValue:=False)> _
        Public CercaUtente As String
        <System.Runtime.Serialization.DataMember(EmitDefaultValue:=False)> _
        Public CercaAgente As String
        <System.Runtime.Serialization.DataMember(EmitDefaultValue:=False)> _
        Public CercaCapozona As String
        <System.Runtime.Serialization.DataMember(EmitDefaultValue:=False)> _
        Public CercaAreaManager As String
        <System.Runtime.Serialization.DataMember(EmitDefaultValue:=False)> _
        Public CercaClsMerc As String
        <System.Runtime.Serialization.DataMember(EmitDefaultValue:=False)> _
        Public CercaPriorita As String
    End Class

    ''' <summary>
    ''' Links one document, by CodiceDocumento, to the order identified by ChiaveOrdine; Chiave
    ''' identifies the link itself.
    ''' </summary>
    Public Structure AllegatoOrdine
        Dim Chiave As Integer
        Dim ChiaveOrdine As Integer
        Dim CodiceDocumento As Integer
        Dim Descrizione As String
        Dim TipoDocumento As String
    End Structure

    ''' <summary>
    ''' Members carry explicit numbers, so reordering them does not change their integer values.
    ''' </summary>
    Public Enum Approvazione
        NonApprovato = 0
        Approvato = 1
        RilasciatoAS400 = 2
    End Enum

    ''' <summary>
    ''' Completamente, Evaso and Completo are aliases of Completata, so all four equal 2 and compare
    ''' equal. Converting the value 2 back to a name may give any one of them, so code should
    ''' compare values, not names.
    ''' </summary>
    Public Enum Avanzamento
        NonIniziata = 0
        Parziale = 1
        Completata = 2
        Transito = 3
        Completamente = Completata
        Evaso = Completata
        Completo = Completata
    End Enum

    ''' <summary>
    ''' Kinds of operation recorded in CodaTransazioniAmazon.Azione, numbered from 0.
    ''' </summary>
    Public Enum AzioneTransazione
        submitAcknowledgement = 0
        submitShipmentConfirmations = 1
        submitShippingLabelRequest = 2
        submitShipmentStatusUpdates = 3
        submitInventoryUpdate = 4
        submitInvoice = 5
    End Enum

    Public Enum CalcScorteMagazzino
        Calcola = 0
        Escludi = 1
    End Enum

    ''' <summary>
    ''' An inbound order queue entry. It keeps both Json and JsonOrigine. DataRicezione is a
    ''' DateTime while DataOrdine is an Integer. Billing and shipping address keys are stored as
    ''' strings, and Elaborato tracks processing status.
    ''' </summary>
    Public Structure CodaOrdini
        Dim Chiave As Integer
        Dim DataRicezione As DateTime
        Dim Origine As OrigineDatoApi
        Dim Metodo As OperazioneApi
        Dim IdOrdine As String
        Dim NumeroOrdine As String
        Dim DataOrdine As Integer
        Dim ModPagamento As String
        Dim Intestatario As String
        Dim KIndFatt As String
        Dim KIndSped As String
        Dim Json As String
        Dim JsonOrigine As String
        Dim Elaborato As StatoElaborazioneCoda
        Dim NumeroConfermaOrdine As String
    End Structure

    ''' <summary>
    ''' The field names StatoTransazione, IdTransazione, Errori and UltimoControllo match the
    ''' columns that AggiornaStatoElaborazioneTransazioneAmazon writes in ws_ordven_amz_queue, where
    ''' Chiave is the row selected.
    ''' </summary>
    Public Structure CodaTransazioniAmazon
        Dim Chiave As Integer
        Dim ChiaveCoda As Integer
        Dim IdOrdine As String
        Dim Json As String
        Dim Azione As AzioneTransazione
        Dim IdTransazione As String
        Dim StatoTransazione As TransazioneAmazon
        Dim Errori As String
        Dim UltimoControllo As DateTime
    End Structure

    ''' <summary>
    ''' Pickup time slots for one order (ChiaveOrdine), one free-text string per weekday.
    ''' </summary>
    Public Structure FasciaOrariaRitiro
        Dim Chiave As Integer
        Dim ChiaveOrdine As Integer
        Dim Lunedi As String
        Dim Martedi As String
        Dim Mercoledi As String
        Dim Giovedi As String
        Dim Venerdi As String
        Dim Sabato As String
        Dim Domenica As String
    End Structure

    ''' <summary>
    ''' Packaging attached to an order row, carrying both the row key and the order key. Quantities
    ''' and capacity are Decimal, while MultiploArrotondamento is an integer multiple; the discharge
    ''' mode, component type and usage mode come from enums defined elsewhere.
    ''' </summary>
    Public Structure ImballoRigaOrdine
        Dim Chiave As Integer
        Dim ChiaveRigaOrdine As Integer
        Dim ChiaveOrdine As Integer
        Dim ChiaveImballo As Integer
        Dim CodiceGruppoImballi As String
        Dim CodiceComponente As String
        Dim Magazzino As String
        Dim UM As String
        Dim QuantitaImballi As Decimal
        Dim CapacitaImballo As Decimal
        Dim QuantitaAssegnata As Decimal
        Dim ScaricoComponente As FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi
        Dim MultiploArrotondamento As Integer
        Dim TipoComponente As FunzioniAnagrafiche.TipoComponenteGruppoImballi
        Dim QuantitaUtilizzata As Decimal
        Dim Saldato As Boolean
        Dim ModalitaUtilizzo As FunzioniProdotti.ModalitaUtilizzoImballo
        Dim DataFabbisogno As Integer
    End Structure

#Region " Transazioni Amazon "
    ''' <summary>
    ''' Standalone form: opens its own connection and transaction and commits only when the inner
    ''' overload reports True. A False result is turned into an exception so the same Catch rolls
    ''' back. The inner overload has already logged its own failure, so one failure produces two log
    ''' entries.
    ''' </summary>
    Public Function AggiornaStatoElaborazioneTransazioneAmazon(ByVal Chiave As Integer, ByVal IDTransazione As String, ByVal StatoElaborazione As TransazioneAmazon, ByVal Errori As String) As Boolean
        Dim DBDATA As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBDATA.ConnectionString = Login.DBAziendaString
            DBDATA.Open()
            DBDataTran = DBDATA.BeginTransaction
            If Not AggiornaStatoElaborazioneTransazioneAmazon(DBDATA,
                                                              DBDataTran,
                                                              Chiave,
                                                              IDTransazione,
                                                              StatoElaborazione,
                                                              Errori) Then Throw New Exception("er_AggiornaStatoElaborazioneTransazioneAmazon_" & Chiave)
            DBDataTran.Commit()
            DBDATA.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' DBDataTran stays Nothing if Open or BeginTransaction failed, so rollback is
            ' attempted only once a transaction exists.
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            ' Closes the connection on every exit path; after the Close in the Try the state is
            ' already Closed, so it is not closed twice.
            If DBDATA.State <> ConnectionState.Closed Then DBDATA.Close()
        End Try
    End Function

    ''' <summary>
    ''' Updates one queue row inside the caller's connection and transaction; committing or rolling
    ''' back is the caller's job. Nothing for IDTransazione or Errori becomes an empty string, and
    ''' both are trimmed and passed through Utility.ValidateString before being quoted into the SQL.
    ''' Any outcome other than exactly one updated row is logged and returned as False.
    ''' </summary>
    Public Function AggiornaStatoElaborazioneTransazioneAmazon(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Chiave As Integer, ByVal IDTransazione As String, ByVal StatoElaborazione As TransazioneAmazon, ByVal Errori As String) As Boolean
        Try
            Dim SQLString As String = "UPDATE ws_ordven_amz_queue SET PWDATA = CURRENT_TIMESTAMP, PWUTENTE = ?, PWPROGRAMMA = ?,"
            ' The enum is written as its integer, so the stored value follows the
            ' TransazioneAmazon numbering.
            SQLString = SQLString & " STATOTRANSAZIONE = " & CInt(StatoElaborazione) & ","
            SQLString = SQLString & " IDTRANSAZIONE = '" & Utility.ValidateString(If(IDTransazione, "").Trim, MatchType.SQLString) & "',"
            ' ULTIMOCONTROLLO is refreshed only for states IsRispostaAmazon accepts; other states
            ' keep the previous check time. Example: Chiave 42, a non-response state 3, id "abc"
            ' and Errori Nothing give "... STATOTRANSAZIONE = 3, IDTRANSAZIONE = 'abc', ERRORI =
            ' '' WHERE CHIAVE = 42".
            If IsRispostaAmazon(StatoElaborazione) Then SQLString = SQLString & " ULTIMOCONTROLLO = CURRENT_TIMESTAMP,"
            ' ERRORI is the last SET item and the only one without a trailing comma, so the
            ' optional ULTIMOCONTROLLO fragment above can be inserted without breaking the syntax.
            SQLString = SQLString & " ERRORI = '" & Utility.ValidateString(If(Errori, "").Trim, MatchType.SQLString) & "'"
            SQLString = SQLString & " WHERE CHIAVE = " & Chiave

            Dim Cmd As New OdbcCommand(SQLString, DBData, DBDataTran)
            ' ODBC parameters are positional and their names are ignored, so these two
            ' AddWithValue calls must stay in the same order as the two ? marks (PWUTENTE, then
            ' PWPROGRAMMA).
            Cmd.Parameters.AddWithValue("@PWUTENTE", If(Login.Utente, ""))
            Cmd.Parameters.AddWithValue("@PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))
            ' Both zero rows (unknown key) and several rows count as failure.
            If Not Cmd.ExecuteNonQuery = 1 Then Throw New Exception("er_UDPATE ws_ordven_amz_queue " & Chiave)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
#End Region

#Region " Legame fatture di acconto "
    ''' <summary>
    ''' Three-state answer: Vero if at least one open invoice header references the order, Falso if
    ''' none does, and Errore on any failure. This form opens a connection of its own without a
    ''' transaction, since it only reads.
    ''' </summary>
    Public Function ControllaPresenzaLegameFattureAcconto(ByVal ChiaveOrdine As Integer) As stResult
        Dim DBDATA As New OdbcConnection
        Try
            DBDATA.ConnectionString = Login.DBAziendaString
            DBDATA.Open()
            Dim Result As stResult = ControllaPresenzaLegameFattureAcconto(DBDATA, ChiaveOrdine)
            DBDATA.Close()
            Return Result
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return stResult.Errore
        Finally
            If DBDATA.State <> ConnectionState.Closed Then DBDATA.Close()
        End Try
    End Function

    ''' <summary>
    ''' Runs on the caller's connection outside any transaction by passing Nothing on to the full
    ''' overload.
    ''' </summary>
    Public Function ControllaPresenzaLegameFattureAcconto(ByRef DBData As OdbcConnection, ByVal ChiaveOrdine As Integer) As stResult
        Try
            Return ControllaPresenzaLegameFattureAcconto(DBData, Nothing, ChiaveOrdine)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return stResult.Errore
        End Try
    End Function

    ''' <summary>
    ''' Counts invoice headers with a null or empty STATO that belong to the current company or to
    ''' no company, and whose comma-separated CHIAVIORDINE list contains the order key as a whole
    ''' element.
    ''' </summary>
    Public Function ControllaPresenzaLegameFattureAcconto(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal ChiaveOrdine As Integer) As stResult
        Try
            Dim SQLString As String = "SELECT COUNT(*) FROM dt_fatven_head WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND (STATO IS NULL OR STATO = '')"
            ' Wrapping the list in commas makes the first and last keys matchable and blocks
            ' partial matches. For example, CHIAVIORDINE "12,345,6" becomes ",12,345,6,": key 345
            ' matches "%,345,%", but key 34 does not.
            SQLString = SQLString & " AND CONCAT(',',CHIAVIORDINE,',') LIKE CONCAT('%,'," & ChiaveOrdine & ",',%')"
            Dim Cmd As OdbcCommand
            ' The command is built with or without the transaction so this works both standalone
            ' and inside a caller's open transaction.
            If DBDataTran Is Nothing Then
                Cmd = New OdbcCommand(SQLString, DBData)
            Else
                Cmd = New OdbcCommand(SQLString, DBData, DBDataTran)
            End If
            ' If Login.Azienda is Nothing, an empty string is bound, and only headers with a null
            ' or empty DITTA then qualify.
            Cmd.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))
            ' ExecuteScalar returns an Object that is compared late-bound; any count of 1 or more
            ' yields Vero.
            If Cmd.ExecuteScalar > 0 Then Return stResult.Vero
            Return stResult.Falso
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return stResult.Errore
        End Try
    End Function
#End Region

#Region " Struttura parte progressiva righe spedibili sospese "
    ''' <summary>
    ''' Maps the enumerator's current row to a RigaConfProgSosp by column name. The caller must
    ''' already have called MoveNext. Current is read late-bound, so each item must be indexable by
    ''' column name. A missing column, or a value that cannot be converted to the field's type, is
    ''' logged and makes the function return Nothing.
    ''' </summary>
    Private Function RiempiStrutturaRigaConfProgSosp(ByVal RigheDati As IEnumerator) As RigaConfProgSosp
        Dim Risultato As New RigaConfProgSosp
        Try
            Risultato.Chiave = RigheDati.Current("CHIAVE")
            Risultato.KDoc = RigheDati.Current("KDOC")
            Risultato.DataImport = RigheDati.Current("DATAIMPORT")
            Risultato.KOrdine = RigheDati.Current("KORDINE")
            Risultato.KRigaOrd = RigheDati.Current("KRIGAORD")
            Risultato.NumeroOrdine = RigheDati.Current("NUMEROORDINE")
            Risultato.DataOrdine = RigheDati.Current("DATAORDINE")
            Risultato.Intestatario = RigheDati.Current("INTESTATARIOORDINE")
            Risultato.CodiceArticolo = RigheDati.Current("CODICEARTICOLO")
            Risultato.NumRigaExcel = RigheDati.Current("NUMRIGAEXCEL")
            Risultato.ElementoSpedizione = RigheDati.Current("ELEMENTOSPEDIZIONE")
            Risultato.QtaConf = RigheDati.Current("QTACONF")
            Risultato.Esito = RigheDati.Current("ESITO")
            Risultato.KNewOrd = RigheDati.Current("KNEWORD")
            Risultato.CausaleNewOrd = RigheDati.Current("CAUSNEWORD")
            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens a connection of its own and reads the row without a transaction.
    ''' </summary>
    Public Function RecuperaRigaConfProgSosp(ByVal Chiave As Integer) As RigaConfProgSosp
        Dim DBDATA As New OdbcConnection
        Try
            DBDATA.ConnectionString = Login.DBAziendaString
            DBDATA.Open()
            Dim Result As RigaConfProgSosp
            Result = RecuperaRigaConfProgSosp(DBDATA, Nothing, Chiave)
            DBDATA.Close()
            Return Result
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBDATA.State <> ConnectionState.Closed Then DBDATA.Close()
        End Try
    End Function

    ''' <summary>
    ''' Reads on the caller's connection without a transaction.
    ''' </summary>
    Public Function RecuperaRigaConfProgSosp(ByRef DBdata As OdbcConnection, ByVal Chiave As Integer) As RigaConfProgSosp
        Try
            Dim result As RigaConfProgSosp
            result = RecuperaRigaConfProgSosp(DBdata, Nothing, Chiave)
            Return result
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads the tm_progordven row with the given CHIAVE, using only the first row returned. If no
    ''' row is found, the freshly created New RigaConfProgSosp is returned unfilled. Nothing is
    ''' returned when the query or the mapping fails.
    ''' </summary>
    Public Function RecuperaRigaConfProgSosp(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer) As RigaConfProgSosp
        Try
            Dim result As New RigaConfProgSosp
            Dim SQLString As String = "SELECT * FROM tm_progordven WHERE CHIAVE=" & Chiave
            Dim tmReader As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBdata, DBdataTran, SQLString, Nothing)
            ' Utility.GetIEnumerator returning Nothing is treated as a query failure rather than
            ' as an empty result.
            If tmReader Is Nothing Then Throw New Exception("er_GetIEnumerator_" & SQLString)
            If tmReader.MoveNext Then result = RiempiStrutturaRigaConfProgSosp(tmReader)
            Return result
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Standalone form: wraps the update in its own transaction, committing on success and rolling
    ''' back when the inner overload reports False.
    ''' </summary>
    Public Function ModificaKNewOrdSuRigaSosp(ByVal KOrdineOrigine As Integer, ByVal KDocImport As Integer, ByVal KNewOrd As Integer) As Boolean
        Dim DBDATA As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBDATA.ConnectionString = Login.DBAziendaString
            DBDATA.Open()
            DBDataTran = DBDATA.BeginTransaction
            If Not ModificaKNewOrdSuRigaSosp(DBDATA,
                                             DBDataTran,
                                             KOrdineOrigine,
                                             KDocImport,
                                             KNewOrd) Then Throw New Exception("er_ModificaKNewOrdSuRigaSosp_" & KOrdineOrigine & "_" & KDocImport & "_" & KNewOrd)
            DBDataTran.Commit()
            DBDATA.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            If DBDATA.State <> ConnectionState.Closed Then DBDATA.Close()
        End Try
    End Function

    ''' <summary>
    ''' Sets KNEWORD on every tm_progordven row that matches both KDOC and KORDINE, so one call can
    ''' update several rows. For example, KDocImport 10, KOrdineOrigine 5 and KNewOrd 77 give "...
    ''' KNEWORD=77 WHERE KDOC=10 AND KORDINE=5". The user and program stamps are bound through the
    ''' two ? markers, in order.
    ''' </summary>
    Public Function ModificaKNewOrdSuRigaSosp(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal KOrdineOrigine As Integer, ByVal KDocImport As Integer, ByVal KNewOrd As Integer) As Boolean
        Try

            Dim Cmd As OdbcCommand
            Dim SQLString As String = "UPDATE tm_progordven SET "

            SQLString = SQLString & " PWDATA=CURRENT_TIMESTAMP,"
            SQLString = SQLString & " PWUTENTE=?,"
            SQLString = SQLString & " PWPROGRAMMA=?,"
            SQLString = SQLString & " KNEWORD=" & KNewOrd
            SQLString = SQLString & " WHERE KDOC=" & KDocImport & " AND KORDINE=" & KOrdineOrigine

            Cmd = New OdbcCommand(SQLString, DBData, DBDataTran)
            Cmd.Parameters.AddWithValue("@PWUTENTE", If(Login.Utente, ""))
            Cmd.Parameters.AddWithValue("@PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))
            Dim RecordAggiornati As Integer = Cmd.ExecuteNonQuery
            ' Unlike the single-row queue update, any non-negative count is accepted, so zero
            ' matching rows still counts as success.
            If RecordAggiornati < 0 Then Throw New Exception("er_UpdateKNEWORD_KOrdineOld_" & KOrdineOrigine & "_" & KDocImport & "_" & KNewOrd)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
#End Region

End Class
