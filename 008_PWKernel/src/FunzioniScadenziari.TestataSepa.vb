' Reads and creates SEPA distinta headers (dt_scad_sepa), the scadenze tied to them (dt_scad) and
' their payment header (dt_scad_pagh) over ODBC on the company database. Most public functions
' come in three overloads: one opens and closes its own connection from Login.DBAziendaString, one
' reuses a caller's open connection, and one also takes an optional transaction and runs the
' query. Every query keeps only rows whose DITTA is blank or equals Login.Azienda and whose STATO
' is blank. Errors are logged through Utility.LogRecord and become Nothing, False or -1 rather
' than exceptions. CreaTestataSEPA builds the XML, inserts the header, saves and links the file,
' stamps KSEPA on each scadenza and can mark them paid, all inside transactions on the data and
' archive connections that the outer overload commits or rolls back together.
Imports System.Data.Odbc

Partial Public Class FunzioniScadenziari

#Region "Variabili globali di classe"
#End Region
#Region "SEPA"
    ''' <summary>
    ''' Maps the row under the enumerator's cursor into a TestataSEPA, so the caller must already
    ''' have called MoveNext and got True. Any exception while reading a column, such as a missing
    ''' column name, is logged and gives Nothing.
    ''' </summary>
    Private Function RiempiStrutturaTestataSEPA(ByVal RigheDati As IEnumerator) As TestataSEPA
        Try
            ' Current is an Object, so each column is looked up by name at run time and converted
            ' to the property's type on assignment.
            Return New TestataSEPA With {.Chiave = RigheDati.Current("CHIAVE"), _
                                         .Descrizione = RigheDati.Current("DESCRIZIONE"), _
                                         .Banca = RigheDati.Current("BANCA"), _
                                         .Data = RigheDati.Current("DATA"), _
                                         .Totale = RigheDati.Current("TOTALE"), _
                                         .Esito = RigheDati.Current("ESITO"), _
                                         .KDoc = RigheDati.Current("KDOC"), _
                                         .Pagato = RigheDati.Current("PAGATO"), _
                                         .ModRagg = RigheDati.Current("MODRAGG")}
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Owns its connection: opens it, delegates to the transaction-aware overload with no
    ''' transaction, and closes it.
    ''' </summary>
    Public Function RecuperaTestataSEPA(ByVal Chiave As Integer) As TestataSEPA
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim tTestata As TestataSEPA

            tTestata = RecuperaTestataSEPA(DBData, Nothing, Chiave)

            ' Closed here on success; the Finally check closes it only when an exception left it
            ' open.
            DBData.Close()

            Return tTestata
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Uses the caller's already open connection and leaves its lifetime to the caller.
    ''' </summary>
    Public Function RecuperaTestataSEPA(ByRef DBData As OdbcConnection, ByVal Chiave As Integer) As TestataSEPA
        Try
            Return RecuperaTestataSEPA(DBData, Nothing, Chiave)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    Public Function RecuperaTestataSEPA(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, _
                                        ByVal Chiave As Integer) As TestataSEPA
        Try
            ' CHIAVE is concatenated as an integer, while DITTA is bound through the single ?
            ' placeholder; ODBC binds by position, so the "@DITTA" name below has no effect and
            ' only the order matters.
            Dim sSql As String = "SELECT * FROM dt_scad_sepa WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND (STATO IS NULL OR STATO = '') AND CHIAVE = " & Chiave
            Dim cmdMyCommand As OdbcCommand = Nothing
            If DBDataTran Is Nothing Then
                cmdMyCommand = New OdbcCommand(sSql, DBData)
            Else
                cmdMyCommand = New OdbcCommand(sSql, DBData, DBDataTran)
            End If
            ' A Nothing company binds as an empty string, so only rows with NULL or blank DITTA
            ' then match.
            cmdMyCommand.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))
            Dim daMyDataAdapter As New OdbcDataAdapter(cmdMyCommand)
            Dim dtMyTable As New DataTable
            daMyDataAdapter.Fill(dtMyTable)
            Dim riEnum As IEnumerator = dtMyTable.Rows.GetEnumerator
            Dim tTestata As TestataSEPA
            tTestata = Nothing
            ' Zero matching rows leave tTestata as Nothing; with several, each overwrites the
            ' previous and the last row read is returned.
            While riEnum.MoveNext
                tTestata = RiempiStrutturaTestataSEPA(riEnum)
            End While
            Return tTestata
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Opens its own connection to list the scadenze grouped under one SEPA header key.
    ''' </summary>
    Public Function RecuperaListaScadenzeSEPA(ByVal KSepa As Integer) As ArrayList
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim tElencoScad As ArrayList

            tElencoScad = RecuperaListaScadenzeSEPA(DBData, Nothing, KSepa)

            DBData.Close()

            Return tElencoScad
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    Public Function RecuperaListaScadenzeSEPA(ByRef DBData As OdbcConnection, ByVal KSepa As Integer) As ArrayList
        Try
            Return RecuperaListaScadenzeSEPA(DBData, Nothing, KSepa)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    Public Function RecuperaListaScadenzeSEPA(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, _
                                              ByVal KSepa As Integer) As ArrayList
        Try
            ' Picks every active scadenza of the company whose KSEPA equals the given header key.
            Dim sSql As String = "SELECT * FROM dt_scad WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND (STATO IS NULL OR STATO = '') AND KSEPA = " & KSepa
            Dim cmdMyCommand As OdbcCommand = Nothing
            If DBDataTran Is Nothing Then
                cmdMyCommand = New OdbcCommand(sSql, DBData)
            Else
                cmdMyCommand = New OdbcCommand(sSql, DBData, DBDataTran)
            End If
            cmdMyCommand.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))
            Dim daMyDataAdapter As New OdbcDataAdapter(cmdMyCommand)
            Dim dtMyTable As New DataTable
            daMyDataAdapter.Fill(dtMyTable)
            Dim riEnum As IEnumerator = dtMyTable.Rows.GetEnumerator
            Dim tElencoScad As New ArrayList
            While riEnum.MoveNext
                ' One element per row, built by RiempiStrutturaScadenza; no rows give an empty
                ' ArrayList, so Nothing from this function means an error, not an empty result.
                tElencoScad.Add(RiempiStrutturaScadenza(riEnum))
            End While
            Return tElencoScad
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Opens its own connection and returns the keys of a SEPA header's scadenze as one
    ''' comma-separated string.
    ''' </summary>
    Public Function RecuperaListaChiaviScadenzeSEPA(ByVal KSepa As Integer) As String
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim tElencoScad As String

            tElencoScad = RecuperaListaChiaviScadenzeSEPA(DBData, Nothing, KSepa)

            DBData.Close()

            Return tElencoScad
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    Public Function RecuperaListaChiaviScadenzeSEPA(ByRef DBData As OdbcConnection, ByVal KSepa As Integer) As String
        Try
            Return RecuperaListaChiaviScadenzeSEPA(DBData, Nothing, KSepa)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    Public Function RecuperaListaChiaviScadenzeSEPA(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, _
                                                    ByVal KSepa As Integer) As String
        Try
            ' Same filter as the list query above, but only the CHIAVE column is read.
            Dim sSql As String = "SELECT CHIAVE FROM dt_scad WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND (STATO IS NULL OR STATO = '') AND KSEPA = " & KSepa
            Dim cmdMyCommand As OdbcCommand = Nothing
            If DBDataTran Is Nothing Then
                cmdMyCommand = New OdbcCommand(sSql, DBData)
            Else
                cmdMyCommand = New OdbcCommand(sSql, DBData, DBDataTran)
            End If
            cmdMyCommand.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))
            Dim daMyDataAdapter As New OdbcDataAdapter(cmdMyCommand)
            Dim dtMyTable As New DataTable
            daMyDataAdapter.Fill(dtMyTable)
            Dim riEnum As IEnumerator = dtMyTable.Rows.GetEnumerator
            Dim tElencoScad As String
            tElencoScad = ""
            While riEnum.MoveNext
                ' Each key is appended with a trailing comma: keys 5, 9 and 12 build "5,9,12,".
                tElencoScad = tElencoScad & riEnum.Current("CHIAVE") & ","
            End While
            ' The trailing comma is stripped, so "5,9,12," becomes "5,9,12"; with no rows the
            ' result stays "", while Nothing signals an error.
            If If(tElencoScad, "").Trim.EndsWith(",") Then tElencoScad = If(tElencoScad, "").Trim.TrimEnd(","c)
            Return tElencoScad
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Opens its own connection and fetches the payment header whose KSEPA is the given SEPA key.
    ''' </summary>
    Public Function RecuperaPagamentoSEPA(ByVal KSepa As Integer) As TestataPagamento
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim tTestata As TestataPagamento

            tTestata = RecuperaPagamentoSEPA(DBData, Nothing, KSepa)

            DBData.Close()

            Return tTestata
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    Public Function RecuperaPagamentoSEPA(ByRef DBData As OdbcConnection, ByVal KSepa As Integer) As TestataPagamento
        Try
            Return RecuperaPagamentoSEPA(DBData, Nothing, KSepa)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    Public Function RecuperaPagamentoSEPA(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, _
                                          ByVal KSepa As Integer) As TestataPagamento
        Try
            Dim sSql As String = "SELECT * FROM dt_scad_pagh WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND (STATO IS NULL OR STATO = '') AND KSEPA = " & KSepa
            Dim cmdMyCommand As OdbcCommand = Nothing
            If DBDataTran Is Nothing Then
                cmdMyCommand = New OdbcCommand(sSql, DBData)
            Else
                cmdMyCommand = New OdbcCommand(sSql, DBData, DBDataTran)
            End If
            cmdMyCommand.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))
            Dim daMyDataAdapter As New OdbcDataAdapter(cmdMyCommand)
            Dim dtMyTable As New DataTable
            daMyDataAdapter.Fill(dtMyTable)
            Dim riEnum As IEnumerator = dtMyTable.Rows.GetEnumerator
            Dim tTestata As TestataPagamento
            tTestata = Nothing
            While riEnum.MoveNext
                ' As with the SEPA header, no rows give Nothing and several rows give the last one
                ' read.
                tTestata = RiempiStrutturaTestataPagamento(riEnum)
            End While
            Return tTestata
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Tells whether a scadenza is already assigned to a SEPA header, opening its own connection.
    ''' </summary>
    Public Function ControllaPresenzaSEPA(ByVal KScad As Integer) As Boolean
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim bRis As Boolean

            bRis = ControllaPresenzaSEPA(DBData, Nothing, KScad)

            DBData.Close()

            Return bRis
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    Public Function ControllaPresenzaSEPA(ByRef DBData As OdbcConnection, ByVal KScad As Integer) As Boolean
        Try
            Return ControllaPresenzaSEPA(DBData, Nothing, KScad)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    Public Function ControllaPresenzaSEPA(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, _
                                          ByVal KScad As Integer) As Boolean
        Try
            Dim sSql As String
            sSql = "SELECT KSEPA FROM dt_scad WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND (STATO IS NULL OR STATO = '') AND CHIAVE = " & KScad
            Dim cmdMyCommand As OdbcCommand = Nothing
            If DBDataTran Is Nothing Then
                cmdMyCommand = New OdbcCommand(sSql, DBData)
            Else
                cmdMyCommand = New OdbcCommand(sSql, DBData, DBDataTran)
            End If
            cmdMyCommand.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))
            ' ExecuteScalar gives the first row's KSEPA; no matching row gives Nothing, which
            ' converts to 0, while a NULL KSEPA fails the conversion and ends in the Catch with
            ' False.
            Dim iKSepa As Integer = cmdMyCommand.ExecuteScalar()
            ' The Integer is tested as a Boolean: any nonzero key such as 7 yields True, 0 yields
            ' False.
            If iKSepa Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Opens four connections, two of them on the company database: DBData carries the write
    ''' transaction, while DBDataRead is passed for the reads that build the XML and for the
    ''' paid-marking step. DBSys uses Login.DBString and DBArch the archive database.
    ''' </summary>
    Public Function CreaTestataSEPA(ByVal Banca As String, ByVal Data As Integer, ByVal Valuta As String, _
                                    ByVal ListaScad As String, ByRef Errore As String, ByRef ParametroErrore As String, ByVal ModRagg As ModalitaRaggruppamentoScad) As Integer
        Dim DBData As New OdbcConnection
        Dim DBDataRead As New OdbcConnection
        Dim DBSys As New OdbcConnection
        Dim DBArch As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Dim DBArchTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBDataRead.ConnectionString = Login.DBAziendaString
            DBSys.ConnectionString = Login.DBString
            DBArch.ConnectionString = Login.DBArchivioString

            DBData.Open()
            DBDataRead.Open()
            DBSys.Open()
            DBArch.Open()

            ' Two separate transactions, one on the company data and one on the archive, so the
            ' header rows and the saved document are committed or rolled back as a pair.
            DBDataTran = DBData.BeginTransaction
            DBArchTran = DBArch.BeginTransaction

            Dim iIdSEPA As Integer

            iIdSEPA = CreaTestataSEPA(DBData, DBDataTran, DBDataRead, DBSys, DBArch, DBArchTran, Banca, Data, Valuta, ListaScad, Errore, ParametroErrore, ModRagg)
            ' A non-positive key from the inner overload is turned into an exception so that the
            ' Catch rolls back both transactions and -1 is returned.
            If iIdSEPA <= 0 Then Throw New Exception("er_CreaTestataSEPA_" & Banca & "_" & Data)

            DBDataTran.Commit()
            ' Cleared right after commit so that, if the archive commit then throws, the Catch
            ' does not try to roll back an already committed data transaction.
            DBDataTran = Nothing
            DBArchTran.Commit()

            DBData.Close()
            DBDataRead.Close()
            DBSys.Close()
            DBArch.Close()
            Return iIdSEPA
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            If DBArchTran IsNot Nothing Then DBArchTran.Rollback()
            Return -1
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
            If DBDataRead.State <> ConnectionState.Closed Then DBDataRead.Close()
            If DBSys.State <> ConnectionState.Closed Then DBSys.Close()
            If DBArch.State <> ConnectionState.Closed Then DBArch.Close()
        End Try
    End Function
    ''' <summary>
    ''' Does the work on connections and transactions the caller has opened; every step that fails
    ''' throws, so the caller's rollback undoes all writes made so far, and -1 is returned.
    ''' </summary>
    Public Function CreaTestataSEPA(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, _
                                    ByRef DBDataRead As OdbcConnection, ByRef DBSys As OdbcConnection, _
                                    ByRef DBArch As OdbcConnection, ByRef DBArchTran As OdbcTransaction, _
                                    ByVal Banca As String, ByVal Data As Integer, ByVal Valuta As String, _
                                    ByVal ListaScad As String, ByRef Errore As String, ByRef ParametroErrore As String, ByVal ModRagg As ModalitaRaggruppamentoScad) As Integer
        Try
            If Not Login.validLicense Then Throw New Exception("er_validLicence")
            Dim sXML As String
            Dim sFilePath As String
            Dim iKDoc As Integer
            Dim iTotaleDistinta As Decimal = 0
            Dim iKSepa As Integer
            sXML = ""
            ' Only a currency that trims to exactly "EUR" (case-sensitive) uses the domestic
            ' generator; any other code goes to the foreign one.
            If Not Valuta.Trim.Equals("EUR", StringComparison.InvariantCulture) Then
                ' The generators receive iTotaleDistinta, Errore and ParametroErrore; afterwards
                ' iTotaleDistinta is the value written as TOTALE and Errore is checked below.
                sXML = GeneraFileDistintaSEPA_Pagamento_Estero(DBDataRead, DBSys, Banca, Data, ListaScad, iTotaleDistinta, Errore, ParametroErrore, ModRagg)
            Else
                sXML = GeneraFileDistintaSEPA_Pagamento(DBDataRead, DBSys, Banca, Data, ListaScad, iTotaleDistinta, Errore, ParametroErrore, ModRagg)
            End If
            ' An empty XML or a non-empty Errore aborts before anything is written, so no header
            ' row is created.
            If If(sXML, "").Trim = "" Then Throw New Exception("er_GeneraFileDistintaSEPA_Pagamento_" & Banca & "_" & Data & "_" & ListaScad)
            If If(Errore, "").Trim <> "" Then Throw New Exception(Errore)
            ' Inserts the header row and gets its new key, which then names the document and is
            ' stamped on the scadenze.
            iKSepa = CreaTestataSEPA_Dati(DBData, DBDataTran, Banca, Data, Valuta, iTotaleDistinta, ModRagg)
            If iKSepa <= 0 Then Throw New Exception("er_CreaTestataSEPA_Dati")
            Dim FD As New FunzioniDocumentale(Login)
            ' Data is an Integer of yyyyMMdd digits and is parsed through its string form to
            ' choose the year folder; a value not in that form throws. The file name carries the
            ' current time to the second.
            sFilePath = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.TypeDocumentale, "SEPA", "", "", Date.ParseExact(Data, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).Year, "") & _
                        "SEPA_" & Date.Now.ToString("yyyyMMdd_HHmmss") & ".xml"
            ' The XML is saved through the documentale functions inside both transactions, tagged
            ' with the SEPA key, and its document key is returned.
            iKDoc = FD.SalvaFile(DBData, DBDataTran, DBArch, DBArchTran, sFilePath, sXML, 0, "Distinta SEPA " & iKSepa & " del " & Data, "SEPA", iKSepa, "SEPA", iKSepa, "", 0, "xml", Data, FunzioniDocumentale.TipoPercorso.Relativo, 0, "", 0)
            If iKDoc <= 0 Then Throw New Exception("er_SalvaFile")
            ' KDOC was inserted as 0 and is set here; exactly one header row must be updated or
            ' everything is undone.
            Dim sSql As String = "UPDATE dt_scad_sepa SET KDOC = " & iKDoc & " WHERE CHIAVE = " & iKSepa
            Dim mycmd As New OdbcCommand(sSql, DBData, DBDataTran)
            If mycmd.ExecuteNonQuery <> 1 Then Throw New Exception("er_LegaDocSEPA_" & iKSepa)

            ' Entries that are not positive integers are skipped silently: "12, ,x,15" updates
            ' only 12 and 15, since TryParse allows surrounding spaces.
            Dim sListaKscad() As String = ListaScad.Split(","c)
            Dim iKScad As Integer = 0
            For Each item As String In sListaKscad
                If Integer.TryParse(item, iKScad) AndAlso iKScad > 0 Then
                    If Not AggiornaKSepaSuScad(DBData, DBDataTran, iKScad, iKSepa) Then Throw New Exception("er_AggiornaKSepaSuScad_" & iKScad & "_" & iKSepa)
                End If
            Next

            ' The bank is read from the system database; a blank CodiceBanca is treated as not
            ' found and rolls back the whole distinta.
            Dim tPW As New FunzioniPegasoWeb(Login)
            Dim tBA As FunzioniPegasoWeb.StrutturaBancaAzienda
            tBA = tPW.RecuperaBancaAzienda(DBSys, Banca, True)
            If If(tBA.CodiceBanca, "").Trim = "" Then Throw New Exception("er_RecuperaBancaAzienda_" & Banca)
            'paga se l'opzione è abilitata.
            If tBA.AutoPagaSepa Then
                ' With the bank's AutoPagaSepa option set, the scadenze are marked paid with
                ' today's date as a yyyyMMdd integer; a failure undoes the distinta.
                If Not ImpostaPagatoScadenzeSepa(DBData, DBDataTran, DBDataRead, iKSepa, CInt(Date.Now.ToString("yyyyMMdd"))) Then Throw New Exception("er_ImpostaPagatoScadenzeSepa_" & iKSepa)
            End If
            Return iKSepa
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function
    ''' <summary>
    ''' Inserts one dt_scad_sepa row with a newly computed key and returns that key, or -1 on
    ''' failure.
    ''' </summary>
    Private Function CreaTestataSEPA_Dati(ByRef DBData As OdbcConnection, _
                                          ByRef DBDataTran As OdbcTransaction, _
                                          ByVal Banca As String, _
                                          ByVal Data As Integer, _
                                          ByVal Valuta As String, _
                                          ByVal TotaleDistinta As Decimal, _
                                          ByVal ModRaggrScad As ModalitaRaggruppamentoScad) As Integer
        Try
            If Not Login.validLicense Then Throw New Exception("er_validLicence")
            Dim iIdSepa As Integer = 1
            ' The next key is one more than the largest existing CHIAVE, or 1 on an empty table: a
            ' maximum of 41 gives 42.
            Dim sSql As String = "SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_scad_sepa"
            Dim cmdMyCommand As New OdbcCommand(sSql, DBData, DBDataTran)
            ' Appending "" turns a Nothing result into "", in which case iIdSepa keeps its
            ' starting value of 1.
            Dim sRis As String = cmdMyCommand.ExecuteScalar & ""
            If sRis <> "" Then iIdSepa = Integer.Parse(sRis)
            ' The six ? placeholders are USERINUSE, PWUTENTE, PWPROGRAMMA, DITTA, BANCA and
            ' VALUTA, in that order, matching the order of the AddWithValue calls below.
            sSql = "INSERT INTO dt_scad_sepa(INUSE, USERINUSE, PRGINUSE, PWDATA, PWUTENTE, PWPROGRAMMA, DITTA, STATO, CHIAVE, BANCA, DATA, DESCRIZIONE, VALUTA, TOTALE, ESITO, KDOC, PAGATO,MODRAGG) VALUES"
            sSql &= "(0, ?, '', CURRENT_TIMESTAMP, ?, ?, ?, '',"
            sSql &= iIdSepa & ","
            sSql &= "?,"
            sSql &= Data & ","
            ' The description holds the new key and the current time, for example "SEPA 42 del"
            ' followed by the date and minutes.
            sSql &= "'SEPA " & iIdSepa & " del " & Date.Now.ToString("dd/MM/yyyy HH:mm") & "',"
            sSql &= "?,"
            ' The total becomes a SQL literal by text replacement: a decimal comma of the current
            ' culture is turned into a dot, so 1234,56 gives 1234.56.
            sSql &= Math.Round(TotaleDistinta, 6, MidpointRounding.AwayFromZero).ToString.Replace(",", ".") & ","
            ' ESITO starts empty, KDOC and PAGATO start at 0, and MODRAGG receives the numeric
            ' value of the grouping mode.
            sSql &= "''" & ","
            sSql &= 0 & ","
            sSql &= 0 & ","
            sSql &= ModRaggrScad & ")"
            cmdMyCommand = New OdbcCommand(sSql, DBData, DBDataTran)
            cmdMyCommand.Parameters.AddWithValue("@USERINUSE", If(Login.SessionID, ""))
            cmdMyCommand.Parameters.AddWithValue("@PWUTENTE", If(Login.Utente, ""))
            cmdMyCommand.Parameters.AddWithValue("@PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))
            cmdMyCommand.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))
            ' The bank code is trimmed and passed through Utility.ValidateString; a Nothing result
            ' is bound as an empty string.
            cmdMyCommand.Parameters.AddWithValue("@BANCA", If(Utility.ValidateString(If(Banca, "").Trim, TelnoVan.TelnoVan.MatchType.TypeTestoConMaiuscoleMinuscole), ""))
            cmdMyCommand.Parameters.AddWithValue("@VALUTA", If(Utility.ValidateString(Valuta, TelnoVan.TelnoVan.MatchType.TypeTestoConMaiuscoleMinuscole), ""))
            ' Zero affected rows is treated as a failed insert and gives -1 through the Catch.
            If cmdMyCommand.ExecuteNonQuery() <= 0 Then Throw New Exception("er_INSERT INTO dt_scad_sepa")
            Return iIdSepa
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function
#End Region
#Region "Altre funzioni sugli scadenziari"
#End Region
End Class
