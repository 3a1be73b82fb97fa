' Imports one received delivery note from the garrorel_ddtfor_btsis staging tables (head, rows,
' pagg) into a supplier DDT document, and looks up alternative product codes in
' elrelin_an_prod_cdalt. The import reads the joined staging data and creates the document header.
' It builds up to five lines from numbered columns and inserts them with their accounts, then adds
' the note and the extra parameters. It then marks the staging head as imported and purges other
' staging notes with the same number, supplier and date. Each lookup has three overloads: one
' opens its own connection, one takes a connection, and one takes a connection and a transaction
' and runs the query, with the first two delegating to it. Errors are logged and returned as -1,
' Nothing or False instead of being rethrown.
Imports TelnoVan
Imports System.Web
Imports System.Web.UI.WebControls
Imports Ionic.Zip

Imports System.Data.Odbc
Imports System.IO

Imports TelnoVan.TelnoVan
Imports PWKernel.FunzioniDDTFornitore
Imports PWPasswordManager.PWPasswordManager
Imports System.Security.Cryptography
Imports PWKernel.FunzioniCommenti
Imports PWKernel.FunzioniMagazzino
Imports System.Xml.XPath
Imports PWKernel.FunzioniFiles
Imports PWKernel.FunzioniParametriAggiuntivi
Imports PWKernel.FunzioniImpiantoProduzione
Imports PWKernel.FunzioniPrimaNotaMAG
Imports PWKernel.FunzioniPegasoWeb
Imports PWKernel.FunzioniImportazions
Imports PWKernel.FunzioniProdottoAlternativoElrelin
Imports PWKernel.FunzioniListini.ParamListini

Partial Public Class FunzioniMigrazioniDati


#Region "Importazione DDT in entrata da BTSys"

    ''' <summary>
    ''' Imports one received delivery note, identified by the key of its row in
    ''' garrorel_ddtfor_btsis_head, inside the caller's transaction. Returns the number of the created
    ''' document, or -1 on any exception. Only the unit-of-measure error path rolls back here; on
    ''' exceptions, committing or rolling back is left to the caller.
    ''' </summary>
    Public Function BTSYS_ConfermaSingolaBollaIngresso(ByRef DBdataRead As OdbcConnection, ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal kTestata As String) As Integer
        ' Declared outside the Try so the Catch can close it if an exception leaves it open on the
        ' caller's connection.
        Dim DBRead As OdbcDataReader = Nothing
        Try
            Dim clsFuncProdotti As New FunzioniElementi(Login)
            Dim clsFuncListini As New FunzioniListini(Login)
            Dim clsProdotti As New FunzioniProdotti(Login)
            Dim clsDDTFornitore As New FunzioniDDTFornitore(Login)
            Dim clsFuncDDTFor As New FunzioniMagazzino(Login)
            Dim clsFuncAnag As New FunzioniAnagrafiche(Login)
            Dim clsWeb As New FunzioniPegasoWeb(Login)

            Dim anag As New FunzioniElementi.AnagraficaElementi
            Dim mag As New FunzioniMagazzino.Magazzino
            Dim prod As New FunzioniProdotti.Prodotto
            ' Despite its name, True means failure: it is set only when a line's unit of measure
            ' cannot be converted, and after the loop it selects the rollback branch instead of
            ' the success branch.
            Dim esito As Boolean = False
            Dim strErrore As String = ""
            ' Stays 0 if the key matches no head row; the loop then never runs, and the success
            ' branch's UPDATE affects 0 rows, throws, and the function returns -1.
            Dim NewNumDoc As Integer = 0

            Dim kBollaFor As String
            Dim dataDoc As String
            '--------------------------------------------------------
            'Valorizzazione campi su tabella garrorel_ddtfor_btsis_head nella variabile Class.strRes
            '-----------------------------------------------------------
            kBollaFor = ""
            dataDoc = ""
            ' The left joins keep the head row even without a rows record. Each joined row carries
            ' all line columns and creates its own header, so NewNumDoc ends up holding the last
            ' document created.
            Dim strSql As String = "select * from (garrorel_ddtfor_btsis_head"
            strSql = strSql & " left join garrorel_ddtfor_btsis_rows "
            strSql = strSql & " on garrorel_ddtfor_btsis_head.chiave=garrorel_ddtfor_btsis_rows.ktestata)"
            strSql = strSql & "left join garrorel_ddtfor_btsis_pagg on garrorel_ddtfor_btsis_rows.ktestata = garrorel_ddtfor_btsis_pagg.ktestata"
            strSql = strSql & " WHERE garrorel_ddtfor_btsis_head.CHIAVE=?"

            Dim comando As New OdbcCommand(strSql, DBData, DBDataTran)
            ' The key is trimmed and converted with CInt; a non-numeric key throws here and ends
            ' as -1 through the Catch.
            comando.Parameters.AddWithValue("@CHIAVE", CInt((kTestata & "").Trim))
            DBRead = comando.ExecuteReader
            Do While DBRead.Read
                ' The supplier is looked up by cod_for with address retrieval disabled; an empty
                ' Codice is the not-found signal.
                anag = clsFuncProdotti.PrelevaAnagraficaElementi(DBData, DBDataTran, DBRead("cod_for"), FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, False, False, False, False)
                If anag.Codice = "" Then Throw New Exception("er_PrelevaAnagraficaElementi_" & DBRead("cod_for"))
                kBollaFor = DBRead("nr_bolla")
                dataDoc = DBRead("data")
                Dim CodMag As String = ""
                Dim CodClieAlt As String = ""
                Dim impianto As FunzioniAnagrafiche.ImpiantoProduzione = Nothing
                ' The warehouse comes from the production plant named by id_imp when one is given,
                ' otherwise from the MAGAZZINOPRINCIPALE company parameter; if both are blank,
                ' CodMag stays "".
                If (DBRead("id_imp") & "").trim <> "" Then
                    impianto = clsFuncAnag.RecuperaImpiantoProduzione(DBData, DBDataTran, (DBRead("id_imp") & "").trim)
                    If (impianto.Codice & "").trim = "" Then Throw New Exception("er_RecuperaImpiantoProduzione_" & DBRead("id_imp"))
                    CodMag = impianto.CodMagazzino
                End If
                If (CodMag & "").trim = "" Then
                    If Login.ParametriAziendali.ContainsKey("MAGAZZINOPRINCIPALE") AndAlso (Login.ParametriAziendali("MAGAZZINOPRINCIPALE") & "").trim <> "" Then
                    CodMag = Login.ParametriAziendali("MAGAZZINOPRINCIPALE")
                    End If
                End If

                Dim descrizione As String = ""
                Dim Qta As Integer = 0
                Dim NrColli As Integer = 0
                Dim Peso As Decimal = 0D
                Dim ContrassegnoDDT As Integer = 0
                Dim QtaPezziLotti As Integer = 0
                Dim NotaSpedizione As String = ""

                ' nr_bolla becomes the supplier document number and the staging data value is
                ' passed for both date arguments; the returned number is the key for every later
                ' insert on this document.
                NewNumDoc = clsDDTFornitore.CreaTestataDDTFornitore(DBData, DBDataTran, kBollaFor, dataDoc, anag.Codice, DBRead("causaleacq"), CodClieAlt, CodMag,
                                                                    FunzioniDDTFornitore.Triangolazione.Nessuna, "", dataDoc, DBRead("cod_pag"), "", "", 0, 0, "",
                                                                    FunzioniDDTFornitore.MaterialeInEntrata.Normale, "", "", "", 0, 0, "", "", "", 0D, 0D, 0D)

                If NewNumDoc <= 0 Then
                    Throw New Exception("er_CreaTestataDDTFornitore_" & kTestata)
                End If
                Dim elencoRighe As New ArrayList()
                ' Lines are stored in column groups suffixed 01 to 05. For example, i = 3 gives
                ' "03" and reads cd_prd03, tp_prd03, un_prd03 and ps_prd03. A slot with a null or
                ' empty product code is skipped.
                For i As Integer = 1 To 5
                    Dim numRigaStr As String = i.ToString.PadLeft(2, "0"c)
                    If DBRead("cd_prd" & numRigaStr) Is DBNull.Value OrElse DBRead("cd_prd" & numRigaStr).ToString = "" Then
                    Else
                        Dim riga As New BTSYS_RigaDaIns
                        riga.CodProd = DBRead("cd_prd" & numRigaStr)
                        ' The catalog description is used when the product exists; otherwise the
                        ' line falls back to nome_frm from the staging row.
                        Dim prodBT As FunzioniProdotti.Prodotto = clsProdotti.PrelevaProdotto(DBData, DBDataTran, riga.CodProd, False, False)
                        If ((prodBT.Codice) & "").Trim <> "" Then
                            riga.DescProd = prodBT.Descrizione
                        Else
                            riga.DescProd = DBRead("nome_frm").ToString().Trim
                        End If
                        riga.Tipo = DBRead("tp_prd" & numRigaStr)
                        riga.UM = DBRead("un_prd" & numRigaStr)
                        ' ps_prd is read as the quantity; a null value makes CDec throw, which
                        ' ends the import as -1.
                        riga.Quantita = CDec(DBRead("ps_prd" & numRigaStr))
                        ' Conversion runs only when the trimmed staging unit differs from the
                        ' product's unit, and BTSYS_ConvertiUM's result decides acceptance. On
                        ' failure, Exit For leaves the slot loop and the Exit Do below leaves the
                        ' row loop.
                        If (prodBT.UnitaMisura & "").Trim <> (riga.UM & "").Trim Then
                            If Not BTSYS_ConvertiUM(riga, prodBT) Then
                                esito = True
                                strErrore = "un_prd " & DBRead("un_prd" & numRigaStr) & " unita misura non valida con prodotto"
                                Exit For
                            End If
                        End If
                        riga.Nota = ""
                        elencoRighe.Add(riga)
                    End If
                Next
                If esito Then Exit Do 'Esce dal ciclo do per andare sul rollback

                ' Lines are written only after all five slots have been checked, so a unit failure
                ' stops before any line of this document is inserted.
                For Each riga As BTSYS_RigaDaIns In elencoRighe
                    ' The product is fetched again here, and a missing product is an error; the
                    ' earlier lookup only chose the description.
                    prod = clsProdotti.PrelevaProdotto(DBData, DBDataTran, riga.CodProd, False, False)
                    If prod.Codice = "" Then Throw New Exception("er_PrelevaProdotto_" & riga.CodProd)

                    Dim codiceContoAcquisto As String = ""
                    Dim codiceContoRicavo As String = ""
                    ' Accounts are derived from the purchase causale, the product, the warehouse
                    ' and the supplier; the two account variables passed in are the ones later
                    ' given to InserisciRigaDDTFor.
                    If Not clsWeb.CalcolaContiCont(DBData, DBDataTran, FunzioniAnagrafiche.TipoCausale.Acquisto, TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto, "", codiceContoRicavo, codiceContoAcquisto,
                                                   prod.Codice, CodMag, DBRead("causaleacq"), False, False, anag.Codice) Then Throw New Exception("er_CalcolaContiCont")
                    ' A positive return means the line was inserted; zero or negative aborts the
                    ' import.
                    Dim esitoRiga As Integer = clsDDTFornitore.InserisciRigaDDTFor(DBdataRead, DBData, DBDataTran, NewNumDoc, CodMag, prod.Codice,
                                                                    riga.UM, riga.Quantita, 0, TelnoVan.TelnoVan.TipoOrdine.NonGestito, 0, False, "", 0, False, 0, 0, FunzioniControlloQualita.TipoLotto.nd, "", Nothing, Nothing, True, False, prod.Descrizione,
                                                                    TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto, "", 0, codiceContoAcquisto, codiceContoRicavo, 0, False, False, New ArrayList, Nothing, False, False,
                                                                    FunzioniMagazzino.ComportamentoCausale.NonImpostato, False, 0, 0, 0, "")
                    If esitoRiga <= 0 Then Throw New Exception("er_InserisciRigaDDTFornitore_" & kTestata & "_" & riga.CodProd)
                Next

                ' The staging note becomes a "FONDO" user note on the header, and only when it is
                ' not blank.
                If (DBRead("nota") & "").ToString.Trim <> "" Then
                    If Not clsDDTFornitore.InserisciNotaTestataDDTFornitore(DBData, DBDataTran, NewNumDoc, DBRead("nota"), "FONDO", "", 0, FunzioniCommenti.TipoNota.Utente) Then Throw New Exception("er_InserisciNotaTestataDDTFornitore_" & NewNumDoc)
                End If
                'invio parametri aggiuntivi
                Dim clsParAgg As New FunzioniParametriAggiuntivi(Login)
                Dim datiTestata As New ArrayList
                ' Each configured field of dt_ddtfor_head_pa is read from the joined staging row
                ' under the same column name, so every configured Campo must exist as a column of
                ' the query above or DBRead throws.
                Dim listaTestata As ArrayList = clsParAgg.RecuperaListaConfigurazioneParametriAggDiTabella("dt_ddtfor_head_pa", True)
                For Each configItem As FunzioniParametriAggiuntivi.ConfigurazioneParametroAgg In listaTestata
                    Dim parametro As New FunzioniParametriAggiuntivi.SingoloParametro()
                    parametro.Campo = configItem.Campo
                    parametro.Tipo = configItem.Tipo
                    parametro.Valore = (DBRead(configItem.Campo).ToString & "").Trim
                    parametro.Lunghezza = configItem.Lunghezza
                    datiTestata.Add(parametro)
                Next
                ' The extra parameters are keyed by the new document number.
                If Not clsParAgg.InserisciParametriAgg(DBData, DBDataTran, "dt_ddtfor_head_pa", FunzioniParametriAggiuntivi.keyType.chiave, NewNumDoc, datiTestata, True) Then Throw New Exception("er_InserisciParametriAgg_" & NewNumDoc)
                ' The header update runs last, after the lines, the note and the parameters exist.
                If Not clsDDTFornitore.AggiornaTestataDDTFornitore(DBData, DBDataTran, NewNumDoc) Then Throw New Exception("er_AggiornaTestataDDTFornitore_" & NewNumDoc & "_" & kTestata)
            Loop
            ' The reader is closed before any further command is issued on the same connection.
            DBRead.Close()

            If esito Then
                DBDataTran.Rollback() 'nn ci sono bolle completamente da creare, adesso solo errore
                ' Because DBDataTran is ByRef, the caller sees Nothing after the rollback; the
                ' following UPDATE therefore runs on the connection without a transaction.
                DBDataTran = Nothing
                ' 0 tells the caller the note was rejected for a unit error, as distinct from -1
                ' for an exception.
                NewNumDoc = 0
                'aggiornamento esito e messaggio di errore
                strSql = "UPDATE garrorel_ddtfor_btsis_rows"
                ' The error text is escaped with ValidateString before being embedded in the SQL
                ' literal.
                strSql = strSql & " SET NOTAESITO='" & Utility.ValidateString(strErrore, TelnoVan.TelnoVan.MatchType.LikeNoString) & "'"
                strSql = strSql & ", ESITO=" & CInt(EsitoImportBtSys.ConErrori)
                strSql = strSql & " WHERE KTESTATA=?"
                comando = New OdbcCommand(strSql, DBData)
                comando.Parameters.AddWithValue("@KTESTATA", CInt((kTestata & "").Trim))
                ' Exactly one rows record must match the key; zero or several affected rows raise
                ' an exception.
                If comando.ExecuteNonQuery <> 1 Then Throw New Exception("er_Update_TestataScambioBTSys_" & kTestata)
                'imposta errore anche nella testata
                If Not BTSYS_AggiornaHeadEsito(DBData, DBDataTran, (kTestata & "").Trim, "garrorel_ddtfor_btsis") Then Throw New Exception("er_BTSYS_AggiornaHeadEsito_garrorel_ddtfor_btsis_" & kTestata)
            Else
                strSql = "UPDATE garrorel_ddtfor_btsis_head"
                strSql = strSql & " SET NOTAESITO='', ESITO=" & CInt(EsitoImportBtSys.Importato)
                ' DATAIMPORT is written as an eight-digit yyyyMMdd number built from the current
                ' local date.
                strSql = strSql & ", DATAIMPORT=" & System.DateTime.Now.ToString("yyyyMMdd")
                ' CHIAVEPEGASO links the staging head to the document just created.
                strSql = strSql & ", CHIAVEPEGASO=" & NewNumDoc
                strSql = strSql & " WHERE CHIAVE=?"
                comando = New OdbcCommand(strSql, DBData, DBDataTran)
                comando.Parameters.AddWithValue("@CHIAVE", CInt((kTestata & "").Trim))
                If comando.ExecuteNonQuery <> 1 Then Throw New Exception("er_Update_TestataScambioBTSys_" & kTestata)

                'Marcare tutte le altre bolle da eliminare
                strSql = "SELECT CHIAVE " & _
                                " FROM  garrorel_ddtfor_btsis_head" & _
                                " WHERE CHIAVE<>? AND nr_bolla=? and cod_for=? and data=?"
                ' Finds the other staging heads with the same note number, supplier code and date;
                ' the date is compared as an Integer via CInt(dataDoc).
                comando = New OdbcCommand(strSql, DBData, DBDataTran)
                comando.Parameters.AddWithValue("@CHIAVE", CInt((kTestata & "").Trim))
                comando.Parameters.AddWithValue("@nr_bolla", kBollaFor & "")
                comando.Parameters.AddWithValue("@cod_for", anag.Codice & "")
                comando.Parameters.AddWithValue("@data", CInt(dataDoc))
                Dim adapter As New OdbcDataAdapter(comando)
                Dim tableAltreBolle As New DataTable
                adapter.Fill(tableAltreBolle)
                Dim elencoPK As Collections.Specialized.StringCollection = Nothing
                ' For each duplicate, its rows and pagg records are removed by KTESTATA first,
                ' then the head by CHIAVE, reusing the single-entry key collection.
                For Each r In tableAltreBolle.Rows
                    elencoPK = New Collections.Specialized.StringCollection()
                    elencoPK.Add("KTESTATA=" & (r("CHIAVE") & "").trim)
                    ' Only a negative result counts as failure, so a duplicate with no rows or
                    ' pagg records is still accepted.
                    If Utility.DeleteRecord(DBData, DBDataTran, "garrorel_ddtfor_btsis_rows", elencoPK, True) < 0 Then Throw New Exception("er_eliminaRigheImport")
                    If Utility.DeleteRecord(DBData, DBDataTran, "garrorel_ddtfor_btsis_pagg", elencoPK, True) < 0 Then Throw New Exception("er_eliminaPAGGImport")
                    elencoPK(0) = "CHIAVE=" & (r("CHIAVE") & "").trim
                    If Utility.DeleteRecord(DBData, DBDataTran, "garrorel_ddtfor_btsis_head", elencoPK, True) < 0 Then Throw New Exception("er_eliminaTestataImport")
                Next
                ' BTSYS_AggiornaHeadEsito is called in both branches with the same trimmed key and
                ' table prefix.
                If Not BTSYS_AggiornaHeadEsito(DBData, DBDataTran, (kTestata & "").Trim, "garrorel_ddtfor_btsis") Then Throw New Exception("er_BTSYS_AggiornaHeadEsito_garrorel_ddtfor_btsis_" & (kTestata & "").Trim)
            End If
            Return NewNumDoc
        Catch ex As Exception
            ' Only the reader is cleaned up here; the transaction is left for the caller to commit
            ' or roll back.
            If DBRead IsNot Nothing AndAlso Not DBRead.IsClosed Then DBRead.Close()
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

#End Region

#Region "FUNZIONI_PER_RICERCA_CODP_IN_FORMAT "

    ''' <summary>
    ''' Maps the current reader row into the structure by column name; a missing column or a failed
    ''' conversion returns Nothing after logging.
    ''' </summary>
    Private Function RiempiStrutturaCodiceAltProdTorravex(ByVal DBRead As IDataReader) As CodiceAltProdTorravex
        Try
            Dim result As New CodiceAltProdTorravex
            result.Stato = DBRead("STATO")
            result.CodClie = DBRead("CODCLIE")
            result.CodProd = DBRead("CODICEPRODOTTO")
            result.CodAlternativo = DBRead("CODICEALTERNATIVO")
            result.QtaDaMov = DBRead("QTADAMOV")
            result.DataUltAgg = DBRead("DATAULTAGGMOV")
            result.QtaPzConf = DBRead("QTAPZCONF")
            result.Valore = DBRead("VALORE")
            Return result
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection from Login.DBAziendaString and queries without a transaction;
    ''' Finally closes the connection on every path.
    ''' </summary>
    Public Function RecuperaProdottoAlternativoTorravex(ByVal CodClie As String, ByVal CodProd As String, ByVal CodAlternativo As String) As CodiceAltProdTorravex
        Dim DBdata As New OdbcConnection
        Try
            Dim result As CodiceAltProdTorravex
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim DBTran As OdbcTransaction = Nothing
            result = RecuperaProdottoAlternativoTorravex(DBdata, DBTran, CodClie, CodProd, CodAlternativo)
            DBdata.Close()
            Return result
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()

        End Try
    End Function
    ''' <summary>
    ''' Uses the caller's open connection and passes a Nothing transaction to the worker overload.
    ''' </summary>
    Public Function RecuperaProdottoAlternativoTorravex(ByRef DBdata As OdbcConnection, ByVal CodClie As String, ByVal CodProd As String, ByVal CodAlternativo As String) As CodiceAltProdTorravex
        Try
            Dim result As CodiceAltProdTorravex
            Dim DBTran As OdbcTransaction = Nothing
            result = RecuperaProdottoAlternativoTorravex(DBdata, DBTran, CodClie, CodProd, CodAlternativo)
            Return result
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Matches rows for the current company or with a blank DITTA, filtered by client, product and
    ''' alternative code. If no row matches, an empty new structure is returned, not Nothing; if
    ''' several match, the last one read wins.
    ''' </summary>
    Public Function RecuperaProdottoAlternativoTorravex(ByRef DBdata As OdbcConnection, ByRef DBTran As OdbcTransaction, ByVal CodClie As String, ByVal CodProd As String, ByVal CodAlternativo As String) As CodiceAltProdTorravex
        Try
            Dim result As New CodiceAltProdTorravex
            Dim strSql As String = "SELECT * FROM elrelin_an_prod_cdalt WHERE (DITTA='' OR DITTA=?) "
            ' Only DITTA is a bound parameter; the three codes are escaped with ValidateString and
            ' concatenated into the SQL.
            strSql = strSql & " AND CODCLIE='" & Utility.ValidateString(CodClie & "", TelnoVan.TelnoVan.MatchType.LikeNoString) & "' "
            strSql = strSql & " AND CODICEPRODOTTO='" & Utility.ValidateString(CodProd & "", TelnoVan.TelnoVan.MatchType.LikeNoString) & "' "
            strSql = strSql & " AND CODICEALTERNATIVO='" & Utility.ValidateString(CodAlternativo & "", TelnoVan.TelnoVan.MatchType.LikeNoString) & "' "
            Dim Comando As OdbcCommand
            ' The transaction is attached only when one is supplied, so the same worker serves
            ' both the transactional and plain overloads.
            If Not DBTran Is Nothing Then
                Comando = New OdbcCommand(strSql, DBdata, DBTran)
            Else
                Comando = New OdbcCommand(strSql, DBdata)
            End If
            Comando.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            Dim Adapter As New OdbcDataAdapter(Comando)
            Dim Table As New DataTable
            Adapter.Fill(Table)
            ' The rows are buffered into a DataTable first, so no live reader stays open on the
            ' caller's connection.
            Dim DBRead As IDataReader = Table.CreateDataReader
            While DBRead.Read
                result = RiempiStrutturaCodiceAltProdTorravex(DBRead)
            End While
            DBRead.Close()
            Return result
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same pattern as the lookup above: it opens its own connection, delegates to the worker, and
    ''' closes the connection in Finally.
    ''' </summary>
    Public Function RecuperaCodProdAlternativo(ByVal CodClie As String, ByVal CodProd As String) As String
        Dim DBdata As New OdbcConnection
        Try
            Dim result As String
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim DBTran As OdbcTransaction = Nothing
            result = RecuperaCodProdAlternativo(DBdata, DBTran, CodClie, CodProd)
            DBdata.Close()
            Return result
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()

        End Try
    End Function

    Public Function RecuperaCodProdAlternativo(ByRef DBdata As OdbcConnection, ByVal CodClie As String, ByVal CodProd As String) As String
        Try
            Dim result As String
            Dim DBTran As OdbcTransaction = Nothing
            result = RecuperaCodProdAlternativo(DBdata, DBTran, CodClie, CodProd)
            Return result
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the alternative code of the last matching row, "" when none matches, and Nothing on
    ''' an exception, which lets callers tell "not found" from "failed".
    ''' </summary>
    Public Function RecuperaCodProdAlternativo(ByRef DBdata As OdbcConnection, ByRef DBTran As OdbcTransaction, ByVal CodClie As String, ByVal CodProd As String) As String
        Try
            Dim result As String = ""
            Dim strSql As String = "SELECT CODICEALTERNATIVO FROM elrelin_an_prod_cdalt WHERE (DITTA='' OR DITTA=?) "
            strSql = strSql & " AND CODCLIE='" & Utility.ValidateString(CodClie & "", TelnoVan.TelnoVan.MatchType.LikeNoString) & "' "
            strSql = strSql & " AND CODICEPRODOTTO='" & Utility.ValidateString(CodProd & "", TelnoVan.TelnoVan.MatchType.LikeNoString) & "' "
            Dim Comando As OdbcCommand
            If Not DBTran Is Nothing Then
                Comando = New OdbcCommand(strSql, DBdata, DBTran)
            Else
                Comando = New OdbcCommand(strSql, DBdata)
            End If
            Comando.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            Dim Adapter As New OdbcDataAdapter(Comando)
            Dim Table As New DataTable
            Adapter.Fill(Table)
            Dim DBRead As IDataReader = Table.CreateDataReader
            While DBRead.Read
                result = (DBRead("CODICEALTERNATIVO") & "").trim
            End While
            DBRead.Close()
            Return result
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    'funzione da usare per annullare il codice alternativo
    Public Function AnnullaProdAltElrelin(ByVal CodClie As String, ByVal CodProd As String, ByVal CodAlternativo As String) As Boolean
        ' Runs the five-argument AnnullaProdAltElrelin inside a transaction it owns. It commits
        ' only when that call returns True, rolls back on any exception, and logs under "PWNET"
        ' rather than the logged-in user.
        Dim DBdata As New OdbcConnection
        Dim DBTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBTran = DBdata.BeginTransaction
            If Not AnnullaProdAltElrelin(DBdata, DBTran, CodClie, CodProd, CodAlternativo) Then Throw New Exception("er_AnnullaProdAltElrelin_CodClie_" & CodClie & "_Prod_" & CodProd & "codPRodAlt_" & _
                                                                                                                  CodAlternativo)
            DBTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            If Not DBTran Is Nothing Then DBTran.Rollback()
            Utility.LogRecord(ex, "PWNET")
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

#End Region


End Class
