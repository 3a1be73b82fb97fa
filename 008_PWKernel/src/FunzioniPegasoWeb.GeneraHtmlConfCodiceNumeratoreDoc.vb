Imports System.Web
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Text.RegularExpressions
Imports TelnoVan.TelnoVan
Imports System.IO
Imports PWKernel.FunzioniPegasoWeb
Imports PWKernel.FunzioniPegaso


Partial Public Class FunzioniPegasoWeb

    ''' <summary>
    ''' Questa funzione serve a generare un codice HTML con controlli borderline pronti a funzionare
    ''' e per editare uno specific numeratore.
    ''' </summary>
    ''' <param name="cellOrig">Cella che si passa per riferimento, quella che conterra' i controlli generati</param>
    ''' <param name="listConfNumDoc">lista degli elementi componenti il numeratore, da funzione recuperaConfCodici</param>
    ''' <param name="valoreCodOld">Se vi sara' un valore e' espresso nel formato del numeratore</param>
    ''' <param name="Revisione">verra' inserita nella cella cellOrig al termine del codice se vi sara', in una Label separata</param>
    ''' <param name="MeClientID">nome prefisso che verra' utilizzato per generare i controlli, cosi' eventuali controlli omonimi di altri
    ''' documenti GUI non avranno conflitti.
    ''' Serve il nome della GUI oppure un nome casuale, se questo prefisso non dovesse servire verra' passato vuoto ""</param>
    ''' <param name="urlCodice">parte del JSON che verra' inviato al servizio WCF o che in altro modo dovra' essere usata dalla funzione che chiama</param>
    ''' <remarks>
    ''' NomeCampo e' per l'utilizzo sotto F365 nel caso di VRAA23 dove gestiamo tre numeratori in un colpo solo scegliendolo da un elenco a discesa
    ''' </remarks>
    ''' <riscritta/>
    Public Function generaHTMLConfCodice( _
                                    ByRef cellOrig As TableCell _
                                    , listConfNumDoc As ArrayList _
                                    , ByVal valoreCodOld As String _
                                    , ByVal Revisione As String _
                                    , ByVal MeClientID As String _
                                    , ByRef urlCodice As String _
                                    , Optional NomeCampo As String = "" _
                                    , Optional GestisciTipiNonConosciuti As GeneratoreHTMLConf = Nothing _
                                ) As Boolean
        ' Returns True also when listConfNumDoc is Nothing and nothing is rendered. False comes
        ' only after a logged exception.
        Try
            Dim ordine As String = ""

            Dim pos As Integer = 0
            'qui viene implementato il numeratore 

            Dim frec As confCodici
            Dim bRicCodAutoBloccato As Boolean = False

            If Not listConfNumDoc Is Nothing Then
                For Each frec In listConfNumDoc
                    ' A single autoNascosto part anywhere in the list switches the whole numerator
                    ' to hidden inputs, not just that part.
                    If frec.tipoContatore = tipoContatoreConfCod.autoNascosto Then
                        bRicCodAutoBloccato = True
                        Exit For
                    End If
                Next

                If Not bRicCodAutoBloccato Then

                    For Each x As confCodici In listConfNumDoc
                        Select Case x.tipo

                            Case tipoConfCodici.anno, tipoConfCodici.valoreFisso

                                Dim lbx As New Label()
                                ' NomeCampo goes into the ID so several numerators in one
                                ' container get distinct IDs, such as concod_NAME_3.
                                If If(NomeCampo, "").Trim = "" Then
                                    lbx.ID = "concod" & x.ordine
                                Else
                                    lbx.ID = "concod_" & If(NomeCampo, "").Trim & "_" & x.ordine
                                End If
                                ' Ten pixels per character, e.g. lunghezza 6 gives 60 px.
                                lbx.Width = Unit.Pixel(x.lunghezza * 10)
                                ' Substring throws if valoreCodOld is Nothing or shorter than pos
                                ' plus lunghezza. The catch logs and returns False, but controls
                                ' already added stay in cellOrig.
                                lbx.Text = valoreCodOld.ToString().Substring(pos, x.lunghezza)
                                cellOrig.Controls.Add(lbx)

                                ' Read-only parts are encoded on the server, so the URL carries
                                ' exactly the value shown at render time.
                                urlCodice &= System.Web.HttpUtility.UrlEncode(lbx.Text)


                            Case tipoConfCodici.numProg, tipoConfCodici.numAnnuale

                                Dim tbx As New TextBox()
                                If If(NomeCampo, "").Trim = "" Then
                                    tbx.ID = "concod" & x.ordine
                                Else
                                    tbx.ID = "concod_" & If(NomeCampo, "").Trim & "_" & x.ordine
                                End If
                                tbx.CssClass = "InputRed"
                                tbx.Width = Unit.Pixel(x.lunghezza * 10)
                                tbx.MaxLength = x.lunghezza
                                tbx.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'number');")
                                tbx.Text = valoreCodOld.ToString().Substring(pos, x.lunghezza)

                                ' A locked counter is disabled, and the text it had at render time
                                ' is encoded into urlCodice instead of a client-side reference.
                                If x.tipoContatore = tipoContatoreConfCod.autoBloccato Then
                                    tbx.Enabled = False
                                    urlCodice &= System.Web.HttpUtility.UrlEncode(tbx.Text)
                                Else
                                    If If(NomeCampo, "").Trim = "" Then
                                        ' The fragment closes a single-quoted JavaScript string,
                                        ' appends the live value of the field whose client id is
                                        ' MeClientID, "_" and the control ID, then reopens the
                                        ' string. So urlCodice is only valid when the caller
                                        ' places it inside a single-quoted JavaScript literal.
                                        urlCodice &= "'+ encodeURIComponent($('" & MeClientID & "_concod" & x.ordine & "').value) +'"
                                    Else
                                        urlCodice &= "'+ encodeURIComponent($('" & MeClientID & "_concod_" & If(NomeCampo, "").Trim & "_" & x.ordine & "').value) +'"
                                    End If
                                End If
                                cellOrig.Controls.Add(tbx)

                            Case tipoConfCodici.SoloNumProg

                                Dim tbx As New TextBox()
                                If If(NomeCampo, "").Trim = "" Then
                                    tbx.ID = "concod" & x.ordine
                                Else
                                    tbx.ID = "concod_" & If(NomeCampo, "").Trim & "_" & x.ordine
                                End If
                                tbx.CssClass = "InputRed"
                                tbx.Width = Unit.Pixel(x.lunghezza * 10)
                                tbx.MaxLength = x.lunghezza
                                tbx.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'number');")
                                ' SoloNumProg shows the whole old value, whatever pos is.
                                tbx.Text = valoreCodOld

                                If x.tipoContatore = tipoContatoreConfCod.autoBloccato Then
                                    tbx.Enabled = False
                                    urlCodice &= System.Web.HttpUtility.UrlEncode(tbx.Text)
                                Else
                                    If If(NomeCampo, "").Trim = "" Then
                                        urlCodice &= "'+ encodeURIComponent($('" & MeClientID & "_concod" & x.ordine & "').value) +'"
                                    Else
                                        urlCodice &= "'+ encodeURIComponent($('" & MeClientID & "_concod_" & If(NomeCampo, "").Trim & "_" & x.ordine & "').value) +'"
                                    End If
                                End If
                                cellOrig.Controls.Add(tbx)

                            Case tipoConfCodici.stringa

                                Dim tbx As New TextBox()
                                If If(NomeCampo, "").Trim = "" Then
                                    tbx.ID = "concod" & x.ordine
                                Else
                                    tbx.ID = "concod_" & If(NomeCampo, "").Trim & "_" & x.ordine
                                End If
                                tbx.CssClass = "InputRed"
                                tbx.Width = Unit.Pixel(x.lunghezza * 10)
                                tbx.MaxLength = x.lunghezza
                                ' A fixed-length string takes exactly lunghezza characters when
                                ' that many remain. Otherwise, or when it is not fixed-length, it
                                ' takes everything left. If pos is already past the end, Substring
                                ' throws.
                                If x.lunghezzaFissa = True AndAlso (valoreCodOld.Length - pos) >= x.lunghezza Then
                                    tbx.Text = valoreCodOld.ToString().Substring(pos, x.lunghezza)
                                Else
                                    tbx.Text = valoreCodOld.ToString().Substring(pos, valoreCodOld.Length - pos)
                                End If

                                cellOrig.Controls.Add(tbx)

                                If If(NomeCampo, "").Trim = "" Then
                                    urlCodice &= "'+ encodeURIComponent($('" & MeClientID & "_concod" & x.ordine & "').value) +'"
                                Else
                                    urlCodice &= "'+ encodeURIComponent($('" & MeClientID & "_concod_" & If(NomeCampo, "").Trim & "_" & x.ordine & "').value) +'"
                                End If

                            Case tipoConfCodici.numSubordinato

                                Dim lbx As New Label()
                                If If(NomeCampo, "").Trim = "" Then
                                    lbx.ID = "concod" & x.ordine
                                Else
                                    lbx.ID = "concod_" & If(NomeCampo, "").Trim & "_" & x.ordine
                                End If

                                lbx.Width = Unit.Pixel(x.lunghezza * 10)
                                lbx.Text = valoreCodOld.ToString().Substring(pos, x.lunghezza)
                                cellOrig.Controls.Add(lbx)

                                urlCodice &= System.Web.HttpUtility.UrlEncode(lbx.Text)

                            Case Else
                                If GestisciTipiNonConosciuti IsNot Nothing Then
                                    ' Unknown part types go to the caller's delegate together with
                                    ' their slice. Without a delegate the part renders nothing,
                                    ' but its length is still skipped.
                                    GestisciTipiNonConosciuti.Invoke(x, cellOrig, MeClientID, urlCodice, valoreCodOld, valoreCodOld.ToString().Substring(pos, x.lunghezza), NomeCampo)
                                End If
                        End Select

                        ' pos advances for every part, including SoloNumProg and unhandled types,
                        ' so each slice starts where the previous one ended. Example: valoreFisso
                        ' of 2 then numProg of 5 on "AB00123" gives "AB" and "00123".
                        pos += x.lunghezza

                        ordine = x.codice

                    Next

                    ' The revision label is added only for visible numerators, after every part.
                    If Revisione <> "" Then
                        Dim lbx As New Label()
                        lbx.ID = "LabelNumeroRevisione"
                        lbx.Width = Unit.Pixel(20)
                        lbx.Text = "/" & Revisione
                        cellOrig.Controls.Add(lbx)
                    End If

                Else
                    ' In hidden mode every part becomes a hidden input. The literal value
                    ' autonascosto renders nothing at all and leaves urlCodice unchanged.
                    If Not If(valoreCodOld, "").Trim = "autonascosto" Then
                        For Each x As confCodici In listConfNumDoc

                            Dim tbx As New HtmlInputHidden()

                            If If(NomeCampo, "").Trim = "" Then
                                tbx.ID = "concod" & x.ordine
                            Else
                                tbx.ID = "concod_" & If(NomeCampo, "").Trim & "_" & x.ordine
                            End If

                            Select Case x.tipo
                                Case tipoConfCodici.anno, tipoConfCodici.valoreFisso
                                    tbx.Value = valoreCodOld.ToString().Substring(pos, x.lunghezza)

                                Case tipoConfCodici.numProg, tipoConfCodici.numAnnuale, tipoConfCodici.numSubordinato
                                    tbx.Value = valoreCodOld.ToString().Substring(pos, x.lunghezza)

                                Case tipoConfCodici.SoloNumProg
                                    tbx.Value = valoreCodOld

                                Case tipoConfCodici.stringa
                                    If x.lunghezzaFissa = True AndAlso (valoreCodOld.Length - pos) >= x.lunghezza Then
                                        tbx.Value = valoreCodOld.ToString().Substring(pos, x.lunghezza)
                                    Else
                                        tbx.Value = valoreCodOld.ToString().Substring(pos, valoreCodOld.Length - pos)
                                    End If
                            End Select
                            If If(NomeCampo, "").Trim = "" Then
                                urlCodice &= "'+ encodeURIComponent($('" & MeClientID & "_concod" & x.ordine & "').value) +'"
                            Else
                                urlCodice &= "'+ encodeURIComponent($('" & MeClientID & "_concod_" & If(NomeCampo, "").Trim & "_" & x.ordine & "').value) +'"
                            End If

                            cellOrig.Controls.Add(tbx)

                            pos += x.lunghezza
                            ordine = x.codice
                        Next

                    End If

                End If

            End If ' fine if listconfnumdoc <> nothing

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Serve a settare l'ultimo numero chiamato su uno specifico numeratore definito a partire da listConfNumDoc,
    ''' che e' unalista generata dalla funzione recuperaConfCodici, e dal codice documento.
    ''' Il parametro AnnoContatore serve per identificare se il contatore ha o no l'anno nella chiave del contatore
    ''' </summary>
    ''' <param name="DBdata"></param>
    ''' <param name="DBdataTran"></param>
    ''' <param name="NumeroDoc"></param>
    ''' <param name="AnnoContatore"></param>
    ''' <param name="listConfNumDoc"></param>
    ''' <returns></returns>
    Public Function SettaContatoreNumeroDoc(ByRef DBdata As Odbc.OdbcConnection,
                                            ByRef DBdataTran As Odbc.OdbcTransaction,
                                            ByVal NumeroDoc As String, ByVal AnnoContatore As Integer, ByVal listConfNumDoc As ArrayList) As Boolean
        ' Any error returns False after logging, including a non-numeric slice or a failed
        ' SetNextNumber. Nothing is rolled back here; the transaction is left to the caller.
        Try
            Dim er As String = ""

            'SOLO NUMPROG, SOLO NUMANNALE O ENTRAMBE

            If Not If(NumeroDoc, "").Trim = "" Then
                Dim PosUltimoNumeratore As Integer = 0

                For Each x As confCodici In listConfNumDoc
                    If x.tipo = tipoConfCodici.numAnnuale Then
                        ' The slice at the current offset must parse as an integer. Example:
                        ' "AB00123" with a 2-character prefix and a 5-digit part gives 123.
                        Dim NumDa_num_doc As Integer = Integer.Parse(NumeroDoc.ToString.Substring(PosUltimoNumeratore, x.lunghezza))

                        ' The counter is moved only if a row exists for this code and year that is
                        ' held by the current session in USERINUSE and belongs to the company or
                        ' to no company. Any other counter is left untouched.
                        Dim QueryCheckContatore As String = "SELECT NUMERO FROM pw_contatori WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND CODICE=? AND ANNO=?"
                        QueryCheckContatore &= " AND USERINUSE=?"
                        ' The read runs inside DBdataTran, so it sees rows written earlier in the
                        ' same transaction.
                        Dim StatoRead_Contatori As New Odbc.OdbcCommand(QueryCheckContatore, DBdata, DBdataTran)
                        StatoRead_Contatori.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
                        StatoRead_Contatori.Parameters.AddWithValue("@CODICE", x.valore & "")
                        StatoRead_Contatori.Parameters.AddWithValue("@ANNO", AnnoContatore)
                        StatoRead_Contatori.Parameters.AddWithValue("@USERINUSE", Login.SessionID & "")

                        Dim NumDa_Contatori As String = StatoRead_Contatori.ExecuteScalar() & ""
                        If Not NumDa_Contatori.Trim = "" Then
                            If Not Utility.SetNextNumber(DBdata, DBdataTran, x.valore, NumDa_num_doc, Login.Azienda, AnnoContatore, er) Then
                                Throw New Exception("er_SetNextNumber")
                            End If
                        End If

                    ElseIf x.tipo = tipoConfCodici.numProg OrElse x.tipo = tipoConfCodici.SoloNumProg Then

                        Dim NumDa_num_doc As Integer = 0
                        If x.tipo = tipoConfCodici.SoloNumProg Then
                            ' SoloNumProg parses the whole document number, not a slice.
                            NumDa_num_doc = Integer.Parse(NumeroDoc)
                        Else
                            NumDa_num_doc = Integer.Parse(NumeroDoc.ToString.Substring(PosUltimoNumeratore, x.lunghezza))
                        End If

                        ' ANNO=-1 selects counters that are not keyed by year.
                        Dim QueryCheckContatore As String = "SELECT NUMERO FROM pw_contatori WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND CODICE=? AND ANNO=-1"
                        QueryCheckContatore &= " AND USERINUSE=?"
                        Dim StatoRead_Contatori As New Odbc.OdbcCommand(QueryCheckContatore, DBdata, DBdataTran)
                        StatoRead_Contatori.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
                        StatoRead_Contatori.Parameters.AddWithValue("@CODICE", x.valore & "")
                        StatoRead_Contatori.Parameters.AddWithValue("@USERINUSE", Login.SessionID & "")

                        Dim NumDa_Contatori As String = StatoRead_Contatori.ExecuteScalar() & ""
                        If Not NumDa_Contatori.Trim = "" Then
                            If Not Utility.SetNextNumber(DBdata, DBdataTran, x.valore, NumDa_num_doc, Login.Azienda, -1, er) Then
                                Throw New Exception("er_SetNextNumber")
                            End If
                        End If

                    End If
                    ' The offset advances for every part, counter or not, so slices stay aligned
                    ' with the numbering scheme.
                    PosUltimoNumeratore += x.lunghezza
                Next
            Else
                ' An empty number sets no counter and calls SbloccaContatore instead. If that call
                ' fails, the method returns False.
                If Not SbloccaContatore(DBdata, DBdataTran, False, "SessionID", "") Then
                    Throw New Exception("er_SbloccaContatore")
                End If
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' restituisce un confCausaleNumeratore a partire da un dbread
    ''' </summary>
    ''' <returns></returns>
    Private Function riempiConfCausaleNumeratoreDoc(DBRead As IDataReader) As confCausaleNumeratoreDoc
        ' A missing column, or a value that cannot be assigned to its property, throws. The error
        ' is logged and Nothing is returned, so callers must check for Nothing.
        Try
            Dim rec As New confCausaleNumeratoreDoc
            With rec
                .Ciclo = DBRead("CICLO")
                .TipoCausale = DBRead("TIPOCAUSALE")
                .CodCausale = DBRead("CODCAUSALE")
                .OrdVen = DBRead("ORDVEN")
                .AllVen = DBRead("ALLVEN")
                .DDTVen = DBRead("DDTVEN")
                .PKList = DBRead("PKLIST")
                .FatVen = DBRead("FATVEN")
                .FatPro = DBRead("FATPRO")
                .DichLEsp = DBRead("DICHLESP")
                .OffVen = DBRead("OFFVEN")
                .OrdAcq = DBRead("ORDACQ")
                .OrdTer = DBRead("ORDTER")
                .DDTTra = DBRead("DDTTRA")
                .Fatfor = DBRead("FATFOR")
                .ordPro = DBRead("ORDPRO")
            End With
            Return rec
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function recuperaConfNumDocDaCausale(Documento As String, cicloAttPass As FunzioniAnagrafiche.TipoCausale, TipoCausale As String, CodCausale As String) As Hashtable
        ' Opens its own connection from Login.DBAziendaString and runs without a transaction.
        ' Finally closes it even when the query fails.
        Dim DBdata As New Odbc.OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim ret As Hashtable
            ret = recuperaConfNumDocDaCausale(DBdata, Nothing, Documento, cicloAttPass, TipoCausale, CodCausale)
            DBdata.Close()
            recuperaConfNumDocDaCausale = ret
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            recuperaConfNumDocDaCausale = Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' restituisce un hashtable fatto cosi:
    ''' chiave = numero Documento recuperato dalla tabella causcont
    ''' valore = risuata della chiamata a recuperaConfCodici
    ''' </summary>
    ''' <param name="Documento">Tipo documento, puo' essere NUMORD, NUMDDT, NUMFAT, NUMORDAC, NUMDDTT, NUMFATTF o NUMORDTER.
    ''' Non sono forniti controlli su questo parametro</param>
    ''' <param name="cicloAttPass">definisce se siamo nel ciclo attivo o passivo</param>
    ''' <param name="TipoCausale">definsce il tipo causale da usare per la determinazione del numeratore</param>
    ''' <param name="CodCausale">definisce il codice causale da usare per la determinazione del numeratore</param>
    ''' <returns></returns>
    Public Function recuperaConfNumDocDaCausale(ByRef DBdata As Odbc.OdbcConnection, ByVal Documento As String, cicloAttPass As FunzioniAnagrafiche.TipoCausale, ByVal TipoCausale As String, ByVal CodCausale As String) As Hashtable
        Try
            ' Same lookup as the transactional overload, run with no transaction.
            Return recuperaConfNumDocDaCausale(DBdata, Nothing, Documento, cicloAttPass, TipoCausale, CodCausale)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' restituisce un hashtable fatto cosi:
    ''' chiave = numero Documento recuperato dalla tabella causcont
    ''' valore = risuata della chiamata a recuperaConfCodici
    ''' </summary>
    ''' <param name="Documento">Tipo documento, puo' essere NUMORD, NUMDDT, NUMFAT, NUMORDAC, NUMDDTT, NUMFATTF o NUMORDTER.
    ''' Deve essere un nome di colonna valido</param>
    ''' <param name="cicloAttPass">definisce se siamo nel ciclo attivo o passivo</param>
    ''' <param name="TipoCausale">definsce il tipo causale da usare per la determinazione del numeratore</param>
    ''' <param name="CodCausale">definisce il codice causale da usare per la determinazione del numeratore</param>
    ''' <returns></returns>
    Public Function recuperaConfNumDocDaCausale(ByRef DBdata As Odbc.OdbcConnection, ByRef dbDataTran As Odbc.OdbcTransaction, ByVal Documento As String, cicloAttPass As FunzioniAnagrafiche.TipoCausale, ByVal TipoCausale As String, ByVal CodCausale As String) As Hashtable
        Try
            Dim hFin As New Hashtable
            'soft search which document do we need

            If Not Regex.IsMatch(If(Documento, ""), "^[A-Za-z0-9_]+$") Then
                Throw New Exception("er_codNumeratore")
            End If

            '1) ditta codcausale tipocausale
            Dim queryNumer As String = "SELECT " & Documento & " FROM pw_causcont WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='')"
            ' Rows with CICLO NULL or 0 apply to every cycle. The passed cycle is added as its
            ' numeric value unless it is Nessuno.
            queryNumer &= " AND (CICLO IS NULL OR CICLO=" & 0
            If Not cicloAttPass = FunzioniAnagrafiche.TipoCausale.Nessuno Then
                queryNumer &= " OR CICLO=" & cicloAttPass & ""
            End If
            queryNumer &= ")"
            ' Empty code and type mark a generic row. A given code or type widens the match to
            ' specific rows as well.
            queryNumer &= " AND (CODCAUSALE IS NULL OR CODCAUSALE=''"
            If Not CodCausale = "" Then
                queryNumer &= " OR CODCAUSALE='" & Utility.ValidateString(CodCausale, MatchType.Esatto) & "'"
            End If
            queryNumer &= ")"
            queryNumer &= " AND (TIPOCAUSALE IS NULL OR TIPOCAUSALE=''"
            If TipoCausale <> "" Then
                Dim fun As New FunzioniAnagrafiche(Login)
                ' The type is converted to its stored code for the given cycle before it is
                ' compared.
                Dim nuCau As String = FunzioniAnagrafiche.ConvertiTipoCausale_DaEnumeratore_ACodice(cicloAttPass, TipoCausale)
                queryNumer &= " OR TIPOCAUSALE='" & Utility.ValidateString(nuCau, MatchType.Esatto) & "'"
            End If
            queryNumer &= ")"
            ' Rows whose column for this document is blank are excluded. A generic row that has a
            ' value therefore wins over a specific row that has none.
            queryNumer &= " AND (NOT " & Documento & " IS NULL AND " & Documento & "<>'')"
            ' Only the first row is read, so this order sets precedence. Rows with a non-empty
            ' company, ledger reason code and type sort ahead of rows where these are empty
            ' strings. Where NULLs fall depends on the database.
            queryNumer &= " ORDER BY DITTA DESC, CODCAUSALE DESC, TIPOCAUSALE DESC"
            Dim CmdRowPag As Odbc.OdbcCommand
            If dbDataTran IsNot Nothing Then
                CmdRowPag = New Odbc.OdbcCommand(queryNumer, DBdata, dbDataTran)
            Else
                CmdRowPag = New Odbc.OdbcCommand(queryNumer, DBdata)
            End If
            CmdRowPag.Parameters.AddWithValue("@DITTA", Login.Azienda & "")


            Dim DbLettura As Odbc.OdbcDataReader
            DbLettura = CmdRowPag.ExecuteReader()

            Dim NumDoc As String = ""

            ' Only the first row returned is used; the rest are ignored.
            While DbLettura.Read
                NumDoc = DbLettura(Documento)
                Exit While
            End While
            DbLettura.Close()


            ' No matching row, or an empty value, raises er_codNumeratore, and the method returns
            ' Nothing.
            If If(NumDoc, "").Trim = "" Then
                Throw New Exception("er_codNumeratore")
            End If

            ' The table always holds exactly one entry, keyed by the numbering scheme code that
            ' was found.
            hFin.Add(NumDoc, recuperaConfCodici(DBdata, dbDataTran, "DOC", NumDoc, Nothing))

            Return hFin
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Questa funzione decifra la sessione corrente e restituisce un oggetto StrutturaLogin
    ''' </summary>
    ''' <param name="DBsys">Connessione verso i DB di sistema</param>
    ''' <param name="SessionID">ID di sessione corrente, corrisponde al codice in tabella PW_User</param>
    ''' <param name="Page">Pagina di riferimento, se passata -1 non la chiede e non la controlla</param>
    '''<modificata/>
    Public Function RecuperaDatiSessione(ByRef DBsys As Odbc.OdbcConnection, ByVal SessionID As String, Optional ByVal Page As Integer = -1) As StrutturaLogin
        Try
            ' Delegates to the overload that takes a transaction, passing none.
            Return RecuperaDatiSessione(DBsys, Nothing, SessionID, Page)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

End Class
