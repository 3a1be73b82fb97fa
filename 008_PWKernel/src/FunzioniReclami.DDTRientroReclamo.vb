' Keeps the links between a complaint and the supplier delivery notes (DDT) that record goods
' returned for it, stored as rows of dt_reclami_ddtfor. Most operations come in layers: outer
' overloads open their own connection and, for writes, a transaction, then delegate to overloads
' that take a connection and transaction and do the work. Creating a return resolves the
' complaint, product and element registry, reuses or creates a supplier DDT header, inserts a DDT
' row, writes the link row, and then recomputes return data on every complaint tied to that DDT.
' Quantity edits follow the same pattern and end with the same recomputation. Errors are logged
' with Utility.LogRecord and turned into False, Nothing, -1 or ErroreImprevisto instead of being
' rethrown, so callers must check the returned value.
Imports TelnoVan.Extensions

Partial Public Class FunzioniReclami

    ''' <summary>
    ''' Overload without a transaction: it passes Nothing, so the inner overload builds its command
    ''' on the connection alone. A result of Nothing means failure, which is different from an empty
    ''' list when no rows match.
    ''' </summary>
    Public Function RecuperaListaDDTRientroDaReclamo(ByRef DBdata As Odbc.OdbcConnection, KReclamo As Integer) As ArrayList
        Try
            Return RecuperaListaDDTRientroDaReclamo(DBdata, Nothing, KReclamo)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Selects the link rows of the complaint whose STATO is null or empty. Each row is converted
    ''' with RiempiStrutturaDDTRientroReclamo, so the ArrayList holds those structures in the order
    ''' the query returns them, because there is no ORDER BY.
    ''' </summary>
    Public Function RecuperaListaDDTRientroDaReclamo(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, KReclamo As Integer) As ArrayList
        Try
            Dim DBCmd As Odbc.OdbcCommand = Nothing
            Dim myAL As New ArrayList
            Dim Sql As String = "SELECT * FROM dt_reclami_ddtfor " &
                    "WHERE (STATO IS NULL OR STATO='') "

            ' With the company filter on, rows whose DITTA is null or empty match any company,
            ' together with the rows of the current Login.Azienda.
            If UsaDittaNuovo = True Then
                Sql += " AND (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')"
            End If
            Sql += " AND CHIAVERECLAMO=" & KReclamo
            ' When a transaction is open, the command must be bound to it, because ADO.NET rejects
            ' a command run on a connection that has a pending local transaction unless its
            ' Transaction is set.
            If DBdataTran Is Nothing Then
                DBCmd = New Odbc.OdbcCommand(Sql, DBdata)
            Else
                DBCmd = New Odbc.OdbcCommand(Sql, DBdata, DBdataTran)
            End If

            Dim Adapter As New Odbc.OdbcDataAdapter(DBCmd)
            Dim DBTable As New DataTable
            Adapter.Fill(DBTable)
            For Each row As DataRow In DBTable.Rows
                myAL.Add(RiempiStrutturaDDTRientroReclamo(row))
            Next
            Return myAL
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens a connection from Login.DBAziendaString for this one check. The Finally block closes
    ''' it on both the success and the error path.
    ''' </summary>
    Public Function VerificaPresenzaDDTRientroReclamoDaReclamo(KReclamo As Integer) As TelnoVan.TelnoVan.stResult
        Dim DBdata As New Odbc.OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Return VerificaPresenzaDDTRientroReclamoDaReclamo(DBdata, Nothing, KReclamo)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return TelnoVan.TelnoVan.stResult.ErroreImprevisto
        Finally
            If Not DBdata.State = ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    Public Function VerificaPresenzaDDTRientroReclamoDaReclamo(ByRef DBdata As Odbc.OdbcConnection, KReclamo As Integer) As TelnoVan.TelnoVan.stResult
        Try
            Return VerificaPresenzaDDTRientroReclamoDaReclamo(DBdata, Nothing, KReclamo)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return TelnoVan.TelnoVan.stResult.ErroreImprevisto
        End Try
    End Function

    ''' <summary>
    ''' Counts link rows for the complaint. Unlike the list query, it does not filter on STATO, so
    ''' rows with any status count. Example with UsaDittaNuovo on, company X and KReclamo 42: the
    ''' query becomes "WHERE (DITTA IS NULL OR DITTA='' OR DITTA='X') AND  CHIAVERECLAMO=42". With
    ''' the filter off, it is "WHERE  CHIAVERECLAMO=42".
    ''' </summary>
    Public Function VerificaPresenzaDDTRientroReclamoDaReclamo(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, KReclamo As Integer) As TelnoVan.TelnoVan.stResult
        Try
            Dim myAL As New ArrayList
            Dim Sql As String = "SELECT COUNT(*) FROM dt_reclami_ddtfor WHERE "

            Sql += If(UsaDittaNuovo = True, "(DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND " _
                      , "")
            Sql += " CHIAVERECLAMO=" & KReclamo
            Dim DBCmd As Odbc.OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                DBCmd = New Odbc.OdbcCommand(Sql, DBdata)
            Else
                DBCmd = New Odbc.OdbcCommand(Sql, DBdata, DBdataTran)
            End If

            ' ExecuteScalar returns an Object, so this comparison with 0 depends on late-bound
            ' conversion of the count. Any count of 1 or more gives Positivo, and 0 gives
            ' Negativo.
            If DBCmd.ExecuteScalar > 0 Then
                Return TelnoVan.TelnoVan.stResult.Positivo
            Else
                Return TelnoVan.TelnoVan.stResult.Negativo
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return TelnoVan.TelnoVan.stResult.ErroreImprevisto
        End Try
    End Function

    ''' <summary>
    ''' Transactional wrapper. The transaction is committed only if the inner overload returns True.
    ''' A False result is turned into an exception so that the Catch block rolls back everything the
    ''' inner call wrote.
    ''' </summary>
    Public Function CreaDDTRientroReclamo(KReclamo As Integer, ChiaveDDTForn As Integer, DDTCliente As String, DataDDTCliente As Integer, CausaleDDTClie As String, MagaDestDDtClie As String,
                                          LottoClie As String, QtaRic As Decimal, ColliRic As Integer, NotaRic As String, UserRic As String, DataRic As Integer) As Boolean
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBTrans As Odbc.OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBTrans = DBdata.BeginTransaction()
            If Not CreaDDTRientroReclamo(DBdata, DBTrans, KReclamo, ChiaveDDTForn, DDTCliente, DataDDTCliente, CausaleDDTClie, MagaDestDDtClie,
                                          LottoClie, QtaRic, ColliRic, NotaRic, UserRic, DataRic) Then Throw New Exception("er_CreaDDTRientroReclamo" & KReclamo)
            DBTrans.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If Not DBTrans Is Nothing Then DBTrans.Rollback()
            Return False
        Finally
            If Not DBdata.State = ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Besides the caller's connection and transaction, this method opens a second connection,
    ''' DBdata2. It is used to read the product and element registry and is also handed to the row
    ''' insert and the complaint refresh. DBdata2 is outside the transaction, so it sees only
    ''' committed data.
    ''' </summary>
    Public Function CreaDDTRientroReclamo(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, KReclamo As Integer, ChiaveDDTForn As Integer, DDTCliente As String, DataDDTCliente As Integer,
                                          CausaleDDTClie As String, MagaDestDDtClie As String, LottoClie As String, QtaRic As Decimal, ColliRic As Integer,
                                          NotaRic As String, UserRic As String, DataRic As Integer) As Boolean
        Dim DBdata2 As New Odbc.OdbcConnection
        Try
            DBdata2.ConnectionString = Login.DBAziendaString
            DBdata2.Open()

            Dim FunzBase As New FunzioniPegasoWeb(Login)
            Dim FunzCol As New FunzioniProdotti(Login)
            Dim FunzEle As New FunzioniElementi(Login)
            Dim FunzDDtFor As New FunzioniDDTFornitore(Login)

            Dim RigaReclamo As Reclamo = RecuperaReclamo(DBdata, DBdataTran, KReclamo)
            ' Preconditions checked before any write: the complaint must exist, the product code
            ' must not be blank, and the element must have financial attributes with a positive
            ' code and a non-blank payment method. Any failure throws and aborts the method.
            If RigaReclamo.Chiave <= 0 Then Throw New Exception("er_RecuperaReclamo_" & KReclamo)
            Dim RigaProd As FunzioniProdotti.Prodotto = FunzCol.PrelevaProdotto(DBdata2, RigaReclamo.CodiceProdotto, False, False)
            If (RigaProd.Codice & "").Trim = "" Then Throw New Exception("er_PReleva_Prodotto_" & RigaReclamo.CodiceProdotto)
            Dim AnagEle As FunzioniElementi.AnagraficaElementi = FunzEle.PrelevaAnagraficaElementi(DBdata2, RigaReclamo.Elemento, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, True, False, False, False)
            If (AnagEle.Codice & "").Trim = "" Then Throw New Exception("ER_PrelevaAnagEle_" & RigaReclamo.Elemento)
            If AnagEle.AttributiFinanziari.Codice <= 0 Then Throw New Exception("er_NessunParamFinTrovato_Ele_" & AnagEle.Codice)
            If AnagEle.AttributiFinanziari.Codice > 0 AndAlso (AnagEle.AttributiFinanziari.ModalitaPagamento & "").Trim = "" Then Throw New Exception("ER_NessunaModPagDisponibile_Ele_" & AnagEle.Codice)
            'Creazione DDT FORNITORE
            Dim KTestataDDTForn As Integer = 0
            Dim TestataDDtForniRiutil As FunzioniDDTFornitore.TestataDDTFornitore = Nothing
            ' Header choice: an explicit ChiaveDDTForn wins. Otherwise, a non-blank DDTCliente is
            ' looked up by number, date and the complaint's element. A negative Chiave from either
            ' lookup is an error, while Chiave 0 means no header was found.
            If ChiaveDDTForn > 0 Then
                TestataDDtForniRiutil = FunzDDtFor.RecuperaTestataDDTFornitore(DBdata, DBdataTran, ChiaveDDTForn)
                If TestataDDtForniRiutil.Chiave < 0 Then Throw New Exception("er_RecuperaTestataDDTFornitore_" & ChiaveDDTForn)
            Else
                If (DDTCliente & "").Trim <> "" Then
                    TestataDDtForniRiutil = FunzDDtFor.RecuperaTestataDDTFornitoreDaNumDataDDT(DBdata, DBdataTran, DDTCliente, DataDDTCliente, RigaReclamo.Elemento)
                    If TestataDDtForniRiutil.Chiave < 0 Then Throw New Exception("er_RecuperaTestataDDTFornitoreDaNumDataDDT_" & DDTCliente & "_" & DataDDTCliente)
                End If
            End If
            ' Example: ChiaveDDTForn is 0 and the lookup of DDTCliente returns Chiave 0. A new
            ' header is then created from DDTCliente, DataDDTCliente, the element, CausaleDDTClie,
            ' MagaDestDDtClie, DataRic, the element's payment method and ColliRic. Any positive
            ' Chiave is reused as is.
            If TestataDDtForniRiutil.Chiave = 0 Then
                KTestataDDTForn = FunzDDtFor.CreaTestataDDTFornitore(DBdata, DBdataTran, DDTCliente, DataDDTCliente, RigaReclamo.Elemento, CausaleDDTClie, "", MagaDestDDtClie,
                                                                     FunzioniDDTFornitore.Triangolazione.Nessuna, "", DataRic, AnagEle.AttributiFinanziari.ModalitaPagamento, "", "",
                                                                     0, 0, "", FunzioniDDTFornitore.MaterialeInEntrata.Normale, "", "", "", 0, 0, "", "", "", ColliRic, 0, 0)
            Else
                KTestataDDTForn = TestataDDtForniRiutil.Chiave
            End If

            If KTestataDDTForn <= 0 Then Throw New Exception("er_CreaTestataDDTFornitore_DaReclamoSezCliente" & DDTCliente)
            ' The header is re-read after it is created or reused, so the warehouse, causale,
            ' number and date used below come from the stored header and not from the caller's
            ' arguments.
            TestataDDtForniRiutil = FunzDDtFor.RecuperaTestataDDTFornitore(DBdata, DBdataTran, KTestataDDTForn)
            If TestataDDtForniRiutil.Chiave < 0 Then Throw New Exception("er_RecuperaTestataDDTFornitore_" & KTestataDDTForn)
            Dim DescProd As String = FunzCol.RecuperaDescrizioneProdotto(DBdata, DBdataTran, RigaReclamo.CodiceProdotto, RigaReclamo.Elemento, FunzioniProdotti.TipoDesc.CicloPassivo)
            ' "er_description" is the value the description lookup returns to signal failure. It
            ' is treated as an error so that it never becomes the row text.
            If DescProd = "er_description" Then Throw New Exception("er_RecuperaDescrizioneProdotto_" & RigaReclamo.CodiceProdotto & "_" & RigaReclamo.Elemento & "_PAssivo_generica")
            Dim ContoAcqFin As String = ""
            Dim contocont As String = ""
            ' Accounts are computed for the DDTForn causale type from the product, the header's
            ' warehouse and causale, and the element. The two account strings start empty and are
            ' then passed to the row insert. A False result aborts the method.
            If FunzBase.CalcolaContiCont(DBdata, DBdataTran, FunzioniAnagrafiche.TipoCausale.DDTForn, TelnoVan.TelnoVan.TipoRigaCicloAttivo.Normale,
                                         "", contocont, ContoAcqFin, RigaReclamo.CodiceProdotto, TestataDDtForniRiutil.MagazzinoDestinazione, TestataDDtForniRiutil.Causale, False, False, AnagEle.Codice) = False Then Throw New Exception("er_CAlcolaContiCont")
            Dim RigaCreata As Integer = 0
            ' The two inserts differ only in the lot arguments. Without a lot, they pass an empty
            ' lot string, date 0 and True. With a lot, they pass LottoClie, the header's DDT date
            ' and False. In both cases QtaRic is converted from Decimal to Double.
            If (LottoClie & "").Trim = "" Then
                RigaCreata = FunzDDtFor.InserisciRigaDDTFor(DBdata2, DBdata, DBdataTran, TestataDDtForniRiutil.Chiave, TestataDDtForniRiutil.MagazzinoDestinazione, RigaReclamo.CodiceProdotto, RigaProd.UnitaMisura,
                                                            Convert.ToDouble(QtaRic), 0, TelnoVan.TelnoVan.TipoOrdine.DaFatturare, 0, False, "", 0, True, 0, 0,
                                                            FunzioniControlloQualita.TipoLotto.Genericolotto, "", Nothing, Nothing, True, False, DescProd,
                                                            TelnoVan.TelnoVan.TipoRigaCicloAttivo.Normale, "", 0, ContoAcqFin, contocont, 0, False, False, Nothing, Nothing,
                                                            False, False, FunzioniMagazzino.ComportamentoCausale.NonImpostato, False, 0, 0, 0, NotaRic)
            Else
                RigaCreata = FunzDDtFor.InserisciRigaDDTFor(DBdata2, DBdata, DBdataTran, TestataDDtForniRiutil.Chiave, TestataDDtForniRiutil.MagazzinoDestinazione, RigaReclamo.CodiceProdotto, RigaProd.UnitaMisura,
                                                            Convert.ToDouble(QtaRic), 0, TelnoVan.TelnoVan.TipoOrdine.DaFatturare, 0, False, LottoClie, TestataDDtForniRiutil.DataDDT, False, 0, 0,
                                                            FunzioniControlloQualita.TipoLotto.Genericolotto, "", Nothing, Nothing, True, False, DescProd,
                                                            TelnoVan.TelnoVan.TipoRigaCicloAttivo.Normale, "", 0, ContoAcqFin, contocont, 0, False, False, Nothing, Nothing,
                                                            False, False, FunzioniMagazzino.ComportamentoCausale.NonImpostato, False, 0, 0, 0, NotaRic)

            End If

            If RigaCreata <= 0 Then Throw New Exception("er_InserisciRigaDDTFornitore_Prod_" & RigaReclamo.CodiceProdotto)
            ' The link row stores the header key and the new row key. It copies the number, date,
            ' causale and warehouse from the re-read header. It returns the new key, or -1 on
            ' failure.
            Dim KRientro As Integer = InserisciDDTRientroReclamo(DBdata, DBdataTran, RigaReclamo.Chiave, TestataDDtForniRiutil.Chiave, RigaCreata, TestataDDtForniRiutil.NumeroDDT, TestataDDtForniRiutil.DataDDT,
                                                 TestataDDtForniRiutil.Causale, TestataDDtForniRiutil.MagazzinoDestinazione, LottoClie, ColliRic, QtaRic, UserRic, DataRic, NotaRic)
            If KRientro <= 0 Then Throw New Exception("er_InserisciRigaDDTFornitore_Prod_" & RigaReclamo.CodiceProdotto)
            ' All complaints linked to this DDT header are collected and their return data
            ' recomputed, so complaints that share the same supplier DDT stay consistent with the
            ' new row.
            Dim AL As ArrayList = RecuperaListaChiaviReclamiDaDDTFor(DBdata, DBdataTran, TestataDDtForniRiutil.Chiave, 0)
            If AggiornaDatiRientriSuReclami(DBdata2, DBdata, DBdataTran, AL) = False Then Throw New Exception("er_AggiornaDatiRientriSuReclami")
            ' Closes the side connection on success. The Finally block covers the error paths.
            DBdata2.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If Not DBdata2.State = ConnectionState.Closed Then DBdata2.Close()
        End Try
    End Function

    ''' <summary>
    ''' Uses two connections: DBdataLet for reads outside the transaction, and DBdata, which carries
    ''' the transaction for the writes. The transaction is committed only when the inner overload
    ''' returns True.
    ''' </summary>
    Public Function ModificaDDTRientroReclamo(Krientro As Integer, QtaRic As Decimal) As Boolean
        Dim DBdataLet As New Odbc.OdbcConnection
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBTrans As Odbc.OdbcTransaction = Nothing
        Try
            DBdataLet.ConnectionString = Login.DBAziendaString
            DBdataLet.Open()
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBTrans = DBdata.BeginTransaction
            If Not ModificaDDTRientroReclamo(DBdataLet, DBdata, DBTrans, Krientro, QtaRic) Then Throw New Exception("er_ModificaDDTRientroReclamo_KrigaRientro_" & Krientro)
            DBTrans.Commit()
            DBdata.Close()
            DBdataLet.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If Not DBTrans Is Nothing Then DBTrans.Rollback()
            Return False
        Finally
            If Not DBdata.State = ConnectionState.Closed Then DBdata.Close()
            If Not DBdataLet.State = ConnectionState.Closed Then DBdataLet.Close()
        End Try
    End Function


    ''' <summary>
    ''' Loads the link row inside the transaction and delegates to the overload that takes the row.
    ''' Returning Nothing from a Boolean function gives False. The Finally block closes the caller's
    ''' DBdataRead even on success, so that connection cannot be reused after this call.
    ''' </summary>
    Public Function ModificaDDTRientroReclamo(ByRef DBdataRead As Odbc.OdbcConnection, ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, Krientro As Integer, QtaRic As Decimal) As Boolean
        Try
            Dim RigaRientroOri As DDTRientroReclamo = RecuperaDDTRientroReclamo(DBdata, DBdataTran, Krientro)
            If RigaRientroOri.Chiave <= 0 Then Throw New Exception("er_RecuperaDDTRientroReclamo_" & Krientro)
            'Modifica RigaDDTRientro
            Return ModificaDDTRientroReclamo(DBdataRead, DBdata, DBdataTran, RigaRientroOri, QtaRic)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If Not DBdataRead.State = ConnectionState.Closed Then DBdataRead.Close()
        End Try
    End Function

    ''' <summary>
    ''' Updates only QTA and the audit columns of the link row with this key. Exactly one row must
    ''' change, otherwise the method throws.
    ''' </summary>
    Public Function ModificaDDTRientroReclamo(ByRef DBdataRead As Odbc.OdbcConnection, ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ObjRigaRientroOri As DDTRientroReclamo, QtaRic As Decimal) As Boolean
        Try
            Dim Sql As String = "UPDATE dt_reclami_ddtfor"
            Sql += " SET PWDATA=CURRENT_TIMESTAMP,"
            Sql += " PWUTENTE='" & Login.Utente & "',"
            Sql += " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            ' The quantity goes into the SQL through the ToSql extension with argument 6 and is
            ' not quoted.
            Sql += " QTA=" & QtaRic.ToSql(6)
            Sql += " WHERE CHIAVE=" & ObjRigaRientroOri.Chiave

            If UsaDittaNuovo = True Then
                Sql += " And (DITTA Is NULL Or DITTA='' OR DITTA='" & Login.Azienda & "')"
            End If
            Dim DbCmd As New Odbc.OdbcCommand(Sql, DBdata, DBdataTran)
            If DbCmd.ExecuteNonQuery() <> 1 Then Throw New Exception("er_ModificaDDTRientro_" & ObjRigaRientroOri.Chiave)

            ' Here the refresh covers the complaints linked to the same DDT row (ChiaveRigaDDT),
            ' not the whole DDT header as in creation.
            Dim AL As ArrayList = RecuperaListaChiaviReclamiDaRigaDDTFor(DBdata, DBdataTran, ObjRigaRientroOri.ChiaveRigaDDT, 0)
            If AggiornaDatiRientriSuReclami(DBdataRead, DBdata, DBdataTran, AL) = False Then Throw New Exception("er_AggiornaDatiRientriSuReclami")
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Requires a valid license. The insert sets INUSE to 0, USERINUSE to the session ID and STATO
    ''' to empty. DITTAORIGINE gets the current company on every insert, while DITTA gets it only
    ''' when UsaDittaNuovo is on.
    ''' </summary>
    Public Function InserisciDDTRientroReclamo(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, KReclamo As Integer, ChiaveDDT As Integer,
                                          ChiaveRigaDDT As Integer, NumeroDDT As String, DataDDT As Integer, Causale As String, MagazzinoDestinazione As String,
                                          Lotto As String, Colli As Integer, QtaRic As Decimal, UserRic As String, DataRic As Integer, NotaRic As String) As Integer
        Try
            If Login.validLicense = False Then Throw New Exception("er_ValidLicense_InserisciDDTRientroReclamo")

            Dim Sql As String = "INSERT INTO dt_reclami_ddtfor (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,STATO,DITTA,"
            Sql += " CHIAVERECLAMO,CHIAVEDDT,CHIAVERIGADDT,NUMERODDT,DATADDT,CAUSALE,MAGAZZINO,LOTTO,QTA,COLLI,NOTA,DATARIC,USERRIC,DITTAORIGINE)"
            Sql += " VALUES(0,'" & Login.SessionID & "','',"
            Sql += "CURRENT_TIMESTAMP,'" & Login.Utente & "','" & Login.ApplicazioneDelTab & "',"
            Sql += "'',"
            If UsaDittaNuovo = True Then
                Sql += "'" & Login.Azienda & "',"
            Else
                Sql += "'',"
            End If

            Sql += KReclamo & ","
            Sql += ChiaveDDT & ","
            Sql += ChiaveRigaDDT & ","
            ' Each string value passes through Utility.ValidateString with MatchType.Sql before it
            ' is placed between quotes. Numeric values are concatenated directly.
            Sql += "'" & Utility.ValidateString(NumeroDDT, TelnoVan.TelnoVan.MatchType.Sql) & "',"
            Sql += DataDDT & ","
            Sql += "'" & Utility.ValidateString(Causale, TelnoVan.TelnoVan.MatchType.Sql) & "',"
            Sql += "'" & Utility.ValidateString(MagazzinoDestinazione, TelnoVan.TelnoVan.MatchType.Sql) & "',"
            Sql += "'" & Utility.ValidateString(Lotto, TelnoVan.TelnoVan.MatchType.Sql) & "',"
            Sql += QtaRic.ToSql(6) & ","
            Sql += Colli & ","
            Sql += "'" & Utility.ValidateString(NotaRic, TelnoVan.TelnoVan.MatchType.Sql) & "',"
            Sql += DataRic & ","
            Sql += "'" & Utility.ValidateString(UserRic, TelnoVan.TelnoVan.MatchType.Sql) & "',"
            Sql += "'" & Login.Azienda & "')"

            Dim Dbcmd As New Odbc.OdbcCommand(Sql, DBdata, DBdataTran)

            If Dbcmd.ExecuteNonQuery() <> 1 Then Throw New Exception("er_InserisciDDTRientroReclamo")
            Dim chiave As Integer = 0

            ' The new key is read back as MAX(CHIAVE) among the rows whose USERINUSE is this
            ' session, so it depends on the INSERT above writing the session ID there. The query
            ' runs in the same transaction, so it can see the uncommitted row. A null result
            ' leaves the key at 0.
            Sql = "SELECT MAX(CHIAVE) FROM dt_reclami_ddtfor WHERE USERINUSE='" & Login.SessionID & "'"
            Dbcmd = New Odbc.OdbcCommand(Sql, DBdata, DBdataTran)
            Dim NewCod As String = Dbcmd.ExecuteScalar & ""
            If NewCod <> "" Then chiave = Integer.Parse(NewCod)
            Return chiave
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Returns -1 on any error, so callers treat a key of 0 or less as a failure.
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Wrapper that opens the read connection and the transactional connection itself. It commits
    ''' only when deletion and refresh succeed, and rolls back otherwise.
    ''' </summary>
    Public Function EliminaRigaDDTRientrodaChiaveRigaDDT(ChiaveRigaDDT As Integer) As Boolean
        Dim DBdataLet As New Odbc.OdbcConnection
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBtran As Odbc.OdbcTransaction = Nothing
        Try
            DBdataLet.ConnectionString = Login.DBAziendaString
            DBdataLet.Open()
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            DBtran = DBdata.BeginTransaction
            If EliminaRigaDDTRientrodaChiaveRigaDDT(DBdataLet, DBdata, DBtran, ChiaveRigaDDT) = False Then Throw New Exception("er_EliminaRigaDDTRientrodaChiaveRigaDDT")
            DBtran.Commit()

            DBdata.Close()
            DBdataLet.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If Not DBtran Is Nothing Then DBtran.Rollback()
            Return False
        Finally
            If Not DBdata.State = ConnectionState.Closed Then DBdata.Close()
            If Not DBdataLet.State = ConnectionState.Closed Then DBdataLet.Close()
        End Try
    End Function

    ''' <summary>
    ''' For callers that already hold a transaction. It opens only the separate read connection, and
    ''' the Finally block closes it.
    ''' </summary>
    Public Function EliminaRigaDDTRientrodaChiaveRigaDDT(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ChiaveRigaDDT As Integer) As Boolean
        Dim DBdataLet As New Odbc.OdbcConnection
        Try
            DBdataLet.ConnectionString = Login.DBAziendaString
            DBdataLet.Open()
            Return EliminaRigaDDTRientrodaChiaveRigaDDT(DBdataLet, DBdata, DBdataTran, ChiaveRigaDDT)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If Not DBdataLet.State = ConnectionState.Closed Then DBdataLet.Close()
        End Try
    End Function

    ''' <summary>
    ''' Loads the supplier DDT row inside the transaction, with notes returned as Html. A Chiave of
    ''' 0 or less means the row was not found or the read failed. Otherwise it delegates to the
    ''' overload that takes the row structure.
    ''' </summary>
    Public Function EliminaRigaDDTRientrodaChiaveRigaDDT(ByRef DBdataRead As Odbc.OdbcConnection, ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ChiaveRigaDDT As Integer) As Boolean
        Try
            Dim FunzDDTFor As New FunzioniDDTFornitore(Login)
            Dim RigaDDT As FunzioniDDTFornitore.RigaDDT = FunzDDTFor.RecuperaRigaDDTFornitore(DBdata, DBdataTran, ChiaveRigaDDT, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
            If RigaDDT.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaDDTFornitore_" & ChiaveRigaDDT)
            Return EliminaRigaDDTRientrodaChiaveRigaDDT(DBdataRead, DBdata, DBdataTran, RigaDDT)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function


End Class
