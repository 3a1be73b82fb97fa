' Reads and writes the temporary scanning tables. It queues labels to be scanned in
' dt_arch_labelts and finds an existing unanalysed label with the same fields. It also loads
' scanned documents from tm_arch_scandoc and their pages from tm_arch_scandoc_pag. Loaders come in
' overloads: one opens and closes its own connection from Login.DBAziendaString, one borrows the
' caller's open connection, and one also enlists the command in the caller's transaction; the
' first two pass Nothing as the transaction and funnel into the third. Row-to-object mapping sits
' in the RiempiStruttura helpers, which read the Current row of an enumerator that the caller
' advances. Errors are logged with Login.Utente and turned into sentinel returns (-1, 0 or
' Nothing) rather than rethrown.
Imports System.Data.Odbc
Imports System.IO
Imports Ionic.Zip
Imports OfficeOpenXml

Partial Public Class FunzioniDocumentale

#Region "Gestione tabelle temporanee per scan ed etichette"

#Region "Etichette da scannerizzare"
    ''' <summary>
    ''' Queues a label for scanning and returns its new CHIAVE, also storing it in Etichetta.Chiave.
    ''' On any failure the error is logged, -1 is returned and Etichetta.Chiave is left unchanged.
    ''' Pass the caller's transaction so that the insert and the key read-back below see the same
    ''' uncommitted row.
    ''' </summary>
    Public Function InsertEtichettaToScan(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByRef Etichetta As EtichettaToScan) As Integer
        Try
            Dim SQLString As String
            ' INUSE, USERINUSE, PRGINUSE, PWDATA, PWPROGRAMMA, DITTA and STATO get literal values
            ' in the VALUES list rather than parameters, so among these bookkeeping columns only
            ' PWUTENTE comes from the label.
            SQLString = "INSERT INTO dt_arch_labelts (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,"
            SQLString &= "TIPORIF,IDRIF,NUMERODOC,DATADOC,INTESTATARIODOC,DESCINTESTATARIODOC,PROTOCOLLODOC,TIPODOC,DESCTIPODOC,DESCDOC,DOCLINKED,ANALIZZATA,"
            SQLString &= "INTESTATARIOALT,FCLIEFAT,FAGENTE,FCAPOZONA,FCONSORZIO,FASSOCIAZIONE,FPRODOTTO,FLOTTO,FCOMMESSA,DATAPROTOCOLLO,VALUTA,IMPORTO)"

            SQLString &= " VALUES(0,'','',CURRENT_TIMESTAMP,?,'','','',"
            SQLString &= "?,?,?,?,?,?,?,?,?,?,?,"
            ' ANALIZZATA is written as a literal 0, so the row starts as not analysed; both the
            ' key read-back below and checkIfEtichettaExist filter on ANALIZZATA=0.
            SQLString &= "0,"
            SQLString &= "?,?,?,?,?,?,?,?,?,?,?,?)"

            ' ODBC binds "?" placeholders by position, not by the @names given here. The
            ' AddWithValue calls must therefore follow the placeholder order exactly: 1 for
            ' PWUTENTE, 11 from TIPORIF to DOCLINKED, then 12 from INTESTATARIOALT to IMPORTO, 24
            ' in all. Adding or moving a column means changing both lists together.
            Dim CMDInsert As New System.Data.Odbc.OdbcCommand(SQLString, DBdata, DBdataTran)
            ' Null strings are sent as empty strings. The key lookup and checkIfEtichettaExist
            ' apply the same mapping, so they compare against the values actually stored.
            CMDInsert.Parameters.AddWithValue("@PWUTENTE", If(Etichetta.pwUtente, ""))
            CMDInsert.Parameters.AddWithValue("@TIPORIF", If(Etichetta.TipoRif, ""))
            CMDInsert.Parameters.AddWithValue("@IDRIF", If(Etichetta.IDRif, ""))
            CMDInsert.Parameters.AddWithValue("@NUMERODOC", If(Etichetta.NumeroDoc, ""))
            CMDInsert.Parameters.AddWithValue("@DATADOC", Etichetta.DataDoc)
            CMDInsert.Parameters.AddWithValue("@INTESTATARIODOC", If(Etichetta.IntestatarioDoc, ""))
            ' Only the holder description goes through Utility.ValidateString with the
            ' AlphaNumeric match type before insert; if that returns Nothing, the empty string is
            ' stored.
            CMDInsert.Parameters.AddWithValue("@DESCINTESTATARIODOC", If(Utility.ValidateString(If(Etichetta.DescIntestatarioDoc, ""), TelnoVan.TelnoVan.MatchType.AlphaNumeric), ""))
            CMDInsert.Parameters.AddWithValue("@PROTOCOLLODOC", If(Etichetta.ProtocolloDoc, ""))
            CMDInsert.Parameters.AddWithValue("@TIPODOC", If(Etichetta.TipoDoc, ""))
            CMDInsert.Parameters.AddWithValue("@DESCTIPODOC", If(Etichetta.DescTipoDoc, ""))
            CMDInsert.Parameters.AddWithValue("@DESCDOC", If(Etichetta.DescDoc, ""))
            CMDInsert.Parameters.AddWithValue("@DOCLINKED", Etichetta.DocLinked)
            CMDInsert.Parameters.AddWithValue("@INTESTATARIOALT", If(Etichetta.IntestatarioAlt, ""))
            CMDInsert.Parameters.AddWithValue("@FCLIEFAT", If(Etichetta.FClieFat, ""))
            CMDInsert.Parameters.AddWithValue("@FAGENTE", If(Etichetta.FAgente, ""))
            CMDInsert.Parameters.AddWithValue("@FCAPOZONA", If(Etichetta.FCapozona, ""))
            CMDInsert.Parameters.AddWithValue("@FCONSORZIO", If(Etichetta.FConsorzio, ""))
            CMDInsert.Parameters.AddWithValue("@FASSOCIAZIONE", If(Etichetta.FAssociazione, ""))
            CMDInsert.Parameters.AddWithValue("@FPRODOTTO", If(Etichetta.FProdotto, ""))
            CMDInsert.Parameters.AddWithValue("@FLOTTO", Etichetta.FLotto)
            CMDInsert.Parameters.AddWithValue("@FCOMMESSA", If(Etichetta.FCommessa, ""))
            CMDInsert.Parameters.AddWithValue("@DATAPROTOCOLLO", Etichetta.DataProtocollo)
            CMDInsert.Parameters.AddWithValue("@VALUTA", If(Etichetta.Valuta, ""))
            ' The amount is rounded to six decimals before binding, e.g. 12.3456789 is stored as
            ' 12.345679.
            CMDInsert.Parameters.AddWithValue("@IMPORTO", Math.Round(Etichetta.Importo, 6))
            ' Any count other than exactly one affected row jumps to the catch, which yields -1.
            If CMDInsert.ExecuteNonQuery <> 1 Then Throw New Exception("er_insert_dt_arch_labeltoscan")

            'Recupero chiave
            Dim Chiave As Integer = 0

            ' The key is read back as the highest CHIAVE visible to this connection and
            ' transaction among unanalysed rows of this user with the same identifying fields.
            SQLString = "SELECT MAX(CHIAVE) FROM dt_arch_labelts WHERE PWUTENTE=? AND TIPORIF=? AND IDRIF=? AND NUMERODOC=?"
            ' Besides the user, only eight of the inserted values identify the row. An earlier
            ' unanalysed row of the same user that agrees on these fields but differs elsewhere
            ' would also match, and MAX takes the highest key among them.
            SQLString &= " AND DATADOC=? AND INTESTATARIODOC=? AND PROTOCOLLODOC=? AND TIPODOC=? AND DESCDOC=? AND ANALIZZATA=0"
            CMDInsert = New System.Data.Odbc.OdbcCommand(SQLString, DBdata, DBdataTran)
            CMDInsert.Parameters.AddWithValue("@PWUTENTE", If(Etichetta.pwUtente, ""))
            CMDInsert.Parameters.AddWithValue("@TIPORIF", If(Etichetta.TipoRif, ""))
            CMDInsert.Parameters.AddWithValue("@IDRIF", If(Etichetta.IDRif, ""))
            CMDInsert.Parameters.AddWithValue("@NUMERODOC", If(Etichetta.NumeroDoc, ""))
            CMDInsert.Parameters.AddWithValue("@DATADOC", Etichetta.DataDoc)
            CMDInsert.Parameters.AddWithValue("@INTESTATARIODOC", If(Etichetta.IntestatarioDoc, ""))
            CMDInsert.Parameters.AddWithValue("@PROTOCOLLODOC", If(Etichetta.ProtocolloDoc, ""))
            CMDInsert.Parameters.AddWithValue("@TIPODOC", If(Etichetta.TipoDoc, ""))
            CMDInsert.Parameters.AddWithValue("@DESCDOC", If(Etichetta.DescDoc, ""))

            Dim objChiave As Object
            objChiave = CMDInsert.ExecuteScalar

            ' A Nothing or DBNull result leaves Chiave at 0, and the next check turns that into
            ' the -1 failure return.
            If objChiave IsNot Nothing AndAlso objChiave IsNot DBNull.Value Then
                Chiave = Integer.Parse(objChiave)
            End If

            If Chiave <= 0 Then Throw New Exception("er_chiave_dt_arch_labeltoscan")

            Etichetta.Chiave = Chiave

            Return Chiave
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Looks for an unanalysed label that matches the given one on 19 fields and returns its
    ''' CHIAVE, or 0 when none matches. Errors are logged and also return 0, so 0 does not tell "not
    ''' found" from "failed". The user, the holder and document-type descriptions, the currency and
    ''' the amount are not compared, so a label queued by another user counts as existing.
    ''' </summary>
    Public Function checkIfEtichettaExist(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByRef Etichetta As EtichettaToScan) As Integer
        Try
            Dim Chiave As Integer = 0
            Dim SQLString As String
            SQLString = "SELECT CHIAVE FROM dt_arch_labelts WHERE "
            SQLString &= " TIPORIF=?"
            SQLString &= " AND IDRIF=?"
            SQLString &= " AND NUMERODOC=?"
            SQLString &= " AND DATADOC=?"
            SQLString &= " AND INTESTATARIODOC=?"
            SQLString &= " AND PROTOCOLLODOC=?"
            SQLString &= " AND TIPODOC=?"
            SQLString &= " AND DESCDOC=?"
            SQLString &= " AND DOCLINKED=?"
            SQLString &= " AND ANALIZZATA=0"
            SQLString &= " AND INTESTATARIOALT=?"
            SQLString &= " AND FCLIEFAT=?"
            SQLString &= " AND FAGENTE=?"
            SQLString &= " AND FCAPOZONA=?"
            SQLString &= " AND FCONSORZIO=?"
            SQLString &= " AND FASSOCIAZIONE=?"
            SQLString &= " AND FPRODOTTO=?"
            SQLString &= " AND FLOTTO=?"
            SQLString &= " AND FCOMMESSA=?"
            SQLString &= " AND DATAPROTOCOLLO=?"

            ' Parameters again bind by position. The 19 AddWithValue calls follow the placeholder
            ' order, which passes over the literal ANALIZZATA=0 condition.
            Dim CMDSelect As New System.Data.Odbc.OdbcCommand(SQLString, DBdata, DBdataTran)
            CMDSelect.Parameters.AddWithValue("@TIPORIF", If(Etichetta.TipoRif, ""))
            CMDSelect.Parameters.AddWithValue("@IDRIF", If(Etichetta.IDRif, ""))
            CMDSelect.Parameters.AddWithValue("@NUMERODOC", If(Etichetta.NumeroDoc, ""))
            CMDSelect.Parameters.AddWithValue("@DATADOC", Etichetta.DataDoc)
            CMDSelect.Parameters.AddWithValue("@INTESTATARIODOC", If(Etichetta.IntestatarioDoc, ""))
            CMDSelect.Parameters.AddWithValue("@PROTOCOLLODOC", If(Etichetta.ProtocolloDoc, ""))
            CMDSelect.Parameters.AddWithValue("@TIPODOC", If(Etichetta.TipoDoc, ""))
            CMDSelect.Parameters.AddWithValue("@DESCDOC", If(Etichetta.DescDoc, ""))
            CMDSelect.Parameters.AddWithValue("@DOCLINKED", Etichetta.DocLinked)
            CMDSelect.Parameters.AddWithValue("@INTESTATARIOALT", If(Etichetta.IntestatarioAlt, ""))
            CMDSelect.Parameters.AddWithValue("@FCLIEFAT", If(Etichetta.FClieFat, ""))
            CMDSelect.Parameters.AddWithValue("@FAGENTE", If(Etichetta.FAgente, ""))
            CMDSelect.Parameters.AddWithValue("@FCAPOZONA", If(Etichetta.FCapozona, ""))
            CMDSelect.Parameters.AddWithValue("@FCONSORZIO", If(Etichetta.FConsorzio, ""))
            CMDSelect.Parameters.AddWithValue("@FASSOCIAZIONE", If(Etichetta.FAssociazione, ""))
            CMDSelect.Parameters.AddWithValue("@FPRODOTTO", If(Etichetta.FProdotto, ""))
            CMDSelect.Parameters.AddWithValue("@FLOTTO", Etichetta.FLotto)
            CMDSelect.Parameters.AddWithValue("@FCOMMESSA", If(Etichetta.FCommessa, ""))
            CMDSelect.Parameters.AddWithValue("@DATAPROTOCOLLO", Etichetta.DataProtocollo)

            Dim objChiave As Object
            ' ExecuteScalar gives the CHIAVE of the first returned row. With no ORDER BY, the
            ' database decides which of several matching rows that is.
            objChiave = CMDSelect.ExecuteScalar

            If objChiave IsNot Nothing AndAlso objChiave IsNot DBNull.Value Then
                Chiave = Integer.Parse(objChiave)
            End If

            Return Chiave
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return 0
        End Try
    End Function
#End Region

#Region "Temp Documenti da scannerizzare"
    ''' <summary>
    ''' Builds a TempScanDoc from the row at RigheDati.Current, so the caller must already have
    ''' called MoveNext and got True; this method does not advance the enumerator. Column values are
    ''' assigned straight to the properties through VB's implicit conversions. If any assignment
    ''' throws, for example on a column missing from the row, the error is logged and Nothing is
    ''' returned.
    ''' </summary>
    Public Function RiempiStrutturaTempScanDoc(RigheDati As IEnumerator(Of DataRow)) As TempScanDoc
        Try
            'Popolamento oggetto
            Dim TempScanDoc As New TempScanDoc With {.Chiave = RigheDati.Current("CHIAVE"), .SessionID = RigheDati.Current("SESSIONID"), .UtenteScan = RigheDati.Current("UTENTESCAN"),
                                                     .kEtichetta = RigheDati.Current("KETICHETTA"), .TipoRiferimento = RigheDati.Current("TIPORIFERIMENTO"), .Riferimento = RigheDati.Current("RIFERIMENTO"),
                                                     .NumeroDocumento = RigheDati.Current("NUMERODOCUMENTO"), .DataDocumento = RigheDati.Current("DATADOCUMENTO"), .Elemento = RigheDati.Current("ELEMENTO"),
                                                     .Protocollo = RigheDati.Current("PROTOCOLLO"), .TipoDocumento = RigheDati.Current("TIPODOCUMENTO"), .DescDoc = RigheDati.Current("DESCDOC"), .DocLinked = RigheDati.Current("DOCLINKED"),
                                                     .IntestatarioAlt = RigheDati.Current("INTESTATARIOALT"), .FClieFat = RigheDati.Current("FCLIEFAT"), .FAgente = RigheDati.Current("FAGENTE"), .FCapozona = RigheDati.Current("FCAPOZONA"),
                                                     .FConsorzio = RigheDati.Current("FCONSORZIO"), .FAssociazione = RigheDati.Current("FASSOCIAZIONE"), .FProdotto = RigheDati.Current("FPRODOTTO"), .FLotto = RigheDati.Current("FLOTTO"),
                                                     .FCommessa = RigheDati.Current("FCOMMESSA"), .TotPage = RigheDati.Current("TOTPAGE"), .DataProtocollo = RigheDati.Current("DATAPROTOCOLLO"),
                                                     .Valuta = RigheDati.Current("VALUTA"), .Importo = RigheDati.Current("IMPORTO")}
            Return TempScanDoc
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection, loads the scanned document with key Chiave outside any
    ''' transaction, then closes the connection. The Finally also closes it when the load throws
    ''' before the explicit Close. Nothing means no row, a failed fill or an error.
    ''' </summary>
    Public Function RecuperaTempScanDocument(Chiave As Integer) As TempScanDoc
        Dim DBData As New Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim Oggetto As TempScanDoc
            Oggetto = RecuperaTempScanDocument(DBData, Nothing, Chiave)

            DBData.Close()

            Return Oggetto

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Uses the caller's already open connection without a transaction and leaves it open
    ''' afterwards.
    ''' </summary>
    Public Function RecuperaTempScanDocument(ByRef DBData As Odbc.OdbcConnection, Chiave As Integer) As TempScanDoc
        Try
            Return RecuperaTempScanDocument(DBData, Nothing, Chiave)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Loads the tm_arch_scandoc row whose CHIAVE equals Chiave. The key is an Integer concatenated
    ''' into the SQL, so the text is only digits with an optional minus sign. The command joins
    ''' DBdataTran only when one is given, which lets a caller read rows written earlier in its own
    ''' transaction.
    ''' </summary>
    Public Function RecuperaTempScanDocument(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, Chiave As Integer) As TempScanDoc
        Try
            'Lettura Documento
            Dim TempScanDoc As TempScanDoc
            TempScanDoc = Nothing
            Dim SQLString As String
            SQLString = "SELECT * FROM tm_arch_scandoc WHERE CHIAVE=" & Chiave

            Dim CMDtm_arch_labeltoscan As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                CMDtm_arch_labeltoscan = New OdbcCommand(SQLString, DBdata)
            Else
                CMDtm_arch_labeltoscan = New OdbcCommand(SQLString, DBdata, DBdataTran)
            End If

            Dim Da As New OdbcDataAdapter(CMDtm_arch_labeltoscan)
            Dim DT As New DataTable

            'Ciclo di lettura
            Da.Fill(DT)
            ' The enumerator is handed to the fill helper, which reads only Current; every
            ' MoveNext call happens in this loop.
            Dim RigheDati As IEnumerator(Of DataRow) = CType(DT.Rows.GetEnumerator, IEnumerator(Of DataRow))
            ' Each row overwrites TempScanDoc, so with several matches the last row is returned,
            ' and with none the initial Nothing is returned.
            While RigheDati.MoveNext
                'Popolamento oggetto
                TempScanDoc = RiempiStrutturaTempScanDoc(RigheDati)
            End While

            Return TempScanDoc
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Own-connection variant of the list load for one scanning user. It returns Nothing on error
    ''' and an empty list when the user has no documents.
    ''' </summary>
    Public Function RecuperaListaTempScanDoc(UtenteScan As String) As ArrayList
        Dim DBData As New Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim Lista As ArrayList
            Lista = RecuperaListaTempScanDoc(DBData, Nothing, UtenteScan)

            DBData.Close()

            Return Lista
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Borrowed-connection variant; the caller's connection stays open and no transaction is used.
    ''' </summary>
    Public Function RecuperaListaTempScanDoc(ByRef DBdata As Odbc.OdbcConnection, UtenteScan As String) As ArrayList
        Try
            Return RecuperaListaTempScanDoc(DBdata, Nothing, UtenteScan)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Loads every tm_arch_scandoc row of a scanning user, ordered by KETICHETTA so that documents
    ''' with the same label key come back together. A null user is queried as the empty string.
    ''' Items are TempScanDoc objects in an untyped ArrayList, so callers cast each entry.
    ''' </summary>
    Public Function RecuperaListaTempScanDoc(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, UtenteScan As String) As ArrayList
        Try
            'Lettura Documento
            Dim TempScanDoc As TempScanDoc
            Dim Lista As New ArrayList

            Dim SQLString As String
            SQLString = "SELECT * FROM tm_arch_scandoc WHERE UTENTESCAN=?"
            SQLString &= " ORDER BY KETICHETTA"

            Dim CMDtm_arch_labeltoscan As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                CMDtm_arch_labeltoscan = New OdbcCommand(SQLString, DBdata)
            Else
                CMDtm_arch_labeltoscan = New OdbcCommand(SQLString, DBdata, DBdataTran)
            End If
            CMDtm_arch_labeltoscan.Parameters.AddWithValue("@UTENTESCAN", If(UtenteScan, ""))

            Dim Da As New OdbcDataAdapter(CMDtm_arch_labeltoscan)
            Dim DT As New DataTable

            'Ciclo di lettura
            Da.Fill(DT)
            Dim RigheDati As IEnumerator(Of DataRow) = CType(DT.Rows.GetEnumerator, IEnumerator(Of DataRow))
            While RigheDati.MoveNext
                'Popolamento oggetto
                TempScanDoc = RiempiStrutturaTempScanDoc(RigheDati)

                ' A row whose fill failed is still added, as Nothing, so list positions keep
                ' matching the result rows.
                Lista.Add(TempScanDoc)
            End While

            Return Lista
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
#End Region

#Region "Temp Documenti da scannerizzare - Pagine"
    ''' <summary>
    ''' Same contract as RiempiStrutturaTempScanDoc, but for a page row: reads only Current, and
    ''' returns Nothing after logging if any column assignment throws.
    ''' </summary>
    Public Function RiempiStrutturaTempScanDoc_Page(RigheDati As IEnumerator(Of DataRow)) As TempScanDoc_Page
        Try
            'Popolamento oggetto
            Dim TempScanDoc_Page As New TempScanDoc_Page With {.Chiave = RigheDati.Current("CHIAVE"), .SessionID = RigheDati.Current("SESSIONID"), .UtenteScan = RigheDati.Current("UTENTESCAN"),
                                                               .kDocumento = RigheDati.Current("KDOCUMENTO"), .Ordine = RigheDati.Current("ORDINE"),
                                                               .Path = RigheDati.Current("PATH"), .PathImmagine = RigheDati.Current("PATHIMMAGINE"), .PathOrigine = RigheDati.Current("PATHORIGINE")}
            Return TempScanDoc_Page
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens and closes its own connection around the single-page load; the Finally closes it on
    ''' error as well.
    ''' </summary>
    Public Function RecuperaTempScanDoc_Page(Chiave As Integer) As TempScanDoc_Page
        Dim DBData As New Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim Oggetto As TempScanDoc_Page
            Oggetto = RecuperaTempScanDoc_Page(DBData, Nothing, Chiave)

            DBData.Close()

            Return Oggetto

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Borrowed-connection variant of the single-page load, with no transaction.
    ''' </summary>
    Public Function RecuperaTempScanDoc_Page(ByRef DBData As Odbc.OdbcConnection, Chiave As Integer) As TempScanDoc_Page
        Try
            Return RecuperaTempScanDoc_Page(DBData, Nothing, Chiave)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Loads the tm_arch_scandoc_pag row whose CHIAVE equals Chiave, joining DBdataTran only when
    ''' given. As with documents, the last matching row wins and no row gives Nothing.
    ''' </summary>
    Public Function RecuperaTempScanDoc_Page(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, Chiave As Integer) As TempScanDoc_Page
        Try
            'Lettura Documento
            Dim TempScanDoc_Page As TempScanDoc_Page
            TempScanDoc_Page = Nothing
            Dim SQLString As String
            SQLString = "SELECT * FROM tm_arch_scandoc_pag WHERE CHIAVE=" & Chiave

            Dim CMDtm_arch_labeltoscan As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                CMDtm_arch_labeltoscan = New OdbcCommand(SQLString, DBdata)
            Else
                CMDtm_arch_labeltoscan = New OdbcCommand(SQLString, DBdata, DBdataTran)
            End If

            Dim Da As New OdbcDataAdapter(CMDtm_arch_labeltoscan)
            Dim DT As New DataTable

            'Ciclo di lettura
            Da.Fill(DT)
            Dim RigheDati As IEnumerator(Of DataRow) = CType(DT.Rows.GetEnumerator, IEnumerator(Of DataRow))
            While RigheDati.MoveNext
                'Popolamento oggetto
                TempScanDoc_Page = RiempiStrutturaTempScanDoc_Page(RigheDati)
            End While

            Return TempScanDoc_Page
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Loads all pages of document kDocumento on a connection it opens and closes itself; Nothing
    ''' signals an error, an empty list means no pages.
    ''' </summary>
    Public Function RecuperaListaTempScanDoc_Page(kDocumento As Integer) As ArrayList
        Dim DBData As New Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim Lista As ArrayList
            Lista = RecuperaListaTempScanDoc_Page(DBData, Nothing, kDocumento)

            DBData.Close()

            Return Lista
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Borrowed-connection variant of the page list load, with no transaction.
    ''' </summary>
    Public Function RecuperaListaTempScanDoc_Page(ByRef DBdata As Odbc.OdbcConnection, kDocumento As Integer) As ArrayList
        Try
            Return RecuperaListaTempScanDoc_Page(DBdata, Nothing, kDocumento)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the pages whose KDOCUMENTO equals kDocumento, ordered by ORDINE so that the list is
    ''' in page sequence. The integer key is concatenated into the SQL text. Failed fills appear as
    ''' Nothing entries, as in the document list.
    ''' </summary>
    Public Function RecuperaListaTempScanDoc_Page(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, kDocumento As Integer) As ArrayList
        Try
            'Lettura Documento
            Dim TempScanDoc_Page As TempScanDoc_Page
            Dim Lista As New ArrayList

            Dim SQLString As String
            SQLString = "SELECT * FROM tm_arch_scandoc_pag WHERE KDOCUMENTO=" & kDocumento
            SQLString &= " ORDER BY ORDINE"

            Dim CMDtm_arch_labeltoscan As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                CMDtm_arch_labeltoscan = New OdbcCommand(SQLString, DBdata)
            Else
                CMDtm_arch_labeltoscan = New OdbcCommand(SQLString, DBdata, DBdataTran)
            End If

            Dim Da As New OdbcDataAdapter(CMDtm_arch_labeltoscan)
            Dim DT As New DataTable

            'Ciclo di lettura
            Da.Fill(DT)
            Dim RigheDati As IEnumerator(Of DataRow) = CType(DT.Rows.GetEnumerator, IEnumerator(Of DataRow))
            While RigheDati.MoveNext
                'Popolamento oggetto
                TempScanDoc_Page = RiempiStrutturaTempScanDoc_Page(RigheDati)

                Lista.Add(TempScanDoc_Page)
            End While

            Return Lista
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Own-connection wrapper that passes no transaction to the overload taking connection,
    ''' transaction and user, then closes the connection; Nothing on error.
    ''' </summary>
    Public Function RecuperaListaTempScanDoc_PageNoRif(UtenteScan As String) As ArrayList
        Dim DBData As New Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim Lista As ArrayList
            Lista = RecuperaListaTempScanDoc_PageNoRif(DBData, Nothing, UtenteScan)

            DBData.Close()

            Return Lista
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Borrowed-connection variant that passes Nothing as the transaction and leaves the caller's
    ''' connection open.
    ''' </summary>
    Public Function RecuperaListaTempScanDoc_PageNoRif(ByRef DBdata As Odbc.OdbcConnection, UtenteScan As String) As ArrayList
        Try
            Return RecuperaListaTempScanDoc_PageNoRif(DBdata, Nothing, UtenteScan)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#End Region

#End Region
End Class
