' Imports one product from the source database reached through the DBAS400 connection into the
' local company product registry (an_prod) and keeps the two in line. The two public wrapper
' overloads open what is needed and own the transaction. The core overload does the work without
' committing: it reads the source row, updates or inserts the product, then writes the four
' additional parameters, the notes and the bill of materials, and finally aligns the cancelled
' state. The StringCollection passed through every overload records the codes already handled, so
' a code reached again in the same run is skipped. A private helper reads continent and area data
' for a nation code.
Imports System.Data
Imports System.Data.Odbc
Imports System
Imports Microsoft.VisualBasic
Imports Microsoft.VisualBasic.FileIO
Imports TelnoVan.TelnoVan.GestExcel
Imports System.Math
Imports System.Web
Imports System.Collections.Specialized

Partial Public Class FunzioniMigrazioniDati

    ''' <summary>
    ''' Fills a JALNENEX_StrutturaNazione from an_nazioni_posit for one numeric nation code. If no
    ''' row matches, the structure comes back with only its default values and AliasN is not set
    ''' either. On any exception it logs and returns Nothing, and when ChiaveTask is zero it first
    ''' waits for a console line.
    ''' </summary>
    Private Function JALNENEX_RecuperaInfoSincronizzazione_Nazione(ByRef DBData As Odbc.OdbcConnection, ByVal ChiaveTask As Integer, ByVal CodiceTask As String, ByVal CodiceNazione As String, ByVal CodiceNazioneOrigine As String) As JALNENEX_StrutturaNazione
        Try
            Dim StrutturaRelaz As New JALNENEX_StrutturaNazione

            ' The code is parsed to Integer before it is concatenated, so " 039" becomes
            ' "CODICENAZIONE=39". A non-numeric code throws here and ends in the Catch, which
            ' returns Nothing.
            Dim Condizione As String = "SELECT * FROM an_nazioni_posit WHERE CODICENAZIONE=" & Integer.Parse(CodiceNazione)
            Dim DDADR As New OdbcDataAdapter(Condizione, DBData)
            Dim TNazione As New DataTable
            DDADR.Fill(TNazione)

            ' Every row overwrites the same fields, so if several rows match, the last one read
            ' wins.
            For Each Rec In TNazione.Rows
                StrutturaRelaz.Continente = Rec("CODICECONTINENTE")
                StrutturaRelaz.AreaGeo = Rec("CODICEAREA")
                StrutturaRelaz.AliasN = CodiceNazioneOrigine
                StrutturaRelaz.Codice = Rec("CODICENAZIONE")
            Next

            Return StrutturaRelaz
        Catch ex As Exception
            Utility.LogRecord(ex, CodiceTask)
            Console.WriteLine(ex.Message)
            If ChiaveTask = 0 Then Console.ReadLine()
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Self-contained entry point. It opens three connections: DBData and DBDataRead on the company
    ''' database and DBAS400 on the second connection string. Only DBData carries the transaction.
    ''' Everything commits only if the core overload succeeds; otherwise it is rolled back and False
    ''' is returned.
    ''' </summary>
    Public Function Pelletteria_ImportProdottoASPW(ByVal CodiceTask As String, ByVal Prodotto As String, Optional ByRef ListaProdAnalizzati As StringCollection = Nothing) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataRead As New OdbcConnection
        Dim DBAS400 As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBDataRead.ConnectionString = Login.DBAziendaString
            DBAS400.ConnectionString = Login.DBAzienda2String
            DBData.Open()
            DBDataRead.Open()
            DBAS400.Open()
            DBDataTran = DBData.BeginTransaction()
            ' The core overload reports failure by returning False rather than throwing. Turning
            ' that into an exception sends control to the Catch, so the Rollback runs.
            If Not Pelletteria_ImportProdottoASPW(DBData, DBDataTran, DBDataRead, DBAS400, CodiceTask, Prodotto, ListaProdAnalizzati) Then Throw New Exception("er_Pelletteria_ImportProdottoASPW_" & Prodotto)
            DBDataTran.Commit()
            DBData.Close()
            DBAS400.Close()
            DBDataRead.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, CodiceTask)
            Console.WriteLine(ex.Message)
            ' DBDataTran is still Nothing if a failure happened before BeginTransaction, for
            ' example while opening a connection. In that case there is nothing to roll back.
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            ' Closes whatever the Try left open on any failure path. The State checks avoid
            ' closing twice after the success path.
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
            If DBDataRead.State <> ConnectionState.Closed Then DBDataRead.Close()
            If DBAS400.State <> ConnectionState.Closed Then DBAS400.Close()
        End Try
    End Function

    ''' <summary>
    ''' Variant for callers that already hold open connections. It begins and commits its own
    ''' transaction on DBData but never closes any connection, so closing stays with the caller.
    ''' </summary>
    Public Function Pelletteria_ImportProdottoASPW(ByRef DBData As OdbcConnection, ByRef DBDataRead As OdbcConnection, ByRef DBAS400 As OdbcConnection, ByVal CodiceTask As String, ByVal Prodotto As String, Optional ByRef ListaProdAnalizzati As StringCollection = Nothing) As Boolean
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBDataTran = DBData.BeginTransaction()
            If Not Pelletteria_ImportProdottoASPW(DBData, DBDataTran, DBDataRead, DBAS400, CodiceTask, Prodotto, ListaProdAnalizzati) Then Throw New Exception("er_Pelletteria_ImportProdottoASPW_" & Prodotto)
            DBDataTran.Commit()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, CodiceTask)
            Console.WriteLine(ex.Message)
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Core import. It never commits or rolls back; the caller owns DBDataTran, and False means the
    ''' caller must undo the work. A blank code, or one already in ListaProdAnalizzati, returns True
    ''' without doing anything.
    ''' </summary>
    Public Function Pelletteria_ImportProdottoASPW(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByRef DBDataRead As OdbcConnection, ByRef DBAS400 As OdbcConnection, ByVal CodiceTask As String, ByVal Prodotto As String, Optional ByRef ListaProdAnalizzati As StringCollection = Nothing) As Boolean
        Try
            Dim FAnag As New FunzioniAnagrafiche(Login)
            Dim FProd As New FunzioniProdotti(Login)
            Dim Sql As String = ""
            Dim Cmd As OdbcCommand = Nothing

            If Trim(Prodotto) <> "" Then
                ' When no list is supplied there is no duplicate check. The code is added before
                ' any work so that a later request for the same trimmed code in this run is
                ' skipped.
                If ListaProdAnalizzati Is Nothing OrElse Not ListaProdAnalizzati.Contains(Trim(Prodotto)) Then
                    If ListaProdAnalizzati IsNot Nothing Then ListaProdAnalizzati.Add(Trim(Prodotto))

                    Dim ProdEsistente As New FunzioniProdotti.Prodotto
                    Dim CodiceTipo As String = ""
                    Dim Descrizione As String = ""
                    Dim UnitaMisura As String = ""
                    Dim StatoAS As String = ""
                    Dim CodiceIva As String = ""
                    Dim CategoriaMerc As String = ""
                    Dim CodiceClasse As String = ""
                    Dim Livello As FunzioniProdotti.LivelloProdotto = FunzioniProdotti.LivelloProdotto.NonImpostato
                    Dim Peso As Decimal = 0
                    Dim UnitaMisuraPeso As String = ""
                    Dim Codice1 As String = ""
                    Dim CodCucitura As String = ""
                    Dim CodColCucitura As String = ""
                    Dim CodPassante As String = ""
                    Dim CodPunta As String = ""

                    ' The source column is compared after TRIM, so padding in the stored code does
                    ' not stop a match.
                    Sql = "SELECT * FROM P2F0301F.BARTF0 WHERE TRIM(A0ARTI)=?"
                    Cmd = New OdbcCommand(Sql, DBAS400)
                    Cmd.Parameters.AddWithValue("@Prodotto", Prodotto)
                    Dim DA As New OdbcDataAdapter(Cmd)
                    Dim DT As New DataTable
                    DA.Fill(DT)
                    Dim Reader As IDataReader = DT.CreateDataReader
                    ' If no source row exists, every field keeps its initial value (empty strings,
                    ' Peso 0, Livello NonImpostato, CodiceTipo ""). The product is still updated
                    ' or inserted with those values. If several rows match, the last one read
                    ' wins.
                    While Reader.Read
                        StatoAS = (Reader("A0ARAN") & "").Trim
                        CodiceTipo = "PR"
                        ' Each part is trimmed before joining, so "BORSA" with an empty A0ADSA
                        ' gives "BORSA " with a trailing space.
                        Descrizione = (Reader("A0ARDS") & "").Trim & " " & (Reader("A0ADSA") & "").Trim
                        UnitaMisura = (Reader("A0UMMA") & "").Trim
                        CodiceIva = (Reader("A0IVCD") & "").Trim
                        CategoriaMerc = (Reader("A0MCCD") & "").Trim
                        Codice1 = (Reader("A0C1CD") & "").Trim
                        CodiceClasse = (Reader("A0CCCD") & "").Trim
                        ' Only F, S and M are mapped; any other letter leaves Livello at
                        ' NonImpostato.
                        Select Case (Reader("A0TART") & "").Trim
                            Case "F"
                                Livello = FunzioniProdotti.LivelloProdotto.ProdottoFinito
                            Case "S"
                                Livello = FunzioniProdotti.LivelloProdotto.Semilavorato
                            Case "M"
                                Livello = FunzioniProdotti.LivelloProdotto.MateriaPrima
                        End Select
                        ' Assigned without a null guard, so a DBNull weight fails the conversion.
                        ' That exception ends in the Catch and makes the import return False.
                        Peso = Reader("A0PEUN")
                        UnitaMisuraPeso = (Reader("A0UMPE") & "").Trim
                        CodCucitura = (Reader("A0C2CD") & "").Trim
                        CodColCucitura = (Reader("A0C3CD") & "").Trim
                        CodPassante = (Reader("A0C4CD") & "").Trim
                        CodPunta = (Reader("A0C5CD") & "").Trim
                    End While
                    Reader.Close()

                    Dim CodiceEsistente As String = ""
                    Dim StatoEsistente As String = ""
                    ' The query runs inside the transaction, so a product inserted earlier in the
                    ' same transaction is found here and goes down the update path.
                    Sql = "SELECT STATO,CODICE FROM an_prod WHERE CODICE=?"
                    Dim CmdProd As New OdbcCommand(Sql, DBData, DBDataTran)
                    CmdProd.Parameters.AddWithValue("@Prodotto", Prodotto)
                    DA = New OdbcDataAdapter(CmdProd)
                    DT = New DataTable
                    DA.Fill(DT)
                    Reader = DT.CreateDataReader
                    While Reader.Read
                        StatoEsistente = Reader("STATO").ToString.Trim
                        CodiceEsistente = Reader("CODICE")
                    End While
                    Reader.Close()

                    ' Update path: reload the full stored product so that fields the source does
                    ' not supply can be passed back unchanged.
                    If CodiceEsistente <> "" Then
                        ProdEsistente = FProd.PrelevaProdotto(DBData, DBDataTran, CodiceEsistente, False, False)
                        If ProdEsistente.Codice = "" Then Throw New Exception("er_PrelevaProdotto_" & CodiceEsistente)

                        ' Only the fields read from the source are overwritten: description,
                        ' category, unit, weight and its unit, the VAT code (in two slots),
                        ' Codice1, Livello and CodiceClasse. Every other argument comes from
                        ' ProdEsistente, so those values stay as stored.
                        If Not FProd.ModificaProdotto(DBData, DBDataTran, CodiceEsistente, Descrizione, CategoriaMerc, UnitaMisura, ProdEsistente.UnitaMisuraTecnica, CDec(ProdEsistente.RapportoUnitaMisura), "", ProdEsistente.CodiceCommerciale, ProdEsistente.Dimensioni, UnitaMisuraPeso, Peso, ProdEsistente.Materiale, ProdEsistente.Formato, ProdEsistente.DescrizioneBreve, ProdEsistente.Marca, ProdEsistente.Caratteristiche, CodiceIva, CodiceIva, Nothing, Codice1, ProdEsistente.Gruppo, ProdEsistente.SottoGruppo, ProdEsistente.CriterioPubblicazione, ProdEsistente.TariffaDoganale, ProdEsistente.OrigineMerce, ProdEsistente.LottoMinimo, CStr(ProdEsistente.UtilizzaMultipliLottoMin), ProdEsistente.MagazzinoPrelievoDefault, ProdEsistente.ContoStandardAcquisti, ProdEsistente.ContoStandardVendite, ProdEsistente.DimensioniLun, ProdEsistente.DimensioniLar, ProdEsistente.DimensioniAlt, ProdEsistente.Volume, ProdEsistente.EdizioneTavola, ProdEsistente.Cespite, ProdEsistente.Obsoleto, ProdEsistente.DataObsolescenza, ProdEsistente.ProdottoSostitutivo, ProdEsistente.PesoConai, ProdEsistente.UsaXCalcConai, Livello, ProdEsistente.Tipologia, ProdEsistente.CodiceLineaCommerciale, ProdEsistente.Ean13, CodiceClasse, ProdEsistente.Rae, ProdEsistente.UtilizzaConfezione, ProdEsistente.VoceDiCosto, ProdEsistente.CodiceGriglia, ProdEsistente.PesoLordo, ProdEsistente.VoceDiRicavo, ProdEsistente.Kit, ProdEsistente.EdizioneDistinta, ProdEsistente.CategRae, ProdEsistente.PesoRae, ProdEsistente.UsaAdr, ProdEsistente.CateAdr, ProdEsistente.PezziConf, ProdEsistente.PezziPallet, ProdEsistente.Scomparto, ProdEsistente.AreaIngombro, ProdEsistente.VolumeIngombro, ProdEsistente.CategConai, ProdEsistente.CentroDiCosto, ProdEsistente.OriPrefEU, ProdEsistente.CodONU, ProdEsistente.ImballoAdr) Then Throw New Exception("er_ModificaProdotto_" & CodiceEsistente)

                        ' On this path the parameters, notes and bill of materials are imported
                        ' before the state is aligned.
                        If Not Pelletteria_ImportPAProdottoASPW(DBData, DBDataTran, DBAS400, CodiceTask, CodiceEsistente, CodCucitura, CodColCucitura, CodPassante, CodPunta) Then Throw New Exception("er_Pelletteria_ImportPAProdottoASPW_" & CodiceEsistente)
                        If Not Pelletteria_ImportNoteProdottoASPW(DBData, DBDataTran, DBAS400, CodiceTask, CodiceEsistente) Then Throw New Exception("er_Pelletteria_ImportNoteProdottoASPW_" & CodiceEsistente)
                        If Not Pelletteria_ImportDistintaProdottoASPW(DBData, DBDataTran, DBDataRead, DBAS400, CodiceTask, CodiceEsistente, ListaProdAnalizzati) Then Throw New Exception("er_Pelletteria_ImportDistintaProdottoASPW_" & CodiceEsistente)

                        ' The stored state changes only if it differs from the source. An empty
                        ' source state restores the product, "A" cancels it, and any other value
                        ' leaves the state untouched.
                        If StatoEsistente <> StatoAS Then
                            If StatoAS = "" Then
                                If Not FProd.RipristinaProdotto(DBData, DBDataTran, CodiceEsistente, True, True, True, True, False, False) Then Throw New Exception("er_RipristinaProdotto_" & CodiceEsistente)
                            ElseIf StatoAS = "A" Then
                                If Not FProd.AnnullaProdotto(DBData, DBDataTran, Prodotto, True, True, True, True, False, False) Then Throw New Exception("er_AnnullaProdotto_" & CodiceEsistente)
                            End If
                        End If
                    Else
                        ' Insert path: the local code equals the source code.
                        CodiceEsistente = Prodotto
                        Dim CodiceBase As String = CodiceEsistente
                        ' Only codes longer than 12 characters are split, into an 11-character
                        ' base and the rest as variant. For example, "ABCDEFGHIJKLM" gives base
                        ' "ABCDEFGHIJK" and variant "LM"; a 12-character code stays whole with an
                        ' empty variant.
                        If CodiceEsistente.Length > 12 Then CodiceBase = CodiceBase.Substring(0, 11)
                        Dim Variante As String = ""
                        If CodiceBase <> CodiceEsistente Then Variante = CodiceEsistente.Replace(CodiceBase, "")

                        ' A new product gets only the source fields, with fixed defaults
                        ' everywhere else. The original source code is passed again as the last
                        ' argument.
                        If Not FProd.InserisciProdotto(DBData, DBDataTran, CodiceEsistente, CodiceBase, Variante, "", "", CodiceEsistente, 0, Descrizione, CategoriaMerc, UnitaMisura, "", "", "", UnitaMisuraPeso, Peso, "", CodiceTipo, "", "", "", "", 1, "", "", "", False, CodiceIva, CodiceIva, Codice1, "", "", "", "", "", 0, False, "", "", "", 0, 0, 0, 0, "", False, False, False, 0, "", 0, False, Livello, "", "", "", CodiceClasse, FunzioniProdotti.UtilizzaRae.NoUtilizzo, FunzioniProdotti.UtilizzaConfezione.NoUtilizzo, "", 0, "", False, "", "", 0, FunzioniProdotti.UtilizzareAdr.NonImpostato, "", 0, 0, "", 0, 0, "", "", FunzioniProdotti.OriginePreferenziale.NonImpostato, "", "", Prodotto) Then Throw New Exception("er_InserisciProdotto_" & CodiceEsistente)

                        If Not Pelletteria_ImportPAProdottoASPW(DBData, DBDataTran, DBAS400, CodiceTask, CodiceEsistente, CodCucitura, CodColCucitura, CodPassante, CodPunta) Then Throw New Exception("er_Pelletteria_ImportPAProdottoASPW_" & CodiceEsistente)
                        ' On this path cancellation is applied straight after the insert and the
                        ' additional parameters, before the notes and the bill of materials are
                        ' imported.
                        If Trim(StatoAS) = "A" Then
                            If Not FProd.AnnullaProdotto(DBData, DBDataTran, CodiceEsistente, True, True, True, True, False, False) Then Throw New Exception("er_AnnullaProdotto_" & CodiceEsistente)
                        End If
                        If Not Pelletteria_ImportNoteProdottoASPW(DBData, DBDataTran, DBAS400, CodiceTask, CodiceEsistente) Then Throw New Exception("er_Pelletteria_ImportNoteProdottoASPW_" & CodiceEsistente)
                        If Not Pelletteria_ImportDistintaProdottoASPW(DBData, DBDataTran, DBDataRead, DBAS400, CodiceTask, CodiceEsistente, ListaProdAnalizzati) Then Throw New Exception("er_Pelletteria_ImportDistintaProdottoASPW_" & CodiceEsistente)
                    End If
                End If
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, CodiceTask)
            Console.WriteLine(ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Rewrites the four additional parameters of a product in an_prod_pa. Each source code is
    ''' translated into a description read from B900F0, where a different B90001 value selects the
    ''' lookup table for each parameter. Returns False after logging on any failure, leaving
    ''' rollback to the caller.
    ''' </summary>
    Public Function Pelletteria_ImportPAProdottoASPW(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByRef DBAS400 As OdbcConnection, ByVal CodiceTask As String, ByVal Prodotto As String, ByVal CodCucitura As String, ByVal CodColCucitura As String, ByVal CodPassante As String, ByVal CodPunta As String) As Boolean
        Try
            Dim FProd As New FunzioniProdotti(Login)
            Dim FParam As New FunzioniParametriAggiuntivi(Login)
            Dim Sql As String = ""
            Dim Cmd As OdbcCommand = Nothing

            ' The existing entries are deleted first, so the insert below replaces them instead of
            ' adding duplicates.
            If Not FParam.EliminaParametriAgg(DBData, DBDataTran, "an_prod_pa", 1, Prodotto, 1) Then Throw New Exception("er_eliminaParametriAgg" & Prodotto)

            Dim Param As New FunzioniParametriAggiuntivi.SingoloParametro
            Dim ListaParam As New ArrayList

            Param = New FunzioniParametriAggiuntivi.SingoloParametro
            Param.Tipo = "s"
            Param.Campo = "CUCITURA"
            ' If the code matches no row, the loop never assigns Valore, so it keeps whatever a
            ' new SingoloParametro starts with. If several rows match, the last one wins.
            If Trim(CodCucitura) <> "" Then
                Sql = "SELECT * FROM P2F0301F.B900F0 WHERE B90001=922 AND TRIM(B90002)=?"
                Cmd = New OdbcCommand(Sql, DBAS400)
                Cmd.Parameters.AddWithValue("@Codice", Trim(CodCucitura))
                Dim DA As New OdbcDataAdapter(Cmd)
                Dim DT As New DataTable
                DA.Fill(DT)
                Dim Reader As IDataReader = DT.CreateDataReader
                While Reader.Read
                    Param.Valore = (Reader("B90003") & "").Trim
                End While
                Reader.Close()
            Else
                Param.Valore = ""
            End If
            ' The parameter is added even when its value is empty, so all four fields are always
            ' written after the delete.
            ListaParam.Add(Param)

            Param = New FunzioniParametriAggiuntivi.SingoloParametro
            Param.Tipo = "s"
            Param.Campo = "COLORECUCITURA"
            ' Same lookup as for CUCITURA, with its own B90001 value for the colour code.
            If Trim(CodColCucitura) <> "" Then
                Sql = "SELECT * FROM P2F0301F.B900F0 WHERE B90001=923 AND TRIM(B90002)=?"
                Cmd = New OdbcCommand(Sql, DBAS400)
                Cmd.Parameters.AddWithValue("@Codice", Trim(CodColCucitura))
                Dim DA As New OdbcDataAdapter(Cmd)
                Dim DT As New DataTable
                DA.Fill(DT)
                Dim Reader As IDataReader = DT.CreateDataReader
                While Reader.Read
                    Param.Valore = (Reader("B90003") & "").Trim
                End While
                Reader.Close()
            Else
                Param.Valore = ""
            End If
            ListaParam.Add(Param)

            Param = New FunzioniParametriAggiuntivi.SingoloParametro
            Param.Tipo = "s"
            Param.Campo = "PASSANTE"
            ' Same lookup pattern, with its own B90001 value for the passante code.
            If Trim(CodPassante) <> "" Then
                Sql = "SELECT * FROM P2F0301F.B900F0 WHERE B90001=924 AND TRIM(B90002)=?"
                Cmd = New OdbcCommand(Sql, DBAS400)
                Cmd.Parameters.AddWithValue("@Codice", Trim(CodPassante))
                Dim DA As New OdbcDataAdapter(Cmd)
                Dim DT As New DataTable
                DA.Fill(DT)
                Dim Reader As IDataReader = DT.CreateDataReader
                While Reader.Read
                    Param.Valore = (Reader("B90003") & "").Trim
                End While
                Reader.Close()
            Else
                Param.Valore = ""
            End If
            ListaParam.Add(Param)

            Param = New FunzioniParametriAggiuntivi.SingoloParametro
            Param.Tipo = "s"
            Param.Campo = "PUNTA"
            ' Same lookup pattern, with its own B90001 value for the punta code.
            If Trim(CodPunta) <> "" Then
                Sql = "SELECT * FROM P2F0301F.B900F0 WHERE B90001=925 AND TRIM(B90002)=?"
                Cmd = New OdbcCommand(Sql, DBAS400)
                Cmd.Parameters.AddWithValue("@Codice", Trim(CodPunta))
                Dim DA As New OdbcDataAdapter(Cmd)
                Dim DT As New DataTable
                DA.Fill(DT)
                Dim Reader As IDataReader = DT.CreateDataReader
                While Reader.Read
                    Param.Valore = (Reader("B90003") & "").Trim
                End While
                Reader.Close()
            Else
                Param.Valore = ""
            End If
            ListaParam.Add(Param)

            ' Writes the list in the order it was built, keyed by the product code, inside the
            ' caller's transaction.
            If Not FParam.InserisciParametriAgg(DBData, DBDataTran, "an_prod_pa", FunzioniParametriAggiuntivi.keyType.codice, Prodotto, ListaParam, True) Then Throw New Exception("er_InserisciParametriAgg_" & Prodotto)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, CodiceTask)
            Console.WriteLine(ex.Message)
            Return False
        End Try
    End Function

End Class
