' Helpers for the partial eCommerce web service class. They build the ERPProduct contract from a
' kernel product record, pick a negative sales reason from a positive one, turn a payment type and
' order origin into a payment-method code, store incoming requests, and convert objects to and
' from JSON with Newtonsoft. The product mapping and the order-queue insert run on the caller's
' open ODBC connection, and the queue insert also on its transaction, so the caller opens, commits
' and closes. LogRequest opens and commits its own connection. Each method catches its own errors
' and returns Nothing, an empty string or False after logging, so callers must test the result
' instead of expecting exceptions.
Imports TelnoVan.TelnoVan
Imports TelnoVanWS.eCommerce
Imports PWKernel
Imports System.ServiceModel.Channels
Imports System.Web
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Converters
Imports System.IO
Imports System.Data.Odbc

Partial Public Class eCommerce
    Implements IeCommerce

    ''' <summary>
    ''' Extra-parameter helper used by RiempiStrutturaERPProduct to read product-level fields stored
    ''' in an_prod_pa.
    ''' </summary>
    Dim FunzioniParametriAggiuntivi As PWKernel.FunzioniParametriAggiuntivi

    ''' <summary>
    ''' Scalar fields are copied with null-to-empty trimming. Descriptions for family, subgroup,
    ''' customs tariff and suggested supplier are read from their code tables only when the code is
    ''' not blank. On any exception it sends a mail (skipped in debug), logs the error and returns
    ''' Nothing, so callers must check for Nothing.
    ''' </summary>
    Private Function RiempiStrutturaERPProduct(ByRef DBData As System.Data.Odbc.OdbcConnection, ObjProdotto As PWKernel.FunzioniProdotti.Prodotto, RecuperaAggiuntivi As Boolean) As ERPProduct
        Try
            Dim ObjERPProd As New ERPProduct
            'recupero eventuali parametri agg legati ad ARTICOLO
            If FunzioniParametriAggiuntivi.PresenzaParametriAgg(DBData, "an_prod_pa", PWKernel.FunzioniParametriAggiuntivi.keyType.Seconda, ObjProdotto.Codice, True) Then
                ' The list holds one Hashtable per parameter row. The loop below keeps only the
                ' last one, so when several rows come back, only the final row's DISCONTINUO value
                ' is used.
                Dim ListCampoValore As ArrayList = FunzioniParametriAggiuntivi.RecuperaListaCampoValoreParametri(DBData, "an_prod_pa", PWKernel.FunzioniParametriAggiuntivi.keyType.Seconda, ObjProdotto.Codice, True, 0, "")
                Dim Htbl As Hashtable = Nothing
                For Each HtblCorrente As Hashtable In ListCampoValore
                    Htbl = HtblCorrente
                Next
                If Not Htbl Is Nothing AndAlso Htbl.Count > 0 Then
                    If Htbl.ContainsKey("DISCONTINUO") Then
                        ' The same DISCONTINUO text fills both discontinued fields. If the key is
                        ' absent, both keep their defaults.
                        ObjERPProd.DiscontinuedTBD = Htbl("DISCONTINUO").ToString
                        ObjERPProd.DiscontinuedProduct = Htbl("DISCONTINUO").ToString
                    End If
                End If
            End If
            ' Concatenating with "" turns a Nothing value into "" before Trim, so Trim never runs
            ' on Nothing. For example, Nothing gives "" and " A12 " gives "A12".
            ObjERPProd.ProductID = (ObjProdotto.Codice & "").Trim
            ObjERPProd.ProductName = (ObjProdotto.DescrizioneBreve & "").Trim
            ObjERPProd.CategoryID = (ObjProdotto.Famiglia & "").Trim
            If (ObjProdotto.Famiglia & "").Trim <> "" Then
                ' Reads the DESCRIZIONE column of an_prod_fam for the row whose CODICE matches.
                ' The subgroup, tariff and supplier lookups below follow the same pattern with
                ' their own tables.
                ObjERPProd.CategoryName = (Utility.GetCodeValue(DBData, "an_prod_fam", ObjProdotto.Famiglia, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & "").Trim
            Else
                ObjERPProd.CategoryName = ""
            End If
            ObjERPProd.SubcategoryID = (ObjProdotto.SottoGruppo & "").Trim
            If (ObjProdotto.SottoGruppo & "").Trim <> "" Then
                ObjERPProd.SubcategoryName = (Utility.GetCodeValue(DBData, "an_prod_stgr", ObjProdotto.SottoGruppo, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & "").Trim
            Else
                ObjERPProd.SubcategoryName = ""
            End If
            ObjERPProd.UnitOfMeasure = (ObjProdotto.UnitaMisura & "").Trim
            ObjERPProd.ProductWeigth = ObjProdotto.Peso
            ObjERPProd.ProductLength = ObjProdotto.DimensioniLun
            ObjERPProd.ProductWidth = ObjProdotto.DimensioniLar
            ObjERPProd.ProductHeight = ObjProdotto.DimensioniAlt
            ObjERPProd.ProductVolume = ObjProdotto.Volume
            ObjERPProd.ObsoleteProduct = ObjProdotto.Obsoleto
            ObjERPProd.CustomTariffID = (ObjProdotto.TariffaDoganale & "").Trim
            If (ObjProdotto.TariffaDoganale & "").Trim <> "" Then
                ObjERPProd.CustomTariffDesc = (Utility.GetCodeValue(DBData, "an_tarifdogana", ObjProdotto.TariffaDoganale, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & "").Trim
            Else
                ObjERPProd.CustomTariffDesc = ""
            End If
            ObjERPProd.CONAIWeigth = ObjProdotto.PesoConai
            ObjERPProd.CONAI = ObjProdotto.UsaXCalcConai
            ObjERPProd.EANCode = (ObjProdotto.Ean13 & "").Trim
            ObjERPProd.RAE = ObjProdotto.Rae
            'V.10.2506.1534.1.1
            ObjERPProd.SupplierID = (ObjProdotto.FornitoreSuggerito & "").Trim
            If (ObjProdotto.FornitoreSuggerito & "").Trim <> "" Then
                ' The supplier description comes from the RAGIONE column of an_enti rather than
                ' DESCRIZIONE.
                ObjERPProd.SupplierName = (Utility.GetCodeValue(DBData, "an_enti", ObjProdotto.FornitoreSuggerito, "CODICE", "RAGIONE", True, Nothing, "", -1) & "").Trim
            Else
                ObjERPProd.SupplierName = ""
            End If
            ObjERPProd.ITFCode = (ObjProdotto.CodiceCommerciale & "").Trim
            ' CStr formats the gross weight with the current culture, so the decimal separator
            ' depends on the server settings.
            ObjERPProd.ColorBoxWeigth = CStr(ObjProdotto.PesoLordo)
            Return ObjERPProd
        Catch ex As Exception
            If Not IsDebug Then
                Utility.SendMail("notifiche@cliente.example", "supporto@fornitore.example", "", "", Login.SMTP, Login.SMTPUser, Login.SMTPPassword, Login.SMTPPort, Login.SMTPSSL, ex.Message, True, "Errore WebService ECommerce", Nothing, False, False)
            End If
            ' The error is always written to the log, whether or not the mail above was sent.
            Utility.LogRecord(ex, "WebService")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Recupera il codice di una causale negativa a partire dalla camp esterno della causale positiva
    ''' </summary>
    ''' <param name="DBData"></param>
    ''' <param name="DBDataTran"></param>
    ''' <param name="Causale"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function RecuperaCausaleNegativa(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, Causale As String) As PWKernel.FunzioniAnagrafiche.CausaleVendita
        Try
            Dim Ris1 As String = ""
            ' Only three positive codes are mapped: EV to EN, ER to EP and RI1 to RP1. The match
            ' ignores case and surrounding spaces, so " ev " gives EN. Any other code leaves Ris1
            ' empty and throws.
            Select Case (Causale & "").Trim.ToUpper
                Case "EV"
                    Ris1 = "EN"
                Case "ER"
                    Ris1 = "EP"
                Case "RI1"
                    Ris1 = "RP1"
            End Select
            If (Ris1 & "").Trim = "" Then Throw New Exception("er_CalcolaCausaleNegativa_" & Causale)
            Dim Causale1 As PWKernel.FunzioniAnagrafiche.CausaleVendita = FunzioniAnagrafiche.RecuperaCausaleVendita(DBData, DBDataTran, Ris1)
            ' A record with a blank Codice counts as not found.
            If (Causale1.Codice & "").Trim = "" Then Throw New Exception("er_RecuperaCausaleVendita_" & Ris1)
            Return Causale1
        Catch ex As Exception
            Utility.LogRecord(ex, "WebService")
            ' Callers get Nothing both for unmapped reasons and for failed lookups, and cannot
            ' tell the two apart.
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Origine defaults to 99. Unless 99 matches one of the listed OrderType members, a card
    ''' payment with no origin falls to Case Else and gets "CC".
    ''' </summary>
    Private Function RecuperaModPagDaTipo(TipoPag As TipoPagamento, Optional Origine As OrderType = 99) As String
        Try
            Dim ModPag As String = ""
            Select Case TipoPag
                ' Credit card, iDeal and Stripe share one code that depends on the order origin.
                ' For example, STRIPE with _6_TERRACOTTA gives CCMP3, and _0_MERCAT gives plain
                ' CC.
                Case TipoPagamento.Credito, TipoPagamento.IDeal, TipoPagamento.STRIPE
                    Select Case Origine
                        Case OrderType._0_MERCAT
                            ModPag = "CC"
                        Case OrderType._1_GRES_CERAMIC
                            ModPag = "CCMP"
                        Case OrderType._2_ACCESSORI_BAGNO
                            ModPag = "CCMP2"
                        Case OrderType._6_TERRACOTTA
                            ModPag = "CCMP3"
                        Case OrderType._7_COMPLEMENTI
                            ModPag = "CCMP4"
                        Case OrderType._8_GRUPPO_RUBINETERIA
                            ModPag = "CCMP5"
                        Case Else
                            ModPag = "CC"
                    End Select
                Case TipoPagamento.PayPal
                    ModPag = "PP"
                Case TipoPagamento.MyBank
                    ModPag = "MYBANK"
                Case TipoPagamento.Finanziamento
                    ModPag = "FIN"
                Case TipoPagamento.Bonifico
                    ModPag = "BB"
                Case TipoPagamento.Cassa
                    ModPag = "Cassa"
                Case TipoPagamento.Klarna
                    ModPag = "KLA"
                Case TipoPagamento.PaypalExpress
                    ModPag = "DCC"
            End Select
            ' Any TipoPagamento not listed above leaves ModPag as "", so an empty result means no
            ' mapping.
            Return ModPag
        Catch ex As Exception
            Utility.LogRecord(ex, "WebService")
            Return ""
        End Try
    End Function

    Private Sub LogRequest(Json As String, Metodo As String, ErrorePW As String)
        ' Uses its own connection, separate from any caller transaction, so the log row is
        ' committed even if the caller later rolls back.
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            Dim StrQuery As String
            'Salviamo il log dlla richiesta
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction
            StrQuery = "INSERT INTO ws_request_ec (INUSE, USERINUSE, PRGINUSE, PWDATA, PWUTENTE, PWPROGRAMMA, DITTA, STATO, METODO, JSON, ERROREPW) VALUES "
            ' Method, JSON and error text pass through ValidateString with SQL matching before
            ' being concatenated into the statement. The timestamp comes from the database clock.
            StrQuery += "(0, '', '', CURRENT_TIMESTAMP, '', '', '" & Login.Azienda & "', '', '" & Utility.ValidateString((Metodo & "").Trim, MatchType.SQL) & "', '" & Utility.ValidateString((Json & "").Trim, MatchType.SQL) & "', '" & Utility.ValidateString((ErrorePW & "").Trim, MatchType.SQL) & "');"
            Dim DBCmd As New OdbcCommand(StrQuery, DBData, DBDataTran)
            ' Exactly one inserted row is expected. Any other count is treated as a failure and
            ' goes through the rollback path.
            If DBCmd.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_InserisciErrore Metodo:" & Metodo & " JSON: " & Json & " ErrorePW: " & ErrorePW)
            End If
            DBDataTran.Commit()
            DBData.Close()
        Catch ex As Exception
            ' DBDataTran is still Nothing if opening the connection failed, so rollback runs only
            ' after the transaction was started.
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            DBData.Close()
            Utility.LogRecord(ex, "WebService")
            ' When the database write fails, the request and its error are still written to the
            ' text log.
            Utility.LogRecord(Metodo, "Richiesta: " & (Json & "").Trim() & " Errore: " & ErrorePW, TelnoVan.TelnoVan.LogLevel.Err, "WebService")
        End Try
    End Sub

    ''' <summary>
    ''' Effettua l'inserimento della richiesta ricevuta dal webservice da elaborare successivamente
    ''' </summary>
    ''' <param name="DBData"></param>
    ''' <param name="DBDataTran"></param>
    ''' <param name="Metodo"></param>
    ''' <param name="NumeroOrdine"></param>
    ''' <param name="DataOrdine"></param>
    ''' <param name="ModPagamento"></param>
    ''' <param name="Intestatario"></param>
    ''' <param name="KIndFatt"></param>
    ''' <param name="KIndSped"></param>
    ''' <param name="Json"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function InserisciRichiestaOrdineWS(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, Metodo As String, NumeroOrdine As String, DataOrdine As Integer, ModPagamento As String, Intestatario As String, KIndFatt As String, KIndSped As String, Json As String) As Boolean
        Try
            ' Runs on the caller's connection and transaction and never commits, so the row
            ' becomes visible only when the caller commits.
            Dim StrQuery As String = "INSERT INTO ws_ordven_ric_queue (INUSE, USERINUSE, PRGINUSE, PWDATA, PWUTENTE, PWPROGRAMMA, DITTA, STATO, CHIAVE, DATARIC, METODO, NUMEROORDINE, DATAORDINE, MODPAGAMENTO, INTESTATARIO, KINDFATT, KINDSPED, JSON, ELABORATO) VALUES "
            StrQuery &= "(0, '', '', CURRENT_TIMESTAMP, '', '', '" & Login.Azienda & "', '', "
            ' CHIAVE is worked out inside the statement as the highest existing key plus 1, or 1
            ' on an empty table, so existing keys 1, 2, 5 give 6. The derived table NEWK wraps the
            ' read of the target table, a form some SQL engines require when selecting from the
            ' table being inserted into.
            StrQuery &= "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM (SELECT CHIAVE FROM ws_ordven_ric_queue) AS NEWK),"
            StrQuery &= "CURRENT_TIMESTAMP,"
            StrQuery &= "'" & Utility.ValidateString((Metodo & "").Trim, MatchType.SQL) & "',"
            StrQuery &= "'" & Utility.ValidateString((NumeroOrdine & "").Trim, MatchType.SQL) & "',"
            ' DataOrdine is an integer, so it goes in unquoted and without ValidateString.
            StrQuery &= DataOrdine & ","
            StrQuery &= "'" & Utility.ValidateString((ModPagamento & "").Trim, MatchType.SQL) & "',"
            StrQuery &= "'" & Utility.ValidateString((Intestatario & "").Trim, MatchType.SQL) & "',"
            StrQuery &= "'" & Utility.ValidateString((KIndFatt & "").Trim, MatchType.SQL) & "',"
            StrQuery &= "'" & Utility.ValidateString((KIndSped & "").Trim, MatchType.SQL) & "',"
            StrQuery &= "'" & Utility.ValidateString((Json & "").Trim, MatchType.SQL) & "',"
            ' ELABORATO starts at 0, marking the request as queued and not yet processed.
            StrQuery &= "0" & ");"
            Dim DBCmd As New OdbcCommand(StrQuery, DBData, DBDataTran)
            If DBCmd.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_InserisciRichiestaOrdineWS Metodo:" & Metodo & " JSON: " & Json)
            End If
            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, "WebService")
            Utility.LogRecord(Metodo, "Richiesta: " & (Json & "").Trim(), TelnoVan.TelnoVan.LogLevel.Err, "WebService")
            ' Returns False on failure after logging. Rolling back the caller's transaction is
            ' left to the caller.
            Return False
        End Try
    End Function

    Private Function Json_WriteFromObject(Obj As Object) As String
        Try
            ' An empty string is returned when serialization throws, so "" means failure.
            Return JsonConvert.SerializeObject(Obj)
        Catch ex As Exception
            Return ""
        End Try
    End Function

    Private Function Json_ReadToObject(StrJson As String, ByRef Obj As Object) As Boolean
        Try
            ' The runtime type of Obj chooses the target type, so Obj must already hold an
            ' instance. If Obj is Nothing, GetType throws and the method returns False. On
            ' success, the ByRef parameter replaces the caller's variable with a new object.
            Obj = JsonConvert.DeserializeObject(StrJson, Obj.GetType)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Where an order already exists: absent, still in the request queue, or registered.
    ''' </summary>
    Private Enum EsistenzaOrdine
        NonEsiste = 0
        InCoda = 1
        Registrato = 2
    End Enum

    ''' <summary>
    ''' Payment existence states. The queued and registered states each also come in an AltraAzione
    ''' variant, numbered 2 and 4.
    ''' </summary>
    Private Enum EsistenzaPagamento
        NonEsiste = 0
        InCoda = 1
        InCoda_AltraAzione = 2
        Registrato = 3
        Registrato_AltraAzione = 4
    End Enum

End Class
