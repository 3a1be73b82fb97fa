' Copies the customer at the current row of DBRead into the destination database, adding extra
' AS400 fields read from ANCDA00F and GCBP200F and a bank code looked up in an_banche. The
' customer element is written first, then its document import rules, main address and financial
' parameters, an optional commercial note and, on request, alternative addresses; each of these
' writes goes through DBData with DBDataTran and uses the same customer code. DBAS400 and
' dbDataRead serve only the lookups. A failing step throws a coded message such as
' er_InserisciIndirizzo; the single handler logs it and returns False, so the caller sees only
' True or False.
Imports System.IO.StreamWriter
Imports TelnoVan.TelnoVan
Imports System.Xml.Serialization
Imports System.Data
Imports System.Data.Odbc
Imports System.Data.SqlClient
Imports TelnoVan
Imports TelnoVan.PWImportExport

Partial Public Class FunzioniMigrazioniDati

#Region "Torravex"


    ''' <summary>
    ''' Inserisce i clienti nel data su SqlServer
    ''' </summary>
    ''' <param name="DBData">Connessione su Data su SqlServer</param>
    ''' <param name="DBDataTran">Eventuale tansazione SqlServer</param>
    ''' <param name="DBRead">Datareader dal quale leggere i clienti da inserire</param>
    ''' <param name="HashNazioni">Hash per confrontare il riferimento nazione in AS400 con quello nel data</param>
    ''' <param name="ChiaveTask">Chiave del task da eseguire</param>
    ''' <param name="CodiceTask">Codice del task da eseguire</param>
    ''' <returns>Vero/Falso</returns>
    Private Function Torravex_ImportazioneClientiASPW_Inserisci(ByRef DBAS400 As OdbcConnection, ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByRef dbDataRead As OdbcConnection, ByRef DBRead As IDataReader, ByVal HashNazioni As Hashtable, ByVal ChiaveTask As Integer, ByVal CodiceTask As String, ByVal ImportIndirizziAlt As Boolean) As Boolean

        ' A single Try covers every step, so the first failed insert or lookup skips all the steps
        ' after it; writes already made in DBDataTran are not undone here.
        Try

            'Dichiarazioni
            Dim Anagrafiche As New FunzioniAnagrafiche(Login)
            Dim Elemento As New FunzioniElementi(Login)

            Dim Comando As OdbcCommand = Nothing
            Dim Sql As String = ""

            'Valorizzazioni elemento
            Dim VBCodiceElemento As String
            Dim VBTipoElemento As String

            'Valorizzazioni anagrafiche
            Dim VBCodiceLingua As String
            Dim VBCodiceNazione As Integer
            Dim VBCodiceValuta As String
            Dim VBCodiceAgente As String
            Dim VBCodiceCapoZona As String
            Dim VBCategoria As String

            'Valorizzazioni indirizzo
            Dim VBIndirizzo As String
            Dim VBPrefissoTelefonico As String
            Dim VBFax As String

            Dim Blocco As FunzioniElementi.BloccoMovimento
            Dim ImportoDebito As Decimal
            Dim ImportoCredito As Decimal
            Dim DescrizioneCausale As String
            Dim DescrizioneMovimento As String
            Dim NumeroDocumento As String
            Dim VBLiqProvv As FunzioniElementi.TipoLiquidazioniProvv

            Dim VBNumSottConto As String
            Dim VBCodiceContoSintetico As String
            Dim VBContoAcrediti As String

            ' 82 is the fallback nation code, used when the trimmed CDNAZ value is not a key of
            ' HashNazioni; a matching entry supplies its Codice instead.
            VBCodiceNazione = 82
            If HashNazioni.ContainsKey((DBRead("CDNAZ") & "").ToString.Trim) Then
                VBCodiceNazione = HashNazioni((DBRead("CDNAZ") & "").ToString.Trim).Codice
            End If
            'recupero la nazione leggendola dal  data
            Dim Nazione As FunzioniAnagrafiche.Nazione
            Nazione = Anagrafiche.RecuperaNazione(dbDataRead, VBCodiceNazione)

            ' A Codice of zero or less means the nation was not found, and the message carries the
            ' code tried, for example er_RecuperaNazione_82 for the fallback.
            If Nazione.Codice <= 0 Then
                Throw New Exception("er_RecuperaNazione_" & VBCodiceNazione)
            Else

                VBCodiceLingua = Nazione.CodiceLingua
            End If
            ' Appending "" turns a DBNull field into an empty string before trimming; every reader
            ' field below is read the same way.
            Dim VBCodiceClienteAZD As String = (DBRead("CDCLI") & "").trim
            ' The currency comes from Torravex_CalcolaValuta, which gets the trimmed CDVAL value
            ' and the read connection, with Nothing as the transaction.
            VBCodiceValuta = Torravex_CalcolaValuta(dbDataRead, Nothing, (DBRead("CDVAL") & "").ToString.Trim(), ChiaveTask, CodiceTask)
            VBCodiceAgente = (DBRead("CDAGE") & "").ToString.Trim()
            VBCodiceCapoZona = (DBRead("CDCPZ") & "").ToString.Trim()
            VBCategoria = (DBRead("CATFI") & "").ToString.Trim()


            ' These four values stay empty when ANCDA00F has no row for the customer.
            Dim VBTipoCliente As String = ""
            Dim VBPosizioneASIPS As String = ""
            Dim VBPEC As String = ""
            Dim VBUnitaLocale As String = ""


            ' ODBC parameters are positional, so the single ? is bound to the first added
            ' parameter whatever its name.
            Sql = "SELECT TIPCL,PEC,CODUN,POSAS FROM COMVIP_DAT.ANCDA00F WHERE CDCLI=?"
            Dim adapterAS400 As OdbcDataAdapter = New OdbcDataAdapter(Sql, DBAS400)
            adapterAS400.SelectCommand.Parameters.AddWithValue("CDCLI", VBCodiceClienteAZD)
            Dim recordsetAS400 As DataTable = New DataTable()
            adapterAS400.Fill(recordsetAS400)

            ' questa query la eseguo con ODBC, perché se uso SQL ho perdita sulle lettere accentate
            For Each row As DataRow In recordsetAS400.Rows
                ' When several rows match, the values of the last row are the ones kept.
                VBPosizioneASIPS = CStr(row("POSAS"))
                VBTipoCliente = CStr(row("TIPCL"))
                VBPEC = CStr(row("PEC"))
                VBUnitaLocale = CStr(row("CODUN"))
            Next

            'ELEMENTO

            VBCodiceElemento = VBCodiceClienteAZD
            VBTipoElemento = "CLIENTE"

            VBIndirizzo = ""
            VBPrefissoTelefonico = ""
            VBFax = ""


            ' CLIFA is passed in two positions, and the address, phone prefix and fax are passed
            ' empty because the address is inserted separately below; the import rules are
            ' inserted only after the element succeeds, for Login.Azienda and this customer code.
            If Not Elemento.InserisciElemento(DBData, DBDataTran, VBCodiceElemento, VBTipoElemento, VBCodiceElemento, (DBRead("CLIFA") & "").trim(), (DBRead("RASCL") & "").trim(), (DBRead("CPAIV") & "").trim(), (DBRead("CDFIS") & "").trim(), (DBRead("PEFIG") & "").trim(), VBCodiceLingua, VBCodiceNazione, (DBRead("CZONA") & "").trim(), VBCodiceValuta, VBTipoCliente, (DBRead("CLIFA") & "").trim(), VBCodiceCapoZona, VBCodiceAgente, VBCategoria, VBIndirizzo, VBPrefissoTelefonico, "", VBFax, (DBRead("ATA10") & "").trim(), "", "") Then
                Throw New Exception("er_InserisciElemento")
            Else

                If Not Elemento.InserisciRegoleImportazioneDoc(DBData, DBDataTran, Login.Azienda, VBCodiceClienteAZD, True, "") Then
                    Throw New Exception("er_InserisciRegoleImportazioneDoc")
                End If
            End If

            Dim Toponimo, CodiceCivico As String
            Toponimo = ""
            CodiceCivico = ""
            ' Toponimo and CodiceCivico start empty and are passed with INDCL to
            ' Torravex_CalcolaIndirizzoCivico; the values they hold afterwards become the street
            ' and house number of the main address.
            Torravex_CalcolaIndirizzoCivico((DBRead("INDCL") & "").ToString.Trim(), Toponimo, CodiceCivico, ChiaveTask, CodiceTask)

            ' InserisciIndirizzo returns a number, and a result of zero or less counts as failure.
            If Elemento.InserisciIndirizzo(DBData, DBDataTran, VBCodiceClienteAZD, "", Toponimo, CodiceCivico, (DBRead("LOCCL") & "").ToString.Trim(), (DBRead("PROCL") & "").ToString.Trim(), (DBRead("CAPCL") & "").ToString.Trim(), VBCodiceNazione, (DBRead("NTECL") & "").ToString.Trim(), "", "", "", "S", "", "", "", "", "", "", FunzioniElementi.PrenotazioneSpedizione.Nessuna, "") <= 0 Then
                Throw New Exception("er_InserisciIndirizzo")
            End If

            ' FCLFO='C' limits the IBAN lookup to customer rows; ExecuteScalar gives Nothing when
            ' no row matches, which the appended "" turns into an empty string.
            Sql = "SELECT CIBAN FROM ACG_DATV3.GCBP200F WHERE CLIFO=? AND FCLFO='C'"
            Comando = New OdbcCommand(Sql, DBAS400)
            Comando.Parameters.AddWithValue("CLIFO", VBCodiceClienteAZD)
            Dim VBIban As String
            VBIban = (Comando.ExecuteScalar() & "")

            ' With no stored IBAN the value is built from CBAAP, a space and CAGAP, so 01234 and
            ' 56789 give "01234 56789"; when both are empty the result is a single space.
            If If(VBIban, "").Trim() = "" Then
                VBIban = VBIban & (DBRead("CBAAP") & "").trim() & " " & (DBRead("CAGAP") & "").trim()
            End If

            Dim VBCodBancaAzion As String = ""
            ' The bank code is looked up only when both CAGAP and CBAAP are filled; a row matches
            ' when its DITTA is the login company or is null or empty, and no match leaves the
            ' code empty.
            If (DBRead("CAGAP") & "").trim() <> "" AndAlso (DBRead("CBAAP") & "").trim() <> "" Then
                Sql = "SELECT CODICE FROM an_banche WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND CAB=? AND ABI=?"
                Comando = New OdbcCommand(Sql, dbDataRead)
                Comando.Parameters.AddWithValue("DITTA", If(Login.Azienda, ""))
                Comando.Parameters.AddWithValue("CAB", CStr(DBRead("CAGAP") & ""))
                Comando.Parameters.AddWithValue("ABI", CStr(DBRead("CBAAP") & ""))
                VBCodBancaAzion = (Comando.ExecuteScalar() & "").ToString.Trim()
            End If


            'MOVIMENTO
            Dim CausaleOmaggio As Boolean = False
            ' This one Blocco, carrying no block, is passed for every block argument of
            ' InserisciParametroFinanziario below, and the amounts and descriptions that follow
            ' stay zero or empty.
            Blocco = New FunzioniElementi.BloccoMovimento(TelnoVan.TelnoVan.TipoBloccoMov.Nessuno, TelnoVan.TelnoVan.OrigineBlocco.ClienteDocumento)
            ImportoDebito = 0
            ImportoCredito = 0
            DescrizioneCausale = ""
            DescrizioneMovimento = ""
            NumeroDocumento = ""
            VBCodiceContoSintetico = DBRead("BLCON").ToString.Trim()
            ' The sub-account number is taken from CBAAP, the same field used above as ABI.
            VBNumSottConto = (DBRead("CBAAP") & "").ToString.Trim()
            ' A non-empty CDFOC is prefixed with F, so 123 becomes F123; an empty CDFOC leaves the
            ' value empty.
            VBContoAcrediti = If((DBRead("CDFOC") & "").ToString.Trim() <> "", "F" + (DBRead("CDFOC") & "").ToString.Trim(), "")
            VBLiqProvv = FunzioniElementi.TipoLiquidazioniProvv.Nessuno
            ' LQPRV P maps to Pagato and F to Fatturato; any other value, empty included, keeps
            ' Nessuno.
            If (DBRead("LQPRV") & "").ToString.Trim() = "P" Then
                VBLiqProvv = FunzioniElementi.TipoLiquidazioniProvv.Pagato
            Else
                If (DBRead("LQPRV") & "").ToString.Trim() = "F" Then
                    VBLiqProvv = FunzioniElementi.TipoLiquidazioniProvv.Fatturato
                End If
            End If
            Dim VBCentroDiCosto As String = (DBRead("CCOCL") & "").ToString.Trim()
            ' NumeroParametro and CodiceNote are passed with their starting values of 0 and empty.
            Dim NumeroParametro As Integer = 0
            Dim CodiceNote As String = ""
            'VALORIZZAZIONE PARAMETRI FINANZIARI
            If Not Elemento.InserisciParametroFinanziario(DBData, DBDataTran, VBTipoElemento, VBCodiceElemento, (DBRead("COPAG") & "").trim(), FunzioniModalitaPagamento.ModalitaCalcDataScad.DefModPag, (DBRead("MODSP") & "").trim(), (DBRead("MODCO") & "").trim(), (DBRead("CCDVT") & "").trim(), -1, VBIban, VBCodBancaAzion, (DBRead("CAESE") & "").trim(), (DBRead("CTSCO") & "").trim(), (DBRead("CDLIS") & "").trim(), "", "", (DBRead("PPCPZ") & "").trim(), False, (DBRead("PROVG") & "").trim(), False, 0, False, "", "", "", CausaleOmaggio, Blocco, Blocco, Blocco, Blocco, Blocco, Blocco, Blocco, Blocco, Blocco, Blocco, Blocco, Blocco, Blocco, Blocco, ImportoDebito, ImportoCredito, DescrizioneCausale, DescrizioneMovimento, NumeroDocumento, VBNumSottConto, FunzioniElementi.FattCentralizzata.NonCentralizzata, VBPosizioneASIPS, 0, VBContoAcrediti, NumeroParametro, VBLiqProvv, "", "", "", "", "", "", "", "", "", "", "", "", "", "", VBCentroDiCosto, False, False, FunzioniElementi.PaPr.SoggettoPrivato, VBUnitaLocale, VBPEC, "", "", 0, "", "", "", FunzioniElementi.CadenzaLiquidProvv.Nessuno, FunzioniElementi.EntitaLiquidazione.Nessuno, "", "", "", "", False, False, 0, FunzioniPegasoWeb.TipoSocietà.Nessuno, "", "", False, FunzioniContabilita.ModRilevRitenuta.Nessuno, CodiceNote, "", "", "", TelnoVan.TelnoVan.TipoRigaCicloAttivo.Nessuno, "", False, "", "", "", "", "", "", FunzioniAnagrafiche.Priorita.NonImpostata, "", False) > 0 Then
                ' Not applies to the whole comparison, so this throws when
                ' InserisciParametroFinanziario returns zero or less.
                Throw New Exception("er_InserisciParametroFinanziario")
            End If


            'INSERISCO NOTE
            If (DBRead("CNOTE") & "").trim() <> "" Then
                ' The note is added only for a non-empty CNOTE, as a commercial note with the
                ' fixed key ALLESTIMENTOVENDITA; as above, a result of zero or less throws, naming
                ' the customer code.
                If Not Elemento.InserisciNota(DBData, DBDataTran, VBCodiceClienteAZD, (DBRead("CNOTE") & "").trim(), "ALLESTIMENTOVENDITA", False, "", 0, Nothing, FunzioniCommenti.TipoNota.Commerciale) > 0 Then
                    Throw New Exception("er_InserisciNota_" & VBCodiceClienteAZD)
                End If
            End If


            'IMPORT INDIRIZZI ALTERNTIVI
            If ImportIndirizziAlt = True Then

                ' The alternative address step runs only when ImportIndirizziAlt is True; the
                ' Annulla call runs before the Aggiorna call, both get the same AS400 connection,
                ' transaction and nation hash, and either failing throws with the customer code.
                If Not Torravex_ImportazioneClientiASPW_AnnullaIndirizziAlternativi(DBAS400, DBData, DBDataTran, HashNazioni, VBCodiceClienteAZD, ChiaveTask, CodiceTask) Then
                    Throw New Exception("er_Torravex_ImportazioneClientiASPW_AnnullaIndirizziAlternativi_" & VBCodiceClienteAZD)
                End If

                If Not Torravex_ImportazioneClientiASPW_AggiornaIndirizziAlternativi(DBAS400, DBData, DBDataTran, HashNazioni, VBCodiceClienteAZD, ChiaveTask, CodiceTask) Then
                    Throw New Exception("er_Torravex_ImportazioneClientiASPW_AggiornaIndirizziAlternativi_" & VBCodiceClienteAZD)
                End If
            End If


            ' True is reached only after every insert above has succeeded.
            Return True

        Catch ex As Exception
            ' The exception is logged under CodiceTask and printed but not rethrown; when
            ' ChiaveTask is 0 the run then waits for console input before returning False.
            Utility.LogRecord(ex, CodiceTask)
            Console.WriteLine(ex.Message)
            If ChiaveTask = 0 Then Console.ReadLine()
            Return False
        End Try

    End Function


#End Region


End Class
