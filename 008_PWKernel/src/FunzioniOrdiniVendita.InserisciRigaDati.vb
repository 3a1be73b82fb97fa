' Inserts sales-order rows into dt_ordven_rows and their component lines into dt_ordven_rows_dis,
' and reads order rows back. To add a row, InserisciRigaOrdineVendita_Dati reads a default
' advance-days parameter, gets the shipping and supply dates from CalcolaDataSpedDataXAppr, and
' gets the row priority from CalcolaPrioritaDefaultRiga. It then runs one INSERT on the caller's
' connection and transaction and reads the new key back by session ID. Failures are logged through
' Utility.LogRecord and returned as -1, False, NonImpostata or Nothing instead of being thrown.
' The RecuperaRigheOrdineVendita overloads only supply a connection and pass Nothing as the
' transaction to the overload that takes one.
Imports System.Data.SqlClient
Imports TelnoVan.TelnoVan
Imports System.Data.Odbc
Imports System.IO
Imports System.Linq
Imports System.Web

Partial Public Class FunzioniOrdiniVendita

#Region "Metodi Privati"
    ''' <summary>
    ''' Writes one order row inside the caller's transaction (DBdata/DBdataTran), while DBdataRead
    ''' serves only the priority lookups. It returns the new row's CHIAVE, 0 if the key could not be
    ''' read back, or -1 on any failure, including an invalid license, a bad parameter value, an
    ''' unresolved priority or an insert that did not affect exactly one row.
    ''' </summary>
    Private Function InserisciRigaOrdineVendita_Dati(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef DBdataRead As OdbcConnection, ByVal ChiaveOrdine As String, ByVal NumeroOrdine As String, ByVal DataOrdine As Integer, ByVal CausaleVendita As String, ByVal Magazzino As String, ByVal Intestatario As String, ByVal ClienteFatturazione As String, ByVal Valuta As String, ByVal DataConsegnaRichiesta As Integer, ByVal DataConsegnaConfermata As Integer, ByVal TipoProdotto As String, ByVal TipoRiga As TelnoVan.TelnoVan.TipoRigaCicloAttivo, ByVal Prodotto As String, ByVal UnitaMisura As String, ByVal Quantita As Decimal, ByVal Prezzo As Decimal, ByVal Sconto1 As Decimal, ByVal Sconto2 As Decimal, ByVal Sconto3 As Decimal, ByVal Sconto4 As Decimal, ByVal Sconto5 As Decimal, ByVal Sconto6 As Decimal, ByVal Sconto7 As Decimal, ByVal Sconto8 As Decimal, ByVal Sconto9 As Decimal, ByVal ScontoNC As Decimal, ByVal Riferimenti As String, ByVal DataRiferimenti As Integer, ByVal ChiaveOfferta As Integer, ByVal ChiaveRigaOfferta As Integer, ByVal CodiceIva As String, ByVal UtenteProprietario As String, ByVal Capozona As String, ByVal ProvvigioneCapozona As Decimal, ByVal Agente As String, ByVal ProvvigioneAgente As Decimal, ByVal Negozio As String, ByVal ProvvigioneNegozio As Decimal, ByVal Promozione As Integer, ByVal DistintaBase As String, ByVal Coupon As Integer, ByVal Commessa As String, ByVal Omaggio As Boolean, ByVal DescProdotto As String,
                                                    ByVal Consorzio As String, ByVal Associazione As String, ByVal AreaManager As String, ByVal VaTot As Decimal, ByVal Cambio As Decimal, ByVal VaTotVA As Decimal, ByVal KKit As Integer, ByVal MegaCons As String, ByVal UMVendita As String, ByVal QuantitaVendita As Decimal, ByVal PrezzoVendita As Decimal, ByVal ProporzionaValoreSuFatt As Decimal, ByVal MegaAssociazione As String, ByVal PrezzoNettoListino As Decimal) As Integer
        'Inserisce una riga in un ordine di vendita
        Dim DBAzienda As OdbcConnection = New OdbcConnection(Login.DBString)
        Try
            ' The license exception is caught below like any other error, so the caller just gets
            ' -1.
            If Login.validLicense = False Then Throw New Exception("er_validLicense")
            Dim Stringa As String
            Dim DataSpedizione As Integer = 0
            Dim DataXAppr As Integer = 0
            Dim Numero As Integer

            'Apro il database
            DBAzienda.Open()

            Dim StrGiorni As String
            Dim GiorniAnticipoDefault As Integer = -1
            ' GIORNIANTICIPODEFAULT is read on a separate company connection (Login.DBString) that
            ' is opened only for this read. A blank value keeps -1, which tells the date
            ' calculation to skip the default. A non-numeric value makes Integer.Parse throw, and
            ' the method returns -1.
            StrGiorni = Utility.GetParameter(DBAzienda, "GIORNIANTICIPODEFAULT", "GESTIONE", "GestionePegasoWeb", True)
            If (StrGiorni & "").Trim <> "" Then
                GiorniAnticipoDefault = Integer.Parse((StrGiorni & "").Trim)
            End If
            ' Closed as soon as the parameter is read; the Finally block closes it only if an
            ' earlier exception left it open.
            DBAzienda.Close()
            'Trovo la datasped e DataXAppr
            CalcolaDataSpedDataXAppr(DBdata, DBdataTran, DataSpedizione, DataXAppr, DataConsegnaConfermata, DataConsegnaRichiesta, Intestatario, GiorniAnticipoDefault)

            'Preleva la priorità default della riga
            Dim PrioritaDefaultRiga As FunzioniAnagrafiche.Priorita = CalcolaPrioritaDefaultRiga(DBdataRead, Intestatario, ClienteFatturazione)
            ' NonImpostata comes back only when the priority lookup itself failed, since the
            ' fallback otherwise yields Normale; the row is then not inserted.
            If PrioritaDefaultRiga = FunzioniAnagrafiche.Priorita.NonImpostata Then Throw New Exception("er_CalcolaPrioritaDefaultRiga_KOrdine_" & ChiaveOrdine)

            'Compongo la Stringa
            Stringa = "INSERT INTO dt_ordven_rows (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,"
            Stringa += "CHIAVEORDINE,NUMEROORDINE,DATAORDINE,TIPOPRODOTTO,ELEMENTO,CLIENTEFATTURAZIONE,VALUTA,"
            Stringa += "DATACREAZIONERIGA,CAUSALE,MAGAZZINO,DATACONSEGNARICHIESTA,DATACONSEGNACONFERMATA,CODICEARTICOLO,DESCRIZIONEARTICOLO,TIPORIGA,"
            Stringa += "UM,QUANTITA,PREZZO,SCONTO1,SCONTO2,SCONTO3,SCONTO4,SCONTO5,SCONTO6,"
            Stringa += "SCONTO7,SCONTO8,SCONTO9,SCONTONC,RIFERIMENTICLIENTE,DATARIFERIMENTICLIENTE,ORDINAMENTO,CHIAVEOFFERTA,CHIAVERIGAOFFERTA,CODICEIVA,UTENTEPROPRIETARIO,"
            Stringa += "QUANTITAALLESTIMENTO,AVANZAMENTOALLESTIMENTO,DATAALLESTIMENTO,QUANTITABOLLETTAZIONE,AVANZAMENTOBOLLETTAZIONE,DATABOLLETTAZIONE,"
            Stringa += "QUANTITAFATTURAZIONE,AVANZAMENTOFATTURAZIONE,DATAFATTURAZIONE,CAPOZONA,PROVVIGIONECAPOZONA,AGENTE,PROVVIGIONEAGENTE,NEGOZIO,PROVVIGIONENEGOZIO,PROMOZIONE,QUANTITAAPPROVIGIONATA,DATAAPPROVIGIONAMENTO,AVANZAMENTOAPPROVIGIONAMENTO,DISTINTABASE,SALDATO,COUPON,COMMESSA,SOLLECITO,OMAGGIO,"

            Stringa += "CHIAVEORDPRGORI,CHIAVERIGAPRGORI,AVANQTACONFPRG,UTENTEIMMISSIONE,DATAIMMISSIONE,DATAACQUISIZIONE,DATASPEDIZIONE,DATAXAPPR,CONSORZIO,ASSOCIAZIONE,AREAMANAGER,VATOT,CAMBIO,VATOTVA,RICALCOLOPRZNETTO,QTADISP,PRIORITA,NOTAPROPOSTA,DATAPROPOSTA,DATADISPR,DATADISPO,DATACONSEGNASTAMPA,NUMCONSEGNE,CALCSCMAG,KKIT,MEGACONS,"
            Stringa += "VARIAZIONI," 'manca DATARIFERIMENTI, ROUTE, STAMPATO
            Stringa += "UMVEN,QTAVEN,PRZVEN,ESENTECONAI,PROPORZIONAVALORESUFATT,MEGAASSOCIAZIONE,PRZNETTOLISTINO,PRIMADATACONSEGNACONFERMATA,QTAPRIMARICH)"
            ' USERINUSE receives the session ID; the SELECT MAX(CHIAVE) after the insert uses it
            ' to find the row just written.
            Stringa += " VALUES(0,'" & Login.SessionID & "','',"
            Stringa += "CURRENT_TIMESTAMP,'" & Login.Utente & "','" & Login.ApplicazioneDelTab & "',"
            Stringa += "'" & Utility.ValidateString(Login.Azienda, MatchType.WithoutApic) & "','',"
            ' The key is computed inside the INSERT as the table's highest CHIAVE plus one, or 1
            ' when the table is empty.
            Stringa += "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_ordven_rows AS NEWK),"
            ' ODBC placeholders are positional, so the eight AddWithValue calls below must follow
            ' the order of the ? marks: order key, order number, customer references, the order
            ' key again for ORDINAMENTO, VAT code, owner user, bill of materials, job.
            Stringa += "?,?," & DataOrdine & ","
            Stringa += "'" & Utility.ValidateString(TipoProdotto, MatchType.WithoutApic) & "',"
            Stringa += "'" & Utility.ValidateString(Intestatario, MatchType.WithoutApic) & "',"
            Stringa += "'" & Utility.ValidateString(ClienteFatturazione, MatchType.WithoutApic) & "',"
            Stringa += "'" & Utility.ValidateString(Valuta, MatchType.WithoutApic) & "',"
            ' DATACREAZIONERIGA is today's date as an eight-digit year-month-day integer, the same
            ' form as the other date columns.
            Stringa += DateTime.Now.ToString("yyyyMMdd") & ","
            Stringa += "'" & Utility.ValidateString(CausaleVendita, MatchType.WithoutApic) & "',"
            Stringa += "'" & Utility.ValidateString(Magazzino, MatchType.WithoutApic) & "',"
            Stringa += DataConsegnaRichiesta & ","
            Stringa += DataConsegnaConfermata & ","
            Stringa += "'" & Utility.ValidateString(Prodotto, MatchType.WithoutApic) & "',"
            Stringa += "'" & Utility.ValidateString(DescProdotto, MatchType.WithoutApic) & "',"
            ' The TipoRiga enum is stored as its integer value, written as a quoted literal.
            Stringa += "'" & CInt(TipoRiga) & "',"
            Stringa += "'" & Utility.ValidateString(UnitaMisura, MatchType.WithoutApic) & "',"
            ' Decimal.ToString follows the current culture, so a value like 12,5 under a
            ' comma-decimal culture becomes the SQL literal 12.5; every decimal below goes through
            ' the same replace.
            Stringa += Quantita.ToString.Replace(",", ".") & ","
            Stringa += Prezzo.ToString.Replace(",", ".") & ","
            Stringa += Sconto1.ToString.Replace(",", ".") & ","
            Stringa += Sconto2.ToString.Replace(",", ".") & ","
            Stringa += Sconto3.ToString.Replace(",", ".") & ","
            Stringa += Sconto4.ToString.Replace(",", ".") & ","
            Stringa += Sconto5.ToString.Replace(",", ".") & ","
            Stringa += Sconto6.ToString.Replace(",", ".") & ","
            Stringa += Sconto7.ToString.Replace(",", ".") & ","
            Stringa += Sconto8.ToString.Replace(",", ".") & ","
            Stringa += Sconto9.ToString.Replace(",", ".") & ","
            Stringa += ScontoNC.ToString.Replace(",", ".") & ","
            Stringa += "?,"
            Stringa += DataRiferimenti & ","
            ' ORDINAMENTO puts the row at the end of its own order: if the order already holds
            ' rows numbered up to 3 the new row gets 4, and the first row of an order gets 1.
            Stringa += "(SELECT COALESCE(MAX(ORDINAMENTO)+1,1) FROM dt_ordven_rows AS NEWORD WHERE CHIAVEORDINE=?),"
            Stringa += ChiaveOfferta & "," & ChiaveRigaOfferta & ","
            Stringa += "?,?,"
            ' The preparation, delivery-note and invoicing stages each start with quantity 0,
            ' progress 'N' and date 0.
            Stringa += "0,'N',0," 'qta e avanzamento allestimento
            Stringa += "0,'N',0," 'qta e avanzamento bollettazione
            Stringa += "0,'N',0," 'qta e avanzamento fatturazione
            Stringa += "'" & Utility.ValidateString(Capozona, MatchType.WithoutApic) & "',"
            Stringa += ProvvigioneCapozona.ToString.Replace(",", ".") & ","
            Stringa += "'" & Utility.ValidateString(Agente, MatchType.WithoutApic) & "',"
            Stringa += ProvvigioneAgente.ToString.Replace(",", ".") & ","
            Stringa += "'" & Utility.ValidateString(Negozio, MatchType.WithoutApic) & "',"
            ' Promozione fills PROMOZIONE. The next three values fill QUANTITAAPPROVIGIONATA,
            ' DATAAPPROVIGIONAMENTO (0,0) and AVANZAMENTOAPPROVIGIONAMENTO ('N').
            Stringa += ProvvigioneNegozio.ToString.Replace(",", ".") & "," & Promozione & "," 'quantità approvigionata (dovra essere sempre 0) e data approvigionamento, avanz.approv.
            Stringa += "0,0,"
            Stringa += "'N'," 'Salvava la data approvigionamento (dovra essere sempre 0)
            ' The placeholder binds DISTINTABASE; SALDATO is written as the text 'false', not
            ' through Convert_BooleanToInt.
            Stringa += "?,'false'," 'saldato
            Stringa += Coupon & ","
            Stringa += "?,0," 'Commessa, Sollecito
            ' OMAGGIO stores the gift flag as the integer Convert_BooleanToInt returns.
            Stringa += Utility.Convert_BooleanToInt(Omaggio) & ","

            'Quando lo creo è vuoto                    
            Stringa += "0,0,0,"
            ' The entry user is the logged-in user, and DATAIMMISSIONE and DATAACQUISIZIONE both
            ' get today's date.
            Stringa += "'" & Login.Utente & "',"
            Stringa += DateTime.Now.ToString("yyyyMMdd") & ","
            Stringa += DateTime.Now.ToString("yyyyMMdd") & ","
            ' DataSpedizione and DataXAppr hold the values CalcolaDataSpedDataXAppr set through
            ' ByRef; they stay 0 if it could not set them.
            Stringa += DataSpedizione & ","
            Stringa += DataXAppr & ","
            Stringa += "'" & Utility.ValidateString(Consorzio, MatchType.WithoutApic) & "',"
            Stringa += "'" & Utility.ValidateString(Associazione, MatchType.WithoutApic) & "',"
            Stringa += "'" & Utility.ValidateString(AreaManager, MatchType.WithoutApic) & "',"

            Stringa += VaTot.ToString.Replace(",", ".") & ","
            Stringa += Cambio.ToString.Replace(",", ".") & ","
            Stringa += VaTotVA.ToString.Replace(",", ".") & ","
            ' RICALCOLOPRZNETTO and QTADISP are 0, PRIORITA gets the resolved priority as an
            ' integer, and NOTAPROPOSTA and DATAPROPOSTA start empty and 0.
            Stringa += "0,0," & CInt(PrioritaDefaultRiga) & ",'',0," '302130_2 aggiungo ,0 prima di Notaproposta e data proposta e poi lascio vuoti
            ' DATADISPR, DATADISPO, DATACONSEGNASTAMPA and NUMCONSEGNE start at 0, followed by
            ' CALCSCMAG.
            Stringa += "0,0,0,0,"
            Stringa += 0 & ","
            Stringa += KKit & ","
            Stringa += "'" & Utility.ValidateString(MegaCons, MatchType.WithoutApic) & "',"
            ' This zero fills VARIAZIONI.
            Stringa += 0 & ","
            Stringa += "'" & Utility.ValidateString(UMVendita, MatchType.WithoutApic) & "',"
            Stringa += QuantitaVendita.ToString.Replace(",", ".") & ","
            Stringa += PrezzoVendita.ToString.Replace(",", ".") & ","
            ' ESENTECONAI is always false when the row is created.
            Stringa += Utility.Convert_BooleanToInt(False) & ","
            Stringa += ProporzionaValoreSuFatt.ToString.Replace(",", ".") & ","
            Stringa += "'" & Utility.ValidateString(MegaAssociazione, MatchType.WithoutApic) & "',"
            Stringa += PrezzoNettoListino.ToString.Replace(",", ".") & ","
            ' PRIMADATACONSEGNACONFERMATA and QTAPRIMARICH keep the confirmed date and the
            ' quantity as first entered, so later edits can be compared with them.
            Stringa += DataConsegnaConfermata & ","
            Stringa += Quantita.ToString.Replace(",", ".")
            Stringa += ")"

            Dim Comando As OdbcCommand = New OdbcCommand(Stringa, DBdata, DBdataTran)
            Comando.Parameters.AddWithValue("@CHIAVEORDINE", ChiaveOrdine & "")
            Comando.Parameters.AddWithValue("@NUMEROORDINE", NumeroOrdine & "")
            Comando.Parameters.AddWithValue("@RIFERIMENTICLIENTE", Riferimenti & "")
            Comando.Parameters.AddWithValue("@CHIAVEORDINEORD", ChiaveOrdine & "")
            Comando.Parameters.AddWithValue("@CODICEIVA", CodiceIva & "")
            Comando.Parameters.AddWithValue("@UTENTEPROPRIETARIO", UtenteProprietario & "")
            Comando.Parameters.AddWithValue("@DISTINTABASE", DistintaBase & "")
            Comando.Parameters.AddWithValue("@COMMESSA", Commessa & "")
            ' Exactly one affected row is required; any other count is treated as a failure and
            ' the method returns -1.
            If Comando.ExecuteNonQuery <> 1 Then Throw New Exception("er_InserisciRigaOrdine_Dati")
            Numero = 0
            ' Runs on the same transaction, so the uncommitted row is visible. It takes the
            ' highest key carrying this session's ID, which is the row just inserted.
            Stringa = "SELECT MAX(CHIAVE) FROM dt_ordven_rows WHERE USERINUSE='" & Login.SessionID & "'"
            Comando = New OdbcCommand(Stringa, DBdata, DBdataTran)
            Dim DatoLetto As String
            ' Appending "" turns a null result into an empty string, so the method then returns 0.
            DatoLetto = Comando.ExecuteScalar & ""
            If DatoLetto <> "" Then
                Numero = Integer.Parse(DatoLetto)
            End If

            Return Numero
        Catch ex As Exception
            ' The caller's transaction is not rolled back here; the caller must act on the -1.
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        Finally
            If DBAzienda.State <> ConnectionState.Closed Then DBAzienda.Close()
        End Try
    End Function
    ''' <summary>
    ''' Adds one component line (product and coefficient) under an order row in the caller's
    ''' transaction. The key is computed in the INSERT as the highest CHIAVE plus one, USERINUSE is
    ''' left empty, and the coefficient is written with a dot decimal separator. It returns False on
    ''' any error.
    ''' </summary>
    Private Function InserisciRigaOrdineVendita_Distinta(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRigaOrdine As String, ByVal CodiceProdotto As String, ByVal Coefficiente As Decimal) As Boolean
        'Inserisce la distinta della riga dell'ordine
        Try
            Dim Stringa As String
            'Compongo la Stringa
            Stringa = "INSERT INTO dt_ordven_rows_dis (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,CHIAVERIGA,PRODOTTO,COEFFICIENTE)"
            Stringa += " VALUES(0,'','',CURRENT_TIMESTAMP,'" & Login.Utente & "','" & Login.ApplicazioneDelTab & "','" & Login.Azienda & "', '',"
            Stringa += "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_ordven_rows_dis AS NEWK),"
            Stringa += "?,"
            Stringa += "?,"
            Stringa += Coefficiente.ToString.Replace(",", ".")
            Stringa += ")"

            Dim Comando As OdbcCommand = New OdbcCommand(Stringa, DBdata, DBdataTran)
            Comando.Parameters.AddWithValue("@CHIAVERIGA", ChiaveRigaOrdine & "")
            Comando.Parameters.AddWithValue("@PRODOTTO", CodiceProdotto & "")
            ' A count of zero or less counts as a failure; the exception is logged and False is
            ' returned.
            If Comando.ExecuteNonQuery <= 0 Then Throw New Exception("er_InserisciRigaOrdine_Distinta")
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Deletes every component line of an order row. A row with no components still returns True,
    ''' because the deleted count is not checked; only an exception gives False.
    ''' </summary>
    Private Function EliminaRigaOrdine_Distinta(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRigaOrdine As String) As Boolean

        Try
            Dim Stringa As String
            Stringa = "DELETE FROM dt_ordven_rows_dis WHERE CHIAVERIGA=?"
            Dim Comandoinsert As OdbcCommand = New OdbcCommand(Stringa, DBdata, DBdataTran)
            Comandoinsert.Parameters.AddWithValue("@CHIAVERIGA", ChiaveRigaOrdine & "")
            Dim NRec As Integer
            NRec = Comandoinsert.ExecuteNonQuery
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Picks the supply date (DataXAppr) from the confirmed delivery date, or else the requested
    ''' one. When both are 0, DataXAppr keeps the value the caller passed in. The shipping date
    ''' starts equal to DataXAppr, and CalcolaDataSpedDataXAppr_Dati then moves it back on the
    ''' calendar. With a confirmed date of 0 and a requested date R, both outputs start at R.
    ''' </summary>
    Public Sub CalcolaDataSpedDataXAppr(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef DataSpedizione As Integer, ByRef DataXAppr As Integer, ByVal DataConsegnaConfermata As Integer, ByVal DataConsegnaRichiesta As Integer, ByVal IntestatarioOriginale As String, ByVal GiorniAnticipoDefault As Integer)
        Try
            'Trovo la datasped e DataXAppr
            If DataConsegnaConfermata <> 0 Then
                DataXAppr = DataConsegnaConfermata
            ElseIf DataConsegnaRichiesta <> 0 Then
                DataXAppr = DataConsegnaRichiesta
            End If

            ' Set here so the shipping date already equals the supply date if the calendar step
            ' changes nothing.
            DataSpedizione = DataXAppr

            ' 30218275
            CalcolaDataSpedDataXAppr_Dati(DBdata, DBdataTran, DataSpedizione, DataXAppr, DataConsegnaConfermata, DataConsegnaRichiesta, IntestatarioOriginale, GiorniAnticipoDefault)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

        End Try
    End Sub
    ''' <summary>
    ''' Moves the shipping date back through dt_calendar_prz, which gives each date of the IMPIANTO
    ''' '' calendar a progressive number. The customer's DaysAntSped wins when it is 0 or more,
    ''' otherwise GiorniAnticipoDefault applies, and when both are negative the date does not move.
    ''' With progressive 120 for DataXAppr and DaysAntSped 3, the result is the date stored under
    ''' progressive 117.
    ''' </summary>
    Private Sub CalcolaDataSpedDataXAppr_Dati(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef DataSpedizione As Integer, ByRef DataXAppr As Integer, ByVal DataConsegnaConfermata As Integer, ByVal DataConsegnaRichiesta As Integer, ByVal IntestatarioOriginale As String, ByVal GiorniAnticipoDefault As Integer)
        Try
            Dim FuncElem As FunzioniElementi = New FunzioniElementi(Login)
            Dim Parametri As FunzioniElementi.ParametriFinanziari
            Dim Stringa As String

            ' The advance days come from the financial parameters of the original addressee, not
            ' the billing customer.
            Parametri = FuncElem.PrelevaAnagraficaParametriFinanziariDaElemento(DBdata, DBdataTran, IntestatarioOriginale)
            Stringa = "SELECT PROGRESSIVO FROM dt_calendar_prz WHERE IMPIANTO='' AND DATA=" & DataXAppr
            Dim Comando As OdbcCommand = Nothing
            ' The query runs with or without a transaction, because the public
            ' CalcolaDataSpedDataXAppr may be called without one.
            If DBdataTran Is Nothing Then
                Comando = New OdbcCommand(Stringa, DBdata)
            Else
                Comando = New OdbcCommand(Stringa, DBdata, DBdataTran)
            End If
            Dim DataSpedizioneProgressivo As Integer
            ' If DataXAppr is not in the calendar, ExecuteScalar returns Nothing and CInt gives 0.
            ' The progressive then becomes 0 minus the advance days, which finds no date.
            DataSpedizioneProgressivo = CInt(Comando.ExecuteScalar)
            Dim DataSpedProgr As Integer = DataSpedizioneProgressivo

            If Parametri.DaysAntSped >= 0 Then
                DataSpedProgr = DataSpedizioneProgressivo - Parametri.DaysAntSped
            ElseIf GiorniAnticipoDefault >= 0 Then
                DataSpedProgr = DataSpedizioneProgressivo - GiorniAnticipoDefault
            End If

            Dim DataSped As Integer = 0

            Stringa = "SELECT DATA FROM dt_calendar_prz WHERE IMPIANTO='' AND PROGRESSIVO=" & DataSpedProgr
            If DBdataTran Is Nothing Then
                Comando = New OdbcCommand(Stringa, DBdata)
            Else
                Comando = New OdbcCommand(Stringa, DBdata, DBdataTran)
            End If
            DataSped = CInt(Comando.ExecuteScalar)
            ' When no calendar date matches the shifted progressive, the shipping date falls back
            ' to the supply date instead of 0.
            If DataSped = 0 Then DataSped = DataXAppr
            ' FINE 30218275
            DataSpedizione = DataSped
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' On any failure the shipping date is reset to the supply date, so the caller always
            ' gets a usable value.
            DataSpedizione = DataXAppr
        End Try
    End Sub
    ''' <summary>
    ''' Reads the addressee's registry record; its financial attributes win if they exist (Codice
    ''' &gt; 0) and carry a priority. Otherwise the billing customer's attributes are tried, then
    ''' the priority of each one's category in an_enti_categ, and finally Normale. Any exception
    ''' returns NonImpostata, which makes InserisciRigaOrdineVendita_Dati abort the insert.
    ''' </summary>
    Private Function CalcolaPrioritaDefaultRiga(ByRef DBdataRead As OdbcConnection, ByVal Intestatario As String, ByVal ClienteFatturazione As String) As FunzioniAnagrafiche.Priorita
        'Restituisce la priorità default della riga
        '1) Attributi finanziari della testata ordine
        '2) Attributi finanziari del cliente di fatturazione
        '3) Categorie di raggruppamento dei clienti (intestatario)
        '4) Categorie di raggruppamento dei clienti (cliente di fatturazione)
        '5) Normale (in caso vada tutto in errore metto come default normale)

        Try
            Dim FuncElementi As FunzioniElementi = New FunzioniElementi(Login)
            'La testata (Attributi finanziari)
            Dim AnagraficaCliente As FunzioniElementi.AnagraficaElementi = FuncElementi.PrelevaAnagraficaElementi(DBdataRead, Intestatario, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, True, False, False, False)

            ' Codice > 0 shows that financial attributes exist for the addressee; a set priority
            ' is also needed before it is used.
            If AnagraficaCliente.AttributiFinanziari.Codice > 0 AndAlso AnagraficaCliente.AttributiFinanziari.Priorita <> FunzioniAnagrafiche.Priorita.NonImpostata Then
                Return AnagraficaCliente.AttributiFinanziari.Priorita
            Else
                'Il cliente di fatturazione
                Dim AnagraficaClienteFatt As FunzioniElementi.AnagraficaElementi = FuncElementi.PrelevaAnagraficaElementi(DBdataRead, ClienteFatturazione, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, True, False, False, False)

                'Attributi finanziari
                If AnagraficaClienteFatt.AttributiFinanziari.Codice > 0 AndAlso AnagraficaClienteFatt.AttributiFinanziari.Priorita <> FunzioniAnagrafiche.Priorita.NonImpostata Then
                    Return AnagraficaClienteFatt.AttributiFinanziari.Priorita
                Else
                    'Categoria di appartenenza sulla testata
                    If (AnagraficaCliente.CategoriaAppartenenza & "").Trim <> "" Then
                        ' Looks up the PRIORITA column of an_enti_categ by CODICE for the
                        ' addressee's category.
                        Dim PrioritaCategTestata As FunzioniAnagrafiche.Priorita = Utility.GetCodeValue(DBdataRead, "an_enti_categ", AnagraficaCliente.CategoriaAppartenenza, "CODICE", "PRIORITA", True, Nothing, "", -1)

                        If PrioritaCategTestata <> FunzioniAnagrafiche.Priorita.NonImpostata Then
                            Return PrioritaCategTestata
                        End If
                    End If
                    'Categoria di appartenenza sulla riga
                    If (AnagraficaClienteFatt.CategoriaAppartenenza & "").Trim <> "" Then
                        ' Same lookup for the billing customer's category; if it gives
                        ' NonImpostata too, the code falls through to Normale.
                        Dim PrioritaCategRiga As FunzioniAnagrafiche.Priorita = Utility.GetCodeValue(DBdataRead, "an_enti_categ", AnagraficaClienteFatt.CategoriaAppartenenza, "CODICE", "PRIORITA", True, Nothing, "", -1)

                        If PrioritaCategRiga <> FunzioniAnagrafiche.Priorita.NonImpostata Then
                            Return PrioritaCategRiga
                        End If
                    End If
                End If
            End If
            'default normale
            Return FunzioniAnagrafiche.Priorita.Normale
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return FunzioniAnagrafiche.Priorita.NonImpostata
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection with Login.DBAziendaString and reads the rows with no transaction.
    ''' The connection is closed on both success and failure, and Nothing is returned on error, so
    ''' callers must check for it.
    ''' </summary>
    Public Function RecuperaRigheOrdineVendita(ByVal ChiaveOrdine As Integer, ByVal FiltroProdotto As String, ByVal RecuperaNote As Boolean, ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota, Optional ByVal FiltroTipoRiga As String = "", Optional ByVal CercaAvanzAllestimento As String = "", Optional ByVal CercaAvanzBollettazione As String = "", Optional ByVal CercaAvanzFatturazione As String = "", Optional ByVal DataXApprDa As Integer = 0, Optional ByVal DataXApprA As Integer = 0) As ArrayList
        '----------------------
        Dim DBAzienda As OdbcConnection = New OdbcConnection
        Try
            'Apro il database
            DBAzienda.ConnectionString = Login.DBAziendaString
            DBAzienda.Open()

            Dim RigheOrdine As ArrayList
            RigheOrdine = RecuperaRigheOrdineVendita(DBAzienda, Nothing, ChiaveOrdine, FiltroProdotto, RecuperaNote, ModalitaRecuperaNote, FiltroTipoRiga, CercaAvanzAllestimento, CercaAvanzBollettazione, CercaAvanzFatturazione, DataXApprDa, DataXApprA)

            'Chiudo il database
            DBAzienda.Close()

            Return RigheOrdine
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBAzienda.State <> ConnectionState.Closed Then DBAzienda.Close()
        End Try
        '----------------------
    End Function

#End Region

#Region "Metodi Pubblici"
    ''' <summary>
    ''' For callers that already hold an open connection: it passes Nothing as the transaction and
    ''' leaves the connection open. Errors are logged and give Nothing.
    ''' </summary>
    Public Function RecuperaRigheOrdineVendita(ByRef DBdata As OdbcConnection, ByVal ChiaveOrdine As Integer, Optional ByVal FiltroProdotto As String = "", Optional ByVal RecuperaNote As Boolean = False, Optional ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html, Optional ByVal FiltroTipoRiga As String = "", Optional ByVal CercaAvanzAllestimento As String = "", Optional ByVal CercaAvanzBollettazione As String = "", Optional ByVal CercaAvanzFatturazione As String = "", Optional ByVal DataXApprDa As Integer = 0, Optional ByVal DataXApprA As Integer = 0) As ArrayList
        '----------------------
        Try
            Return RecuperaRigheOrdineVendita(DBdata, Nothing, ChiaveOrdine, FiltroProdotto, RecuperaNote, ModalitaRecuperaNote, FiltroTipoRiga, CercaAvanzAllestimento, CercaAvanzBollettazione, CercaAvanzFatturazione, DataXApprDa, DataXApprA)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
        '----------------------
    End Function

#End Region

End Class
