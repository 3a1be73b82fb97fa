' Builds and looks up product codes from category parts, scales a price by dimensions, reads a
' category's additional cost, and queues a sales offer for export while filling in its delivery
' dates. Product codes are a root made from up to three category codes, followed by a five-digit
' counter. Methods that take no connection open their own connection and transaction on
' Login.DBAziendaString, call the overload that takes a connection, then commit, or roll back on
' error. The overloads that take a connection write only through the transaction they are given.
' They log any exception through Utility.LogRecord and return False, "", Nothing or Nessuno
' instead of throwing.
Imports System.Data.Odbc
Partial Public Class FunzioniOfferteVendita

    ''' <summary>
    ''' Resolves the offer key to its header and hands the header to the overload below. A lookup or
    ''' update failure is logged and reported as False.
    ''' </summary>
    Public Function AggiornaLegamiCicloAttivo(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveOffertaVendita As Integer) As Boolean
        Try
            Dim Testata As FunzioniOfferteVendita.TestataOffertaVendita = RecuperaTestataOffertaVendita(DBdata, DBdataTran, ChiaveOffertaVendita)
            ' A header whose key is zero or negative is treated as not found.
            If Not (Testata.Chiave > 0) Then Throw New Exception("er_RecuperaTestataOffertaVendita_" & ChiaveOffertaVendita)
            If Not AggiornaLegamiCicloAttivo(DBdata, DBdataTran, Testata) Then Throw New Exception("er_AggiornaLegamiDDTCicloAttivo")
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    Public Function AggiornaLegamiCicloAttivo(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal TestataOffertaVendita As FunzioniOfferteVendita.TestataOffertaVendita) As Boolean
        Try
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    Public Function AggiornaLegamiCicloAttivo(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveOrdineVendita As Integer, ByVal ListaChiaviOfferteVendita As ArrayList, ByVal ListaCommesse As ArrayList, ByVal ListaChiaviOrdini As ArrayList, ByVal TipoCausale As FunzioniAnagrafiche.TipoCausaleVendita) As Boolean
        Try
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds the same base code as Jalnenex_CodificaProd (root plus "00000") without reading or
    ''' writing products. It returns "" when prodPart1 or prodPart2 is empty, or on error.
    ''' </summary>
    Public Function Jalnenex_LeggiCodificaProd(ByRef DBDataRead As OdbcConnection, ByVal prodPart1 As String, ByVal prodPart2 As String, ByVal prodPart3 As String, ByVal prodPart4 As String, ByVal prodPart5 As String) As String
        Try
            Dim Codice As String = ""
            If prodPart1 <> "" AndAlso prodPart2 <> "" Then
                ' These defaults survive only for blank parts. A prodPart2 made only of spaces
                ' passes the test above and keeps "000".
                Dim Cate2 As String = "000"
                Dim Cate3 As String = "00"
                Dim Cate4 As String = "00"
                If Trim(prodPart2) <> "" Then Cate2 = CStr(Utility.GetCodeValue(DBDataRead, "jalnenex_an_prod_cate_det", Trim(prodPart2), "CODICE", "CODPROD", True, Nothing, "", -1))
                If Trim(prodPart3) <> "" Then Cate3 = CStr(Utility.GetCodeValue(DBDataRead, "jalnenex_an_prod_cate_det", Trim(prodPart3), "CODICE", "CODPROD", True, Nothing, "", -1))
                If Trim(prodPart4) <> "" Then Cate4 = CStr(Utility.GetCodeValue(DBDataRead, "jalnenex_an_prod_cate_det", Trim(prodPart4), "CODICE", "CODPROD", True, Nothing, "", -1))
                Dim Radice As String = Trim(Cate2) & Trim(Cate3) & Trim(Cate4)
                ' The counter part is always "00000", so a root of "ABC1200" yields
                ' "ABC120000000".
                Codice = Radice & 0.ToString.PadLeft(5, "0"c)
            End If
            Return Codice
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Returns the code of an existing product with the same root and DIMENSIONI when one exists.
    ''' Otherwise it creates a new product with the next counter under the root, along with its
    ''' additional parameters and a procurement record. All writes use the caller's transaction, so
    ''' on failure the caller must roll back. On error this returns Nothing, not "".
    ''' </summary>
    Public Function Jalnenex_CodificaProd(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByRef DBDataRead As OdbcConnection, ByVal prodPart1 As String, ByVal prodPart2 As String, ByVal prodPart3 As String, ByVal prodPart4 As String, ByVal prodPart5 As String, ByVal dimensLun As Decimal, ByVal dimensLar As Decimal, ByVal dimensioni As String, ByVal UM As String) As String
        Try
            Dim FunzProdotti As New FunzioniProdotti(Login)
            Dim FunzParametriAgg As New FunzioniParametriAggiuntivi(Login)
            If prodPart1 = "" Then Throw New Exception("er_prodPart1")
            If prodPart2 = "" Then Throw New Exception("er_prodPart2")
            Dim CodiceProdotto As String = ""
            Dim Cate2 As String = "000"
            Dim Cate3 As String = "00"
            Dim Cate4 As String = "00"
            If Trim(prodPart2) <> "" Then Cate2 = CStr(Utility.GetCodeValue(DBDataRead, "jalnenex_an_prod_cate_det", Trim(prodPart2), "CODICE", "CODPROD", True, Nothing, "", -1))
            If Trim(prodPart3) <> "" Then Cate3 = CStr(Utility.GetCodeValue(DBDataRead, "jalnenex_an_prod_cate_det", Trim(prodPart3), "CODICE", "CODPROD", True, Nothing, "", -1))
            If Trim(prodPart4) <> "" Then Cate4 = CStr(Utility.GetCodeValue(DBDataRead, "jalnenex_an_prod_cate_det", Trim(prodPart4), "CODICE", "CODPROD", True, Nothing, "", -1))
            Dim Radice As String = Trim(Cate2) & Trim(Cate3) & Trim(Cate4)
            Dim Progressivo As String = ""
            ' CodiceBase is the root with counter zero, the same value Jalnenex_LeggiCodificaProd
            ' returns. It is stored as the base code of every product created from this root.
            Dim CodiceBase As String = Radice & 0.ToString.PadLeft(5, "0"c)
            ' Rows with no DITTA count as shared, so they match for every company as well as rows
            ' of the current company.
            Dim Sql As String = "SELECT CODICE from an_prod  WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?)  "
            Sql = Sql & " AND CODICE like ? AND DIMENSIONI=?"
            Dim Cmd As New OdbcCommand(Sql, DBData, DBDataTran)
            ' ODBC binds parameters by position, so these must be added in the same order as the ?
            ' placeholders; the names are ignored.
            Cmd.Parameters.AddWithValue("@Ditta", If(Login.Azienda, ""))
            Cmd.Parameters.AddWithValue("@Codice", Trim(Radice) & "%")
            Cmd.Parameters.AddWithValue("@Dimensioni", If(dimensioni, ""))
            ' ExecuteScalar yields the first column of the first row. With several matches and no
            ' ORDER BY, whichever row comes back first is reused.
            Dim Risultato As Object = Cmd.ExecuteScalar()
            ' DBNull, Nothing and a blank value all mean no product exists yet for this root and
            ' dimensions.
            If Risultato IsNot DBNull.Value AndAlso Risultato IsNot Nothing AndAlso (Risultato & "").trim <> "" Then
                CodiceProdotto = Risultato.ToString
            Else
                ' Only class 'VI' codes are counted, which is the class given to products created
                ' below. The counter is padded to five digits, so for codes of equal length the
                ' highest string is also the highest number.
                Sql = "SELECT MAX(CODICE) from an_prod  WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND CLASSEMERCEOLOGICA='VI'"
                Sql = Sql & " AND CODICE like ?"
                Cmd = New OdbcCommand(Sql, DBData, DBDataTran)
                Cmd.Parameters.AddWithValue("@Ditta", If(Login.Azienda, ""))
                Cmd.Parameters.AddWithValue("@Codice", Trim(Radice) & "%")
                Risultato = Cmd.ExecuteScalar()
                If Risultato IsNot DBNull.Value AndAlso Risultato IsNot Nothing AndAlso (Risultato & "").trim <> "" Then
                    ' The root is stripped and the rest is parsed as the counter. For example,
                    ' with Radice "ABC1200" and MAX "ABC120000041", the suffix "00041" becomes 42
                    ' and the new code is "ABC120000042". A non-numeric suffix throws, and the
                    ' method returns Nothing.
                    Progressivo = Risultato.ToString.Replace(Radice, "")
                    CodiceProdotto = Radice & (Integer.Parse(Progressivo) + 1).ToString.PadLeft(5, "0"c)
                Else
                    ' The counter starts at 1, so a new code never equals CodiceBase.
                    CodiceProdotto = Radice & 1.ToString.PadLeft(5, "0"c)
                End If

                ' The description is the prodPart1 entry from jalnenex_an_prod_cate, then each
                ' non-blank part's entry from jalnenex_an_prod_cate_det, joined by spaces.
                Dim Descrizione As String = ""
                Descrizione = Descrizione & Utility.GetCodeValue(DBDataRead, "jalnenex_an_prod_cate", prodPart1, "CODICE", "DESCRIZIONE", True, Nothing, "", -1)
                If Trim(prodPart2) <> "" Then Descrizione = Descrizione & (" " & Utility.GetCodeValue(DBDataRead, "jalnenex_an_prod_cate_det", prodPart2, "CODICE", "DESCRIZIONE", True, Nothing, "", -1))
                If Trim(prodPart3) <> "" Then Descrizione = Descrizione & (" " & Utility.GetCodeValue(DBDataRead, "jalnenex_an_prod_cate_det", prodPart3, "CODICE", "DESCRIZIONE", True, Nothing, "", -1))
                If Trim(prodPart4) <> "" Then Descrizione = Descrizione & (" " & Utility.GetCodeValue(DBDataRead, "jalnenex_an_prod_cate_det", prodPart4, "CODICE", "DESCRIZIONE", True, Nothing, "", -1))
                If Trim(prodPart5) <> "" Then Descrizione = Descrizione & (" " & Utility.GetCodeValue(DBDataRead, "jalnenex_an_prod_cate_det", prodPart5, "CODICE", "DESCRIZIONE", True, Nothing, "", -1))
                Dim DescrizioneBreve As String = Descrizione
                ' Descriptions over 50 characters are cut to 49; one of exactly 50 stays whole.
                ' The short description is taken before the dimensions are appended, so only the
                ' full one ends with " - " and the dimensions.
                If DescrizioneBreve.Length > 50 Then DescrizioneBreve = DescrizioneBreve.Substring(0, 49)
                Descrizione = Descrizione & " - " & dimensioni
                Dim CodiceAlternativo As String = CodiceProdotto
                ' The product is saved with class "VI" and with itself as alternative code.
                ' Trim(prodPart1).Substring(0, 2) throws when prodPart1 has fewer than two
                ' characters, which makes the method return Nothing.
                If Not FunzProdotti.InserisciProdotto(DBData, DBDataTran, CodiceProdotto, CodiceBase, "", "", "", CodiceAlternativo, 0, Descrizione, "VI", UM, "", "", dimensioni, "KG", 0, "", "PR", "", DescrizioneBreve, "", UM, 1, "", "", "", False, "", "", Trim(prodPart1).ToString.Substring(0, 2), "DIG", "", "", "", "", 0, False, "", "", "", dimensLun, dimensLar, 0, 0, "", False, True, False, 0, "", 0, False, FunzioniProdotti.LivelloProdotto.ProdottoFinito, "", "", "", "", FunzioniProdotti.UtilizzaRae.NonImpostato, FunzioniProdotti.UtilizzaConfezione.NoUtilizzo, "", 0, "", False, "", "", 0, FunzioniProdotti.UtilizzareAdr.NonImpostato, "", 0, 0, "", 0, 0, "", "", FunzioniProdotti.OriginePreferenziale.NonImpostato, "", "", "") Then Throw New Exception("er_ins_prod_cod_" & CodiceProdotto)

                Dim ListaParametri As New ArrayList
                ' One parameter is built for each configured field of an_prod_pa. Fields CATE1 to
                ' CATE5 receive the category parts: CATE1 always, the others only when their part
                ' is not blank. Every other field keeps the default value of SingoloParametro.
                Dim ListaConfigurazioni As ArrayList = FunzParametriAgg.RecuperaListaConfigurazioneParametriAggDiTabella(DBData, DBDataTran, "an_prod_pa", CStr(True))
                For Each Configurazione As FunzioniParametriAggiuntivi.ConfigurazioneParametroAgg In ListaConfigurazioni
                    Dim Parametro As New FunzioniParametriAggiuntivi.SingoloParametro
                    Parametro.Campo = Configurazione.Campo
                    Parametro.Tipo = Configurazione.Tipo
                    Parametro.Lunghezza = Configurazione.Lunghezza
                    Select Case Configurazione.Campo
                        Case "CATE1"
                            Parametro.Valore = prodPart1
                        Case "CATE2"
                            If Trim(prodPart2) <> "" Then Parametro.Valore = prodPart2
                        Case "CATE3"
                            If Trim(prodPart3) <> "" Then Parametro.Valore = prodPart3
                        Case "CATE4"
                            If Trim(prodPart4) <> "" Then Parametro.Valore = prodPart4
                        Case "CATE5"
                            If Trim(prodPart5) <> "" Then Parametro.Valore = prodPart5
                    End Select
                    ListaParametri.Add(Parametro)
                Next
                ' The parameters are keyed by the new product code. A failure aborts before the
                ' procurement record is written.
                If Not FunzParametriAgg.InserisciParametriAgg(DBData, DBDataTran, "an_prod_pa", FunzioniParametriAggiuntivi.keyType.codice, CodiceProdotto, ListaParametri, True) Then Throw New Exception("er_InserisciParametriAgg_cod_prod_" & CodiceProdotto)
                ' Each new product gets an Acquisto procurement record with a fixed code. This
                ' record is not created when an existing product is reused.
                If Not FunzProdotti.InserisciApprovigionamento(DBData, DBDataTran, CodiceProdotto, FunzioniProdotti.TipologiaApprovigionamentoProdotto.Acquisto, "F001359", True, 0, 0, 0, False, "ACQ", 0, 0, 0, False, False, False, False, 0, True, True, 0, 0, "", "") Then Throw New Exception("er_InserisciApprov_Prod_" & CodiceProdotto)
            End If
            ' The same call with the same parts and dimensions returns the existing code instead
            ' of inserting again.
            Return CodiceProdotto
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Scales Prezzo in place by the dimensions, each multiplied by 0.01. USA2DIMENSIONI is checked
    ''' first and wins over USA3DIMENSIONI. For example, Prezzo 10 with Lun 200 and Lar 150 gives 10
    ''' × 2 × 1.5 = 30. A zero price or any zero dimension used in the product leaves Prezzo
    ''' unchanged.
    ''' </summary>
    Public Sub Jalnenex_CalcolaPrezzo(ByRef Prezzo As Decimal, ByVal DimensLun As Decimal, ByVal DimensLar As Decimal, ByVal DimensAlt As Decimal, ByVal ListaParametri As Dictionary(Of String, String))
        Try
            ' Boolean.Parse throws on any value other than True or False, ignoring case and
            ' surrounding spaces. The exception is logged, and Prezzo is left as it was.
            If ListaParametri.ContainsKey("USA2DIMENSIONI") AndAlso Boolean.Parse(ListaParametri("USA2DIMENSIONI")) Then
                ' The product is computed in Double and converted back to Decimal, so the result
                ' can carry binary rounding.
                If Prezzo <> 0 AndAlso DimensLun <> 0 AndAlso DimensLar <> 0 Then Prezzo = CDec(Convert.ToDouble(Prezzo) * (Convert.ToDouble(DimensLun) * 0.01) * (Convert.ToDouble(DimensLar) * 0.01))
            ElseIf ListaParametri.ContainsKey("USA3DIMENSIONI") AndAlso Boolean.Parse(ListaParametri("USA3DIMENSIONI")) Then
                If Prezzo <> 0 AndAlso DimensLun <> 0 AndAlso DimensLar <> 0 AndAlso DimensAlt <> 0 Then Prezzo = CDec(Convert.ToDouble(Prezzo) * (Convert.ToDouble(DimensLun) * 0.01) * (Convert.ToDouble(DimensLar) * 0.01) * (Convert.ToDouble(DimensAlt) * 0.01))
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Runs the lookup in its own short transaction, which is committed when the read succeeds. Any
    ''' error rolls it back and yields Nessuno. Finally closes the connection even after a failed
    ''' Open.
    ''' </summary>
    Public Function JALNENEX_RecuperaCostoAggiuntivo(ByVal TabellaCateg As String, ByVal CodCateg As String) As FunzioniOfferteVendita.JALNENEX_CostoAggiuntivo
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction
            Dim Costo As FunzioniOfferteVendita.JALNENEX_CostoAggiuntivo = JALNENEX_RecuperaCostoAggiuntivo(DBdata, DBdataTran, TabellaCateg, CodCateg)
            DBdataTran.Commit()
            DBdata.Close()
            Return Costo
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Return FunzioniOfferteVendita.JALNENEX_CostoAggiuntivo.Nessuno
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    Public Function JALNENEX_RecuperaCostoAggiuntivo(ByRef DBdata As OdbcConnection, ByVal TabellaCateg As String, ByVal CodCateg As String) As FunzioniOfferteVendita.JALNENEX_CostoAggiuntivo
        Try
            ' Passing Nothing as the transaction makes the core overload build the command without
            ' one.
            Return JALNENEX_RecuperaCostoAggiuntivo(DBdata, Nothing, TabellaCateg, CodCateg)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return FunzioniOfferteVendita.JALNENEX_CostoAggiuntivo.Nessuno
        End Try
    End Function

    ''' <summary>
    ''' Reads COSTOAGGIUNTIVO for the category code from the table named by TabellaCateg. Only rows
    ''' of the current or shared company with an empty STATO are considered. The table name is
    ''' concatenated into the SQL because ODBC parameters cannot stand for identifiers.
    ''' </summary>
    Public Function JALNENEX_RecuperaCostoAggiuntivo(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal TabellaCateg As String, ByVal CodCateg As String) As FunzioniOfferteVendita.JALNENEX_CostoAggiuntivo
        Try
            Dim Cmd As OdbcCommand = Nothing
            Dim Costo As FunzioniOfferteVendita.JALNENEX_CostoAggiuntivo = FunzioniOfferteVendita.JALNENEX_CostoAggiuntivo.Nessuno
            Dim Sql As String = "SELECT COSTOAGGIUNTIVO from " & TabellaCateg & "  WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='')  "
            Sql = Sql & " AND CODICE=?"
            ' A command may be enlisted only in a transaction that exists, so the two constructors
            ' are chosen by whether one was given.
            If DBDataTran Is Nothing Then
                Cmd = New OdbcCommand(Sql, DBData)
            Else
                Cmd = New OdbcCommand(Sql, DBData, DBDataTran)
            End If
            Cmd.Parameters.AddWithValue("@Ditta", If(Login.Azienda, ""))
            Cmd.Parameters.AddWithValue("@Codice", Trim(CodCateg))
            Dim Risultato As Object = Cmd.ExecuteScalar()
            ' The stored value is converted directly to the enum. A null or blank value keeps
            ' Nessuno, and a value that cannot be converted is logged and also returns Nessuno.
            If Risultato IsNot DBNull.Value AndAlso Risultato IsNot Nothing AndAlso (Risultato & "").trim <> "" Then Costo = CType(Risultato, FunzioniOfferteVendita.JALNENEX_CostoAggiuntivo)
            Return Costo
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return FunzioniOfferteVendita.JALNENEX_CostoAggiuntivo.Nessuno
        End Try
    End Function

    ''' <summary>
    ''' Wraps the export in its own transaction. Any step that fails rolls back the export row, the
    ''' row updates and the outcome change together.
    ''' </summary>
    Public Function InserisciOffertaInTabellaEsportazione(ByVal ChiaveOfferta As Integer, ByVal DataConsRich As Integer) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction
            If Not InserisciOffertaInTabellaEsportazione(DBdata, DBdataTran, ChiaveOfferta, DataConsRich) Then Throw New Exception("er_InserisciOffertaInTabellaEsportazione_" & ChiaveOfferta)
            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' The export table comes from the TABELLATRG parameter of GestioneOfferteVendita. When it is
    ''' missing or blank, nothing is written and True is returned.
    ''' </summary>
    Public Function InserisciOffertaInTabellaEsportazione(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveOfferta As Integer, ByVal DataConsRich As Integer) As Boolean
        Try
            Dim FunzWeb As New FunzioniPegasoWeb(Login)
            Dim Parametri As Dictionary(Of String, String) = Utility.GetParameters("GestioneOfferteVendita", "", True)
            Dim TabellaEsportazione As String = ""
            If Parametri.ContainsKey("TABELLATRG") AndAlso Trim(Parametri("TABELLATRG")) <> "" Then TabellaEsportazione = Trim(Parametri("TABELLATRG"))
            If Trim(TabellaEsportazione) <> "" Then
                ' Queues the offer by recording 'dt_offven', the offer key and the current
                ' timestamp, with DATAELAB left null. Anything other than exactly one inserted row
                ' aborts the export.
                Dim Sql As String = "INSERT INTO " & TabellaEsportazione & "(PWDATA, TABELLA, PARAMETRO, DATAELAB)VALUES(CURRENT_TIMESTAMP,'dt_offven'," & ChiaveOfferta & ",null);"
                Dim Cmd As New OdbcCommand(Sql, DBdata, DBdataTran)
                If Not (Cmd.ExecuteNonQuery() = 1) Then Throw New Exception("er_inserisciintabexport")
                ' The rows are fetched with the filter "1,5" built from CStr(1) and CStr(5).
                Dim Righe As ArrayList = RecuperaRigheOffertaVendita(DBdata, DBdataTran, ChiaveOfferta, True, FunzioniCommenti.ModalitaRestituzioneNota.TextBox, CStr(1) & "," & CStr(5))
                Dim DataConsegna As Integer = 0
                For Each Riga As FunzioniOfferteVendita.RigaOfferta In Righe
                    ' The date is reset for each row, so one row's value never carries over to the
                    ' next.
                    DataConsegna = 0
                    ' Rows that already have a requested delivery date are left untouched.
                    ' Otherwise the planned date is reused when Utility.IsDate accepts it, and in
                    ' any other case the date is computed by CalcolaDataCons from the creation
                    ' date, warehouse, product and quantity.
                    If Not (Riga.DataConsegnaRichiesta > 0) Then
                        If Not Utility.IsDate(CStr(Riga.DataConsegnaPrevista)) Then
                            DataConsegna = FunzWeb.CalcolaDataCons(DBdata, DBdataTran, "dt_offven_rows", Riga.DataCreazioneRiga, DataConsRich, Riga.Magazzino, Riga.Prodotto, Riga.Quantita, True, 0, Nothing, 0)
                        Else
                            DataConsegna = Riga.DataConsegnaPrevista
                        End If
                        ' The row is rewritten with its own values, except that DataConsRich and
                        ' the chosen DataConsegna are passed in. Every other argument comes from
                        ' the row itself, so the order of arguments must match
                        ' ModificaRigaOffertaVendita.
                        If Not ModificaRigaOffertaVendita(DBdata, DBdataTran, Riga.Chiave, Riga.CodiceCliente, Riga.ClienteFatturazione, Riga.Prodotto, DataConsRich, Riga.UnitaMisura, Riga.Quantita, Riga.Prezzo, Riga.Sconto1, Riga.Sconto2, Riga.Sconto3, Riga.Sconto4, Riga.Sconto5, Riga.Sconto6, Riga.Sconto7, Riga.Sconto8, Riga.Sconto9, Riga.ScontoNC, Riga.CodiceIva, Riga.Riferimenti, Riga.DataRiferimenti, Riga.Capozona, Riga.ProvvigioneCapozona, Riga.Agente, Riga.ProvvigioneAgente, Riga.Negozio, Riga.ProvvigioneNegozio, Riga.Magazzino, Riga.Omaggio, False, False, Riga.DescrizioneProdotto, False, Riga.Promozione, Riga.KKit, Riga.dimensLun, Riga.dimensLar, Riga.dimensAlt, Riga.dimensioni, Riga.volume, Riga.Valuta, Riga.UMVendita, Riga.QuantitaVendita, Riga.PrezzoVendita, DataConsegna, Riga.Commessa, Riga.PrezzoNettoListino) Then Throw New Exception("er_ModificaRigaOffertaVendita_" & Riga.Chiave)
                    End If
                Next
                ' The header is refreshed only when a requested date was supplied.
                If DataConsRich <> 0 Then
                    If Not AggiornaTestataOffertaVendita(DBdata, DBdataTran, ChiaveOfferta) Then Throw New Exception("er_AggiornaTestataOffertaVendita")
                End If
                ' The offer is marked Parziale, with today's date as an eight-digit yyyyMMdd
                ' integer.
                If Not SettaEsitoOffertaVendita(DBdata, DBdataTran, ChiaveOfferta, EsitoOffertaVendita.Parziale, CInt(Now.ToString("yyyyMMdd"))) Then Throw New Exception("er_SettaEsitoOffertaVendita_" & ChiaveOfferta)
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#Region "Enumerazioni"
    ''' <summary>
    ''' The values run from 0 for InAttesa to 7 for Scaduta in declaration order. Reordering or
    ''' inserting members changes these numbers wherever they are kept as integers.
    ''' </summary>
    Public Enum EsitoOffertaVendita
        InAttesa
        InElaborazione
        Accettata
        NonAccettata
        Parziale
        CreatoOrdine
        CreataRevisione
        Scaduta
    End Enum

    ''' <summary>
    ''' The values are 0, 1 and 2 in declaration order.
    ''' </summary>
    Public Enum Avanzamento
        NonIniziata
        Parziale
        Completata
    End Enum

#End Region

#Region "Structures"
    ''' <summary>
    ''' Links an attachment record, by its own key, to an offer key and a document code, with a
    ''' description and a document type.
    ''' </summary>
    Public Structure AllegatoOfferta
        Dim Chiave As Integer
        Dim ChiaveOfferta As Integer
        Dim CodiceDocumento As Integer
        Dim Descrizione As String
        Dim TipoDocumento As String
    End Structure
#End Region

End Class
