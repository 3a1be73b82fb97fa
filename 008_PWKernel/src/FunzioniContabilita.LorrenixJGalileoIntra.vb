' Transfers a sales invoice's intra-EU data into the NIINT00F header table and NIINT01F row table
' of an accounting library, which is reached over a second ODBC connection. Three overloads share
' one name. The first opens its own connections from the login strings. The second takes
' connections the caller owns and handles only the two transactions. Both hand off to the third,
' which does the work inside the transactions it is given. It checks the holder, payment mode and
' causal, deletes any earlier transfer of the same document, then writes one header and one row
' per customs tariff line through the two private insert helpers. A separate private function
' checks a supplier invoice's causal setup and returns the problems as HTML text.
Imports System.Configuration.ConfigurationManager
Imports TelnoVan.TelnoVan
Imports System.Data.SqlClient
Imports PWKernel.FunzioniElementi
Imports PWKernel.FunzioniProdotti
Imports PWKernel.FunzioniAnagrafiche
Imports PWKernel.FunzioniFattureVendita

Partial Public Class FunzioniContabilita

#Region "Lorrenix_Jgalileo"
    ''' <summary>
    ''' Self-contained entry point. It builds three connections: two from Login.DBAziendaString and
    ''' one from Login.DBAzienda2String. It starts a transaction on the writable source connection
    ''' and one on the destination, then calls the core overload with DBData as the read connection.
    ''' It returns True only after both commits succeed.
    ''' </summary>
    Public Function Lorrenix_JGalileo_Transf_INTRA(ByVal TestataFattura As FunzioniFattureVendita.TestataFatturaVendita,
                                               ByVal HashCausaliVendita As Dictionary(Of String, CausaleVendita),
                                               ByVal HashAssoggettamentoFiscale As SortedList,
                                               ByVal hashNazioni As SortedList,
                                               ByVal LibreriaContabilita As String,
                                               ByVal objIntestatario As AnagraficaElementi,
                                               ByVal AggiornaTestata As Boolean) As Boolean

        Dim DBData As New Odbc.OdbcConnection
        Dim DBDataTrans As New Odbc.OdbcConnection()
        Dim DBDest As New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing
        Dim DBDestTran As Odbc.OdbcTransaction = Nothing

        Try

            ' Two connections point at the same company database. DBDataTrans carries the
            ' transaction for writes, while DBData is passed down separately as the read
            ' connection, so work done on it is not enlisted in DBDataTran.
            DBData.ConnectionString = Login.DBAziendaString
            DBDataTrans.ConnectionString = Login.DBAziendaString
            DBDest.ConnectionString = Login.DBAzienda2String

            DBDataTrans.Open()
            DBDest.Open()

            DBDataTran = DBDataTrans.BeginTransaction()
            DBDestTran = DBDest.BeginTransaction()

            Dim Ritorno As Boolean = Lorrenix_JGalileo_Transf_INTRA(DBDataTrans, DBDataTran, DBDest, DBDestTran, DBData,
                                                                TestataFattura, HashCausaliVendita,
                                                                HashAssoggettamentoFiscale, hashNazioni, LibreriaContabilita, objIntestatario, AggiornaTestata)

            ' A False result from the core overload is turned into an exception so that the Catch
            ' block below rolls back both transactions; the invoice key in the message identifies
            ' the failing document.
            If Not Ritorno Then Throw New Exception("er_Lorrenix_JGalileo_Transf_INTRA_" & TestataFattura.Chiave)

            DBDataTran.Commit()
            ' Clearing DBDataTran after its commit keeps the Catch block from rolling back a
            ' transaction that is already committed. If the destination commit then fails, only
            ' the destination side is rolled back.
            DBDataTran = Nothing
            DBDestTran.Commit()

            DBDataTrans.Close()
            DBDest.Close()
            DBData.Close()

            Return Ritorno
        Catch ex As Exception
            ' A failure is logged against the current user and reported as False; nothing is
            ' rethrown to the caller.
            Utility.LogRecord(ex, Login.Utente)
            If Not DBDataTran Is Nothing Then
                DBDataTran.Rollback()
            End If
            If Not DBDestTran Is Nothing Then
                DBDestTran.Rollback()
            End If
            Return False
        Finally
            ' The Finally block closes any connection still open, which covers the failure paths
            ' where the explicit Close calls above were skipped.
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
            If DBDataTrans.State <> ConnectionState.Closed Then
                DBDataTrans.Close()
            End If
            If DBDest.State <> ConnectionState.Closed Then
                DBDest.Close()
            End If
        End Try
    End Function
#End Region


    ''' <summary>
    ''' Overload for callers that own the connections. It opens and closes nothing, and only begins,
    ''' commits or rolls back the transactions on DBdata and DBDest around the core call. Both of
    ''' those connections must already be open when it is called.
    ''' </summary>
    Public Function Lorrenix_JGalileo_Transf_INTRA(ByRef DBdata As Odbc.OdbcConnection,
                                               ByRef DBDest As Odbc.OdbcConnection,
                                               ByRef DBdataRead As Odbc.OdbcConnection,
                                               ByVal TestataFattura As FunzioniFattureVendita.TestataFatturaVendita,
                                               ByVal HashCausaliVendita As Dictionary(Of String, CausaleVendita),
                                               ByVal HashAssoggettamentoFiscale As SortedList,
                                               ByVal hashNazioni As SortedList,
                                               ByVal LibreriaContabilita As String,
                                               ByVal objIntestatario As AnagraficaElementi,
                                               ByVal AggiornaTestata As Boolean) As Boolean

        Dim DBdataTran As Odbc.OdbcTransaction = Nothing
        Dim DBDestTran As Odbc.OdbcTransaction = Nothing


        Try

            DBdataTran = DBdata.BeginTransaction()
            DBDestTran = DBDest.BeginTransaction()

            Dim Ritorno As Boolean = Lorrenix_JGalileo_Transf_INTRA(DBdata, DBdataTran, DBDest, DBDestTran, DBdataRead,
                                                                TestataFattura, HashCausaliVendita,
                                                                HashAssoggettamentoFiscale, hashNazioni, LibreriaContabilita, objIntestatario, AggiornaTestata)

            If Not Ritorno Then Throw New Exception("er_Lorrenix_JGalileo_Transf_INTRA_" & TestataFattura.Chiave)

            DBdataTran.Commit()
            DBdataTran = Nothing
            DBDestTran.Commit()

            Return Ritorno
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If Not DBdataTran Is Nothing Then
                DBdataTran.Rollback()
            End If
            If Not DBDestTran Is Nothing Then
                DBDestTran.Rollback()
            End If
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Core overload: all reads and writes run inside the transactions handed in, and it neither
    ''' commits nor rolls back itself. It logs any failure and returns False, leaving the
    ''' transaction outcome to the caller. Writes on the source database use DBdata with DBdataTran,
    ''' master-data lookups such as holder and payment mode use DBdataRead, and all intra table
    ''' changes go through DBDest with DBDestTran.
    ''' </summary>
    Public Function Lorrenix_JGalileo_Transf_INTRA(ByRef DBdata As Odbc.OdbcConnection,
                                               ByRef DBdataTran As Odbc.OdbcTransaction,
                                               ByRef DBDest As Odbc.OdbcConnection,
                                               ByRef DBDestTran As Odbc.OdbcTransaction,
                                               ByRef DBdataRead As Odbc.OdbcConnection,
                                               ByVal TestataFattura As FunzioniFattureVendita.TestataFatturaVendita,
                                               ByVal HashCausaliVendita As Dictionary(Of String, CausaleVendita),
                                               ByVal HashAssoggettamentoFiscale As SortedList,
                                               ByVal hashNazioni As SortedList,
                                               ByVal LibreriaContabilita As String,
                                               ByVal objIntestatario As AnagraficaElementi,
                                               ByVal AggiornaTestata As Boolean) As Boolean
        Try


            Dim objFattVend As New FunzioniFattureVendita(Login)
            Dim objModPag As New FunzioniModalitaPagamento(Login)
            Dim objElementi As New FunzioniElementi(Login)
            Dim objProdotti As New FunzioniProdotti(Login)
            Dim objDDTVen As New FunzioniDDTVendita(Login)
            Dim objOrdVen As New FunzioniOrdiniVendita(Login)
            Dim objFunzioniPw As New FunzioniPegasoWeb(Login)
            Dim Comando As Odbc.OdbcCommand = Nothing


            ' When requested, the invoice header is updated on the source database before any
            ' intra data is written. The non-resident flag passed down is the negation of
            ' EseguitoSuddCoan, and a failure there aborts the whole transfer.
            If AggiornaTestata Then
                Dim NONResidente As Boolean = Not TestataFattura.EseguitoSuddCoan
                If Not objFattVend.AggiornaTestataFatturaVendita(DBdata, DBdataTran, DBdataRead, TestataFattura.Chiave, False, "transfercontabilita", True, False, False,
                                                               NONResidente) Then
                    Throw New Exception("er_AggiornaTestataFatturaVendita_" & TestataFattura.Chiave)
                End If
            End If

            ' Year and month are cut out of the text form of DataFattura, so both depend on that
            ' text's layout. The year is its first four characters, and MeseFatturaINT is the
            ' single character at index 3.
            Dim MeseFatturaINT As Integer = TestataFattura.DataFattura.ToString.Substring(3, 1)
            Dim AnnoFattura As Integer = TestataFattura.DataFattura.ToString.Substring(0, 4)

            ' The holder is loaded from IntestatarioOriginale without addresses; an empty code
            ' means no record was found, and the transfer stops.
            Dim objIntestatarioAziendale As AnagraficaElementi = objElementi.PrelevaAnagraficaElementi(DBdataRead, TestataFattura.IntestatarioOriginale, ModalitaRecuperoindirizzi.NonRecuperare, False, True, False, False, False)
            If If(objIntestatarioAziendale.Codice, "").Trim = "" Then Throw New Exception("er_PrelevaAnagraficaElementi_" & TestataFattura.IntestatarioOriginale)
            ' The company nation must be configured because it drives the local/foreign test below
            ' and the lookup of the company's own Nazione in hashNazioni.
            If Login.NazioneAzienda = "" Then Throw New Exception("IMPOSTA login.NAZIONE!")
            Dim LocaleEstero As LocaEst = LocaEst.Nessuno
            ' LocaleEstero is Locale when the holder's trimmed nation equals the company nation
            ' and Estero otherwise.
            If If(CStr(objIntestatarioAziendale.Nazione), "").Trim = Login.NazioneAzienda Then
                LocaleEstero = LocaEst.Locale
            Else
                LocaleEstero = LocaEst.Estero
            End If
            'Modifica in base al tipo soggetto associo il conto cliente o conto fornitore per permettere azzeramento dei pagamenti
            Dim objPfin As FunzioniElementi.ParametriFinanziari
            objPfin = objIntestatarioAziendale.AttributiFinanziari
            ' The holder's financial parameters must carry a code; an empty one is treated as
            ' missing financial data and raises an error naming the holder.
            If If(CStr(objPfin.Codice), "").Trim = "" Then Throw New Exception("er_PrelevaPfin_" & objIntestatarioAziendale.Codice)

            Dim ContoAS As String = ""
            ' ContoAS comes from the standard account in the financial parameters when one is set.
            If If(objPfin.ContoStandard, "").Trim <> "" Then
                ContoAS = objPfin.ContoStandard
            Else
                ' Without a standard account, the GARROREL company inserts an "L" after the first
                ' character of a customer code, so "C1234" becomes "CL1234", and leaves other
                ' holder types with an empty account. Every other company uses the original holder
                ' code unchanged.
                Select Case Login.Azienda
                    Case "GARROREL" 'Personalizzazione code cliente per le Ltot
                        If objIntestatarioAziendale.Tipo = "CLIENTE" Then
                            ContoAS = objIntestatarioAziendale.Codice.Substring(0, 1) & "L" & objIntestatarioAziendale.Codice.Substring(1, objIntestatarioAziendale.Codice.Length - 1)
                        End If
                        Exit Select
                    Case Else
                        ContoAS = TestataFattura.IntestatarioOriginale
                End Select
            End If

            Dim ObjModalitaPagamento As FunzioniModalitaPagamento.ModalitaPagamento = objModPag.RecuperaModalitaPagamento(DBdataRead, TestataFattura.ModalitaPagamento, False)
            ' The payment mode must resolve to a non-empty code; otherwise the error names the
            ' invoice's payment mode code.
            If If(ObjModalitaPagamento.Codice, "").Trim = "" Then Throw New Exception("er_ModalitaPagamento_" & TestataFattura.ModalitaPagamento)

            Dim objCausaleV As New CausaleVendita
            ' The causal must be present in the caller's dictionary and must carry a code; either
            ' miss raises the same error naming the causal.
            If HashCausaliVendita.ContainsKey(TestataFattura.Causale) Then
                objCausaleV = HashCausaliVendita(TestataFattura.Causale)
                If If(objCausaleV.Codice, "").Trim = "" Then Throw New Exception("er_CausaleV_" & TestataFattura.Causale)
            Else
                Throw New Exception("er_CausaleV_" & TestataFattura.Causale)
            End If

            Dim hasAliquoteIVA As New Hashtable

            Dim hashCodifiche As New Hashtable
            Dim hashScontiDescr As New Hashtable
            ' The company's own Nazione entry supplies the two-letter prefix used as origin
            ' country in both the header and the rows.
            Dim objNazAz As Nazione = hashNazioni(Login.NazioneAzienda)
            Dim ImpostoINTotaleFattura As Decimal = 0
            Dim ImponibileTotaleFattura As Decimal = 0
            Dim VaTotale As Decimal = 0

            Dim RigheFattura As ArrayList = objFattVend.RecuperaRigheFatturaVendita(DBdata, DBdataTran, TestataFattura.Chiave, "",
                                                                                    False, FunzioniCommenti.ModalitaRestituzioneNota.Html, "", "")


            Dim NumeroRiga As Integer = 1

            'TRECIY  PER ITALIA'00'		
            'TRORGY  PER ITALIA'C'
            'IDOCUY  PER ITALIA'M'
            'CBLOCY  PER ITALIA’N'
            'ISTATY  PER ITALIA’E’

            Dim TipoDoc As String = "00"
            Dim TipoElenco As String = "C"
            Dim OrigineDocumento As String = "M"
            Dim StatoBlocco As String = "E"
            Dim NaturaTrasz As Integer = 1
            Dim ModoTrasp As Integer = 3   'Mezzi pesanti
            Dim Cdpaes As String = ""
            ' Sales invoices map to document type "04", and credit and debit notes both map to
            ' "05". Any other causal type keeps "00", and the next line then aborts the transfer.
            Select Case objCausaleV.TipoCausale
                Case TipoCausaleVendita.Vendita
                    TipoDoc = "04"
                Case TipoCausaleVendita.NotaAccredito
                    TipoDoc = "05"
                Case TipoCausaleVendita.NotaDebito
                    TipoDoc = "05"
            End Select
            If TipoDoc = "00" Then Throw New Exception("er_TipoDoc_" & objCausaleV.TipoCausale)
            Dim SQL As String = ""


            ' Rows already stored for the same document type, year and invoice number are deleted
            ' from both tables before inserting, so running the transfer again replaces the intra
            ' data instead of duplicating it. The deletes run before the EU check below, so a
            ' holder who does not qualify ends up with no intra rows for the document. The library
            ' name is concatenated into the SQL text, while the key values are bound as
            ' parameters.
            SQL = "DELETE FROM " & LibreriaContabilita & ".NIINT00F WHERE TPDOCY = ? AND ANNOCY = ? AND NRDOCY = ?"
            Comando = New Odbc.OdbcCommand(SQL, DBDest, DBDestTran)
            Comando.Parameters.AddWithValue("@TPDOCY", TipoDoc)
            Comando.Parameters.AddWithValue("@ANNOCY", AnnoFattura)
            Comando.Parameters.AddWithValue("@NRDOCY", CStr(TestataFattura.NumeroFattura))
            Comando.ExecuteNonQuery()

            SQL = "DELETE FROM " & LibreriaContabilita & ".NIINT01F WHERE TPDOCY = ? AND ANNOCY = ? AND NRDOCY = ?"
            Comando = New Odbc.OdbcCommand(SQL, DBDest, DBDestTran)
            Comando.Parameters.AddWithValue("@TPDOCY", TipoDoc)
            Comando.Parameters.AddWithValue("@ANNOCY", AnnoFattura)
            Comando.Parameters.AddWithValue("@NRDOCY", CStr(TestataFattura.NumeroFattura))
            Comando.ExecuteNonQuery()


            ' The caller's objIntestatario, not the holder loaded above, decides the destination
            ' nation; its trimmed nation code must exist in hashNazioni.
            If hashNazioni.ContainsKey(If(CStr(objIntestatario.Nazione), "").Trim) = False Then Throw New Exception("er_hashNazioni_" & objIntestatario.Nazione)

            Dim NazioneIntestatario As Nazione = hashNazioni(If(CStr(objIntestatario.Nazione), "").Trim)


            ' Intra data is written only for a holder in an EU nation other than the company's
            ' own. Domestic and non-EU holders fall through to return True with only the deletes
            ' done.
            If NazioneIntestatario.UE AndAlso NazioneIntestatario.Codice <> Login.NazioneAzienda Then

                ' When the company nation equals 82, Cdpaes becomes "BG"; otherwise it stays
                ' empty. Either way it is passed to both helpers as the company province.
                If Login.NazioneAzienda = 82 Then
                    Cdpaes = "BG"
                End If

                ' The header is written with row number 0 and the invoice's ContoCliente as
                ' account. StatoBlocco is passed into the delivery-terms parameter and Cdpaes into
                ' the province parameter.
                If Not Lorrenix_JGalileo_NIINT_Testata_insert(DBDest, DBDestTran, LibreriaContabilita, 0,
                                                          TestataFattura, TipoDoc, AnnoFattura, TipoElenco,
                                                          OrigineDocumento, TestataFattura.ContoCliente, objIntestatario,
                                                          NazioneIntestatario.PrefissoNazione2, objNazAz.PrefissoNazione2, NaturaTrasz, StatoBlocco, ModoTrasp, Cdpaes) Then
                    Throw New Exception("er_Lorrenix_JGalileo_NIINT_Testata_insert_" & TestataFattura.NumeroFattura)
                End If

                ' The customs tariff lines of the invoice are read from the source database
                ' through its transaction.
                Dim ListaTariffeDoganali As ArrayList = objFattVend.RecuperaRigheTariffaDaKFattura(DBdata, DBdataTran, TestataFattura.Chiave)

                Dim objTarDoganale As New FunzioniAnagrafiche.TariffaDoganale

                ' A missing or empty tariff list leaves only the header written, which still
                ' counts as success.
                If ListaTariffeDoganali IsNot Nothing AndAlso ListaTariffeDoganali.Count > 0 Then
                    For Each objTF As FunzioniFattureVendita.TariffaDoganaleFtve In ListaTariffeDoganali

                        ' Each tariff code must exist in the customs tariff register. Rows are
                        ' numbered from 1 upward in list order, following the header's 0.
                        objTarDoganale = FunzioniAnagrafiche.RecuperaTariffaDoganaleDaCodice(DBdata, DBdataTran, objTF.CodiceTariffa)
                        If If(objTarDoganale.Codice, "").Trim = "" Then Throw New Exception("er_RecuperaTariffaDoganaleDaCodice_" & objTF.CodiceTariffa)
                        If Not Lorrenix_JGalileo_NIINT_Righe_insert(DBDest, DBDestTran, LibreriaContabilita, NumeroRiga,
                                                                TestataFattura, MeseFatturaINT, objTF, objTarDoganale,
                                                                TipoDoc, AnnoFattura, Cdpaes, objNazAz.PrefissoNazione2) Then
                            Throw New Exception("er_Lorrenix_JGalileo_NIINT_Righe_insert_ " & objTF.CodiceTariffa)
                        End If
                        NumeroRiga = NumeroRiga + 1
                    Next

                End If

            End If

            Return True
        Catch ex As Exception
            ' Errors are logged under a fixed tag; returning False lets the calling overload raise
            ' its own error and roll back.
            Utility.LogRecord(ex, "Lorrenix_JGalileo")
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Writes the single NIINT00F header of a document. ODBC binds '?' markers by position, so the
    ''' names given to AddWithValue are only labels. The order of the calls must follow the column
    ''' list exactly: 20 markers after the literal DT01IY value.
    ''' </summary>
    Private Function Lorrenix_JGalileo_NIINT_Testata_insert(ByRef DBDest As Odbc.OdbcConnection,
                                                        ByRef DBDestTran As Odbc.OdbcTransaction,
                                                        ByVal LibreriaContabilita As String,
                                                        ByVal NumeroRiga As Integer,
                                                        ByVal objFattura As TestataFatturaVendita,
                                                        ByVal TipoDoc As String,
                                                        ByVal AnnoDocumento As Integer,
                                                        ByVal TipoElenco As String,
                                                        ByVal OrigineDocumento As String,
                                                        ByVal ContoAS As String,
                                                        ByVal ObjIntestatario As AnagraficaElementi, 'porta con se codice e Ragione Sociale  ed il codice ISO della nazione 
                                                        ByVal ISONazCliente As String,
                                                        ByVal ISONazAzienda As String, 'codice ISO della nazione origine del documento
                                                        ByVal NaturaTranzazione As Integer,
                                                        ByVal CondizioniConsegna As String,
                                                        ByVal ModoTrasporto As Integer,
                                                        ByVal ProvinciaAzienda As String) As Boolean
        Dim SQL As String = ""

        Try

            SQL = "INSERT INTO "
            ' An empty library name leaves the table name unqualified.
            If LibreriaContabilita <> "" Then
                SQL = SQL & LibreriaContabilita & "."
            End If
            SQL = SQL & "NIINT00F (DT01IY,TPDOCY,ANNOCY,NRDOCY,NRRIGY,"
            SQL = SQL & "TRECIY,TRORGY,IDOCUY,DRDOCY,DDOCUY,CLIFOY,CDISOY,CDIVAY,"
            SQL = SQL & "CDNTRY,CDREGY,CDTRAY,CISODY,CISOOY,CPROVY,DTFATY,NRFATY) VALUES"
            ' DT01IY receives the current date as an eight-digit year-month-day number written
            ' straight into the SQL text rather than bound.
            SQL = SQL & "(" & Date.Now().ToString("yyyyMMdd") & ","
            SQL = SQL & "?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?)"

            Dim comando As Odbc.OdbcCommand = New Odbc.OdbcCommand(SQL, DBDest, DBDestTran)
            comando.Parameters.AddWithValue("@TPDOCY", TipoDoc)
            comando.Parameters.AddWithValue("@ANNOCY", AnnoDocumento)
            comando.Parameters.AddWithValue("@NRDOCY", objFattura.NumeroFattura)
            comando.Parameters.AddWithValue("@NRRIGY", NumeroRiga)
            comando.Parameters.AddWithValue("@TRECIY", TipoElenco)
            comando.Parameters.AddWithValue("@TRORGY", OrigineDocumento)
            ' IDOCUY and NRFATY both receive the invoice number, and DRDOCY, DDOCUY and DTFATY all
            ' receive the invoice date.
            comando.Parameters.AddWithValue("@IDOCUY", objFattura.NumeroFattura)
            comando.Parameters.AddWithValue("@DRDOCY", objFattura.DataFattura)
            comando.Parameters.AddWithValue("@DDOCUY", objFattura.DataFattura)
            comando.Parameters.AddWithValue("@CLIFOY", ContoAS)
            comando.Parameters.AddWithValue("@CDISOY", ISONazCliente)
            ' The VAT number is stored without its country prefix because every occurrence of the
            ' client ISO code is removed. For example, "DE123456789" with ISO "DE" becomes
            ' "123456789".
            comando.Parameters.AddWithValue("@CDIVAY", ObjIntestatario.PartitaIVA.Replace(ISONazCliente, ""))
            comando.Parameters.AddWithValue("@CDNTRY", NaturaTranzazione)
            comando.Parameters.AddWithValue("@CDREGY", CondizioniConsegna)
            comando.Parameters.AddWithValue("@CDTRAY", ModoTrasporto)
            comando.Parameters.AddWithValue("@CISODY", ISONazCliente)
            comando.Parameters.AddWithValue("@CISOOY", ISONazAzienda)
            comando.Parameters.AddWithValue("@CPROVY", ProvinciaAzienda)
            comando.Parameters.AddWithValue("@DTFATY", objFattura.DataFattura)
            comando.Parameters.AddWithValue("@NRFATY", objFattura.NumeroFattura)
            comando.ExecuteNonQuery()
            Return True
        Catch ex As Exception
            ' Both the exception and the SQL text are logged, and False is returned so the caller
            ' raises its own error.
            Utility.LogRecord(ex, "Lorrenix_JGalileo")
            Utility.LogRecord("Lorrenix_JGalileo_NIINT_Testata_insert", SQL, LogLevel.NoDebug, "Lorrenix_JGalileo")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes one NIINT01F row for a customs tariff line. DT01IY and DTMNIY both receive the
    ''' current date as literals, and the value list is built so that the number of '?' markers
    ''' matches the parameters added below.
    ''' </summary>
    Private Function Lorrenix_JGalileo_NIINT_Righe_insert(ByRef DBDest As Odbc.OdbcConnection,
                                                        ByRef DBDestTran As Odbc.OdbcTransaction,
                                                        ByVal LibreriaContabilita As String,
                                                        ByVal NumeroRiga As Integer,
                                                        ByVal objFattura As TestataFatturaVendita,
                                                        ByVal AnnoOperazione As Integer,
                                                        ByVal TariffaDoganale As TariffaDoganaleFtve,
                                                        ByVal ObjTariffa As TariffaDoganale,
                                                        ByVal TipoDocumento As String,
                                                        ByVal AnnoDocumento As Integer,
                                                        ByVal ProvinciaAzienda As String,
                                                        ByVal ISONazAzienda As String) As Boolean
        Dim SQL As String = ""
        Try

            SQL = "INSERT INTO "
            If LibreriaContabilita <> "" Then
                SQL = SQL & LibreriaContabilita & "."
            End If
            SQL = SQL & "NIINT01F (DT01IY,DTMNIY,TPDOCY,ANNOCY,NRDOCY,NRRIGY,"
            SQL = SQL & "IDOCUY,CDPARY,DSPARY,CDNCMY,ALOPEY,"
            SQL = SQL & "AVOPEY, MKOPEY,MSOPEY,CISOOY,CPROVY) VALUES"
            SQL = SQL & "(" & Date.Now().ToString("yyyyMMdd") & ","
            SQL = SQL & Date.Now().ToString("yyyyMMdd") & ","
            SQL = SQL & "?,?,?,?,?,?,?,?,?,?,?,"
            ' MSOPEY is bound only when the tariff requires a supplementary unit. Otherwise a
            ' literal 0 is written and no parameter is added, so the markers stay aligned: 14
            ' markers with 14 parameters in one case, 13 with 13 in the other.
            If ObjTariffa.ObbligoUmSupp Then
                SQL = SQL & "?,"
            Else
                SQL = SQL & "0,"
            End If
            SQL = SQL & "?,?)"

            Dim DescrizioneTariffa As String
            ' Descriptions are capped at 40 characters. A 45-character text keeps its first 40
            ' characters, minus trailing spaces, while shorter texts pass unchanged and untrimmed.
            If ObjTariffa.Descrizione.Length > 40 Then
                DescrizioneTariffa = ObjTariffa.Descrizione.Substring(0, 40).Trim
            Else
                DescrizioneTariffa = ObjTariffa.Descrizione
            End If

            Dim comando As Odbc.OdbcCommand = New Odbc.OdbcCommand(SQL, DBDest, DBDestTran)
            comando.Parameters.AddWithValue("@TPDOCY", TipoDocumento)
            comando.Parameters.AddWithValue("@ANNOCY", AnnoDocumento)
            comando.Parameters.AddWithValue("@NRDOCY", objFattura.NumeroFattura)
            comando.Parameters.AddWithValue("@NRRIGY", NumeroRiga)
            comando.Parameters.AddWithValue("@IDOCUY", objFattura.NumeroFattura)
            ' The tariff code fills both CDPARY and CDNCMY.
            comando.Parameters.AddWithValue("@CDPARY", ObjTariffa.Codice)
            comando.Parameters.AddWithValue("@DSPARY", DescrizioneTariffa)
            comando.Parameters.AddWithValue("@CDNCMY", ObjTariffa.Codice)
            ' Amounts are rounded to 6 decimals, and net weight and quantity to 4, with midpoints
            ' rounded away from zero. For example, a weight of 2.00005 is sent as 2.0001.
            comando.Parameters.AddWithValue("@ALOPEY", Math.Round(TariffaDoganale.VaTot, 6, MidpointRounding.AwayFromZero))
            comando.Parameters.AddWithValue("@AVOPEY", Math.Round(TariffaDoganale.VaTotVA, 6, MidpointRounding.AwayFromZero))
            comando.Parameters.AddWithValue("@MKOPEY", Math.Round(TariffaDoganale.PesoNetto, 4, MidpointRounding.AwayFromZero))
            If ObjTariffa.ObbligoUmSupp Then
                comando.Parameters.AddWithValue("@MSOPEY", Math.Round(TariffaDoganale.Qta, 4, MidpointRounding.AwayFromZero))
            End If
            comando.Parameters.AddWithValue("@CISOOY", ISONazAzienda)
            comando.Parameters.AddWithValue("@CPROVY", ProvinciaAzienda)
            comando.ExecuteNonQuery()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, "Lorrenix_JGalileo")
            Utility.LogRecord("Lorrenix_JGalileo_NIINT_Righe_insert", SQL, LogLevel.NoDebug, "Lorrenix_JGalileo")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Checks a supplier invoice's causal setup and returns the problems as text. An empty string
    ''' means nothing to report, and a "&lt;BR&gt;"-prefixed message means the causal lacks a fiscal
    ''' causal. "Errore generico" covers any exception, including a missing invoice or causal.
    ''' </summary>
    Private Function Lorrenix_JGalileo_Transf_FTFO_CheckDati(ByRef DBdata As Odbc.OdbcConnection,
                                                         ByVal ChiaveFattura As Integer,
                                                         ByVal hashCausali As SortedList,
                                                         ByRef NumeroFattura As String) As String
        Try
            Dim Errore As String = ""
            Dim objFattureFornitore As New FunzioniFattureFornitore(Login)
            Dim objTestata As FunzioniFattureFornitore.TestataFatturaFornitore
            objTestata = objFattureFornitore.RecuperaTestataFatturaFornitore(DBdata, ChiaveFattura)
            ' A key of zero or less means the invoice header was not found.
            If objTestata.Chiave <= 0 Then
                Throw New Exception("er_TestataFattura_" & ChiaveFattura)
            End If
            If hashCausali.ContainsKey(objTestata.Causale) = False Then Throw New Exception("er_hashCausali_" & objTestata.Causale)
            Dim objCausaleV As FunzioniAnagrafiche.CausaleAcquisto = hashCausali(objTestata.Causale)

            If If(objCausaleV.Codice, "").Trim = "" Then Throw New Exception("er_objCausaleV_" & objTestata.Causale)
            If If(objCausaleV.CausaleFiscale, "") = "" Then
                ' The message carries the invoice number, the causal code and the causal
                ' description read from an_causaliacq. The leading "<BR>" lets several messages be
                ' joined into one HTML text.
                Errore = Errore & "<BR>" & "Causale fiscale su  " & objTestata.Numero & " non assegnata a causale " & objTestata.Causale & " - " & Utility.GetCodeValue(DBdata, "an_causaliacq", objTestata.Causale, "CODICE", "DESCRIZIONE", True, Nothing, "", -1)
            End If
            Return Errore

        Catch ex As Exception
            Utility.LogRecord(ex, "Lorrenix_JGalileo")
            Return "Errore generico"
        End Try
    End Function

End Class
