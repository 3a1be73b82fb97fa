' Rebuilds the fixed-asset cost detail of a supplier invoice and provides the matching delete and
' insert routines for the cost-accounting detail. calcDatiCespFatFor first deletes the invoice's
' existing dt_fatfor_cesp rows. It then groups the invoice lines posted to asset accounts in two
' hashtables that share the same keys, one summing amounts and one summing quantities. Finally it
' inserts one row per group. Every write runs on the caller's connection and transaction, while
' master-data lookups use the separate read connection. Errors are logged and reported as False or
' -1 rather than thrown to the caller.
Imports System.Data.Odbc
Imports System.IO
Imports PWKernel.PositaWeb
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniFattureFornitore

    'In DBTemp non apro mai delle transazioni, DBData funzionano entrambi

#Region " Gestione cespiti "
    ''' <summary>
    ''' Returns True only when the delete and every group insert succeed; any exception is logged
    ''' and turned into False. Nothing is committed or rolled back here, so rows already written
    ''' stay in DBdataTran for the caller to resolve.
    ''' </summary>
    Public Function calcDatiCespFatFor(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ByRef DBdataRead As System.Data.Odbc.OdbcConnection, ByRef objFatFor As TestataFatturaFornitore, ByVal RigheFatturaFornitore As ArrayList, ByVal RigheFatturaAccontoStornate As ArrayList) As Boolean

        Try
            'PWKERNEL_160
            Dim GestioneDitte As Boolean = True
            ' USADITTA defaults to True when it is absent or empty; text that Boolean.Parse
            ' rejects throws and makes the whole method return False.
            Dim Settings As Collections.Generic.Dictionary(Of String, String) = Utility.GetParameters("GestioneCespiti", "", True)
            If Settings.ContainsKey("USADITTA") AndAlso Settings("USADITTA") <> "" Then
                GestioneDitte = Boolean.Parse(Settings("USADITTA"))
            End If

            Dim objFunzioniCespiti As New FunzioniCespiti(Login)
            Dim objFunzioniAnagraficheCoge As New FunzioniAnagraficheCoge(Login)
            Dim objFunzioniPegasoWeb As New FunzioniPegasoWeb(Login)
            Dim objProdotto As FunzioniProdotti.Prodotto
            Dim objCespite As FunzioniCespiti.Cespite
            Dim objFunzioniProdotti As New FunzioniProdotti(Login)
            Dim Conto As FunzioniAnagraficheCoge.Conto
            Dim objFunzioniElementi As New FunzioniElementi(Login)
            Dim ListaCosti As ArrayList
            Dim Cespite As String
            Dim ImportoIva As Decimal
            Dim HashCosti As New Hashtable
            Dim HashContropartite As New Hashtable
            Dim ContoLike As String

            ' Clearing the invoice's earlier rows first lets the calculation be rerun without
            ' duplicating groups.
            If Not calcDatiCespFatFor_DeleteDati(DBdata, DBdataTran, objFatFor.Chiave) Then
                Throw New Exception("er_calcDatiCespFatFor_DeleteDati_" & objFatFor.Chiave) 'PWKERNEL_160
            End If
            objProdotto = New FunzioniProdotti.Prodotto
            objCespite = New FunzioniCespiti.Cespite
            Conto = New FunzioniAnagraficheCoge.Conto
            ListaCosti = Nothing
            Cespite = ""
            ImportoIva = New Decimal
            ContoLike = ""
            '###
            'Creo  HashTable dei costi
            'Key = ContoStandard; Cespite; Costo_Mo_No
            'Value = Importo

            Dim objGestElem As FunzioniElementi.AnagraficaElementi = objFunzioniElementi.PrelevaAnagraficaElementi(DBdataRead, objFatFor.CodiceElemento, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, True, False, False, False)
            ' An empty element code aborts the calculation before any grouping starts.
            If (objGestElem.Codice & "").Trim = "" Then
                Throw New Exception("er_PrelevaAnagraficaElementi_" & objFatFor.CodiceElemento)
            End If

            'PWKERNEL_160

            '###
            For Each RigaFatturaFornitore As Object In RigheFatturaFornitore
                '2016-02-11 aggiunto codice mancanti
                Cespite = ""
                ContoLike = ""
                ' Gift lines are skipped entirely, and so are lines whose standard account is
                ' unknown or is not flagged as an asset account.
                If RigaFatturaFornitore.TipoRiga <> TipoRigaCicloAttivo.Omaggio Then
                    ContoLike = (RigaFatturaFornitore.ContoStandard & "").Trim
                    Conto = objFunzioniAnagraficheCoge.RecuperaConto(DBdataRead, (ContoLike & "").Trim, False)
                    If (Conto.Codice & "").Trim <> "" AndAlso Conto.ContoCespite Then
                        ' Advance invoices use the line's absolute value, other invoices use
                        ' VaTot; both are rounded to 2 decimals away from zero, so 10.125 becomes
                        ' 10.13.
                        If objFatFor.TipoFattura = TipoFatturaFornitore.FatturaAcconto Then
                            ImportoIva = Math.Round(RigaFatturaFornitore.ValoreAssoluto, 2, MidpointRounding.AwayFromZero)
                        Else
                            ImportoIva = Math.Round(RigaFatturaFornitore.VaTot(), 2, MidpointRounding.AwayFromZero)
                        End If
                        ' Only product lines are grouped, so asset-account lines of any other type
                        ' add nothing to the tables.
                        If RigaFatturaFornitore.TipoRiga = TipoRigaCicloAttivo.Prodotto Then
                            '#1
                            objProdotto = objFunzioniProdotti.PrelevaProdotto(DBdataRead, (RigaFatturaFornitore.Prodotto & "").trim, False, False)
                            If (objProdotto.Codice & "").Trim = "" Then
                                Throw New Exception("er_PrelevaProdotto_" & (RigaFatturaFornitore.Prodotto & "").trim)
                            End If
                            ' The asset code comes from the product's asset record only when the
                            ' product is flagged as an asset and that record has a product code.
                            If objProdotto.Cespite Then
                                '#2
                                objCespite = objFunzioniCespiti.PrelevaCespite(DBdataRead, (objProdotto.Codice & "").Trim, GestioneDitte, FunzioniCommenti.ModalitaRestituzioneNota.Html)
                                If (objCespite.CodiceProdotto & "").Trim <> "" Then
                                    Cespite = (objCespite.CodiceProdotto & "").Trim
                                End If
                            End If
                            '#3
                            ListaCosti = objFunzioniCespiti.RecuperaListaCostiFatturaDaChiaveFattura(DBdata, DBdataTran, objFatFor.Chiave, RigaFatturaFornitore.chiave, GestioneDitte)
                            If ListaCosti IsNot Nothing AndAlso ListaCosti.Count > 0 Then
                                For Each obj As FunzioniCespiti.CostoFattura In ListaCosti
                                    ' The key is "account;asset;flag", where the flag is the
                                    ' Boolean's ToString ("True" or "False"). Each cost entry adds
                                    ' the line's whole rounded amount to its group, so two entries
                                    ' with the same key add it twice.
                                    If HashCosti.ContainsKey((RigaFatturaFornitore.contostandard & "").Trim & ";" & (obj.Cespite & "").Trim & ";" & obj.CostoAggiuntivo.ToString) Then
                                        HashCosti((RigaFatturaFornitore.contostandard & "").Trim & ";" & (obj.Cespite & "").Trim & ";" & obj.CostoAggiuntivo.ToString) += ImportoIva
                                    Else
                                        HashCosti.Add((RigaFatturaFornitore.contostandard & "").Trim & ";" & (obj.Cespite & "").Trim & ";" & obj.CostoAggiuntivo.ToString, ImportoIva)
                                    End If
                                    ' The quantity table is filled with exactly the same keys as
                                    ' the amount table, which guarantees the lookup by key at
                                    ' insert time finds a value.
                                    If HashContropartite.ContainsKey((RigaFatturaFornitore.contostandard & "").Trim & ";" & (obj.Cespite & "").Trim & ";" & obj.CostoAggiuntivo.ToString) Then
                                        HashContropartite((RigaFatturaFornitore.contostandard & "").Trim & ";" & (obj.Cespite & "").Trim & ";" & obj.CostoAggiuntivo.ToString) += RigaFatturaFornitore.Quantita
                                    Else
                                        HashContropartite.Add((RigaFatturaFornitore.contostandard & "").Trim & ";" & (obj.Cespite & "").Trim & ";" & obj.CostoAggiuntivo.ToString, RigaFatturaFornitore.Quantita)
                                    End If
                                    If (Cespite & "").Trim = "" Then Cespite = obj.Cespite
                                Next
                            Else
                                '### questa parte permette di inserire le righe di costo anche con costo=0
                                If HashCosti.ContainsKey((RigaFatturaFornitore.contostandard & "").Trim & ";" & (Cespite & "").Trim & ";false") Then
                                    HashCosti((RigaFatturaFornitore.contostandard & "").Trim & ";" & (Cespite & "").Trim & ";false") += ImportoIva
                                Else
                                    HashCosti.Add((RigaFatturaFornitore.contostandard & "").Trim & ";" & (Cespite & "").Trim & ";false", ImportoIva)
                                End If
                                If HashContropartite.ContainsKey((RigaFatturaFornitore.contostandard & "").Trim & ";" & (Cespite & "").Trim & ";false") Then
                                    HashContropartite((RigaFatturaFornitore.contostandard & "").Trim & ";" & (Cespite & "").Trim & ";false") += RigaFatturaFornitore.Quantita
                                Else
                                    HashContropartite.Add((RigaFatturaFornitore.contostandard & "").Trim & ";" & (Cespite & "").Trim & ";false", RigaFatturaFornitore.Quantita)
                                End If
                                '###
                            End If
                        End If
                    End If
                End If
            Next
            Dim Costo As Boolean = False
            ' Each group becomes one row: the key's first and second parts are the account and the
            ' asset, and the quantity is read from the parallel table.
            For Each objagg As DictionaryEntry In HashCosti
                'PWKERNEL_160
                Costo = False
                'PWKERNEL_178
                If (objagg.Key.ToString.Split(";"c)(2) & "").Trim <> "" Then
                    Costo = CBool((objagg.Key.ToString.Split(";"c)(2) & "").Trim)
                End If
                '
                If Not calcDatiCespFatFor_insertDati(DBdata, DBdataTran, objFatFor.Chiave, (objagg.Key.ToString.Split(";"c)(0) & "").Trim, (objagg.Key.ToString.Split(";"c)(1) & "").Trim, CDec(HashContropartite(objagg.Key)), CDec(objagg.Value), Costo) > 0 Then
                    'PWKERNEL_169
                    Throw New Exception("er_calcDatiCespFatFor_insertDati_KFatt_" & objFatFor.Chiave)
                End If
            Next

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Removes the invoice's asset rows for the current company, including rows whose company is
    ''' null or empty. Zero rows deleted is normal on a first calculation; only a negative count is
    ''' treated as an error.
    ''' </summary>
    Private Function calcDatiCespFatFor_DeleteDati(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ByVal KFattura As Integer) As Boolean

        Try
            'PWKERNEL_160
            Dim strSql As String = "DELETE FROM dt_fatfor_cesp WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND KFATTURA=" & KFattura
            Dim objCmd As New OdbcCommand(strSql, DBdata, DBdataTran)
            objCmd.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            If objCmd.ExecuteNonQuery < 0 Then
                Throw New Exception("er_DELETE_dt_fatfor_cesp_" & KFattura)
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Same scoping as the asset delete, applied to the cost-accounting detail table: rows for the
    ''' current company or with no company, for the given invoice.
    ''' </summary>
    Private Function calcDatiCOANFatFor_DeleteDati(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ByVal KFattura As Integer) As Boolean

        Try
            Dim strSql As String = "DELETE FROM dt_fatfor_coan WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND KFATTURA=" & KFattura
            Dim objCmd As New OdbcCommand(strSql, DBdata, DBdataTran)
            objCmd.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            If objCmd.ExecuteNonQuery < 0 Then
                Throw New Exception("er_DELETE_dt_fatfor_coan_" & KFattura)
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Inserts one cost-accounting row and returns its key, 0 if the key cannot be read back, or -1
    ''' on any failure including an invalid license.
    ''' </summary>
    Private Function calcDatiCOANFatFor_insertDati(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ByVal kFattura As Integer, ByVal contoClie As String, ByVal ControPartita As String, ByVal CentroDiCosto As String, ByVal VoceDiCosto As String, ByVal Importo As Decimal, ByVal ImportoVA As Decimal, ByVal DataCompetenza As Integer) As Integer

        Try
            'PWKERNEL_154
            If Login.validLicense = False Then
                Throw New Exception("er_validLicense")
            End If

            Dim strSql As String = "INSERT INTO dt_fatfor_coan (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,"
            strSql &= "KFATTURA,CONTOCLIE,CONTROPARTITA,CENTRODICOSTO,VOCEDICOSTO,IMPORTO,IMPORTOVA,DATACOMPETENZA)"
            ' Positional parameters are filled in order: session ID as USERINUSE, then user as
            ' PWUTENTE, then application as PWPROGRAMMA. INUSE is 0, and PRGINUSE and STATO are
            ' empty.
            strSql &= " VALUES(0,?,'',"
            strSql &= "CURRENT_TIMESTAMP,?,?,"
            strSql &= "'" & Utility.ValidateString(Login.Azienda, MatchType.SqlString) & "','',"
            ' The new key is computed inside the statement as the table's maximum plus one, or 1
            ' on an empty table, e.g. max 41 gives 42.
            strSql &= "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_fatfor_coan AS NEWK),"
            strSql &= kFattura & ","
            strSql &= "'" & Utility.ValidateString(contoClie, MatchType.SqlString) & "',"
            strSql &= "'" & Utility.ValidateString(ControPartita, MatchType.SqlString) & "',"
            strSql &= "'" & Utility.ValidateString(CentroDiCosto, MatchType.SqlString) & "',"
            strSql &= "'" & Utility.ValidateString(VoceDiCosto, MatchType.SqlString) & "',"
            ' Math.Round without a mode rounds half to even, so 2.345 gives 2.34. Replacing the
            ' comma keeps the SQL literal valid when the current culture formats decimals with a
            ' comma.
            strSql &= Math.Round(Importo, 2).ToString.Replace(",", ".") & ","
            strSql &= Math.Round(ImportoVA, 2).ToString.Replace(",", ".") & ","
            strSql &= DataCompetenza & ")"
            Dim objcmd As New OdbcCommand(strSql, DBdata, DBdataTran)
            objcmd.Parameters.AddWithValue("@USERINUSE", Login.SessionID & "")
            objcmd.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
            objcmd.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            ' Anything other than exactly one inserted row is treated as a failure.
            If objcmd.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_insert_dt_fatfor_coan")
            End If

            Dim ChiaveRow As Integer = 0
            ' The key is read back as the highest key carrying this session ID, which matches the
            ' row just inserted as long as the session's latest insert holds the highest key; an
            ' empty result leaves 0.
            strSql = "SELECT MAX(CHIAVE) FROM dt_fatfor_coan WHERE USERINUSE=?"
            objcmd = New OdbcCommand(strSql, DBdata, DBdataTran)
            objcmd.Parameters.AddWithValue("@USERINUSE", Login.SessionID & "")
            Dim strChiaveRow As String = objcmd.ExecuteScalar & ""
            If strChiaveRow <> "" Then ChiaveRow = Integer.Parse(strChiaveRow)

            Return ChiaveRow

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try

    End Function
#End Region

End Class
