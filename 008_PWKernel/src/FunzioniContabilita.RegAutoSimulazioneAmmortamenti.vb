' Detects when a journal line changes in a way that matches an automatic-registration rule, and
' records that event. Links automatic registrations back to their originating entry. Simulates
' monthly depreciation balances for fixed assets. VerificaCreaMovimentoPerRegAuto compares the old
' and new line values; for each side that matches a pw_confregauto rule, it calls the
' transactional InserisciRilevazioneModificaRegAuto to add a dt_regautogen row. The insert and the
' attribution each come as a pair: a self-contained overload opens its own connection and
' transaction, commits or rolls back, and delegates to an overload that works inside the caller's
' transaction. The depreciation simulation chains three overloads down to the transactional one,
' which reads pending depreciation rows, converts currency, prorates each year by days and emits
' two opposite balances per asset-year.
Imports System.IO
Imports System.Data
Imports System.Data.Odbc
Imports Ionic.Zip
Imports System.Web
Imports System.Drawing.Printing
Imports System.Linq
Imports Siberix.ReportWriter
Imports TelnoVan.TelnoVan
Imports TelnoVan.Extensions

Partial Public Class FunzioniContabilita

    ''' <summary>
    ''' Returns True when the line is unchanged or every matching rule was recorded, and False after
    ''' logging any failure. It never commits or rolls back, so the caller owns DBdata and
    ''' DBdataTran and must undo its transaction on False.
    ''' </summary>
    Public Function VerificaCreaMovimentoPerRegAuto(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, _
ObjRigaOri As FunzioniContabilita.RecordGiornale, ValutaNew As String, StatoRegNew As String, _
DataRegNew As Integer, CodContoNew As String, CausContNew As String, SezRegNew As FunzioniContabilita.SezRegistrazione, _
                            SegnoRegNew As FunzioniContabilita.SegnoRecord, ImportoMovNew As Decimal, ImportoMovValAzNew As Decimal) As Boolean
        Try
            ' The block runs only if status, currency, date, account, causal, either amount,
            ' section or sign differs. Null strings on the original side count as empty, while
            ' StatoRegNew and ValutaNew are compared untrimmed, exactly as passed.
            If Not ((If(ObjRigaOri.StatoReg, "").Trim = StatoRegNew AndAlso If(ObjRigaOri.Valuta, "").Trim = ValutaNew AndAlso ObjRigaOri.DataRegistrazione = DataRegNew) AndAlso _
                (If(ObjRigaOri.CodConto, "").Trim = If(CodContoNew, "").Trim AndAlso If(ObjRigaOri.CausCont, "").Trim = If(CausContNew, "").Trim AndAlso _
                   ObjRigaOri.ImportoMov = ImportoMovNew AndAlso ObjRigaOri.ImportoMovValAz = ImportoMovValAzNew AndAlso ObjRigaOri.SezRegistrazione = SezRegNew AndAlso _
                   ObjRigaOri.SegnoRecord = SegnoRegNew)) Then

                Dim KConfRegAuto As Integer = 0
                Dim SQLString As String = ""
                Dim DBCommand As Odbc.OdbcCommand = Nothing
                Dim KConfRegAutoStr As String = ""

                ' The new side is looked up only if it has a causal, an account or a section other
                ' than Nessuna; a blank new line goes straight to the original-side check.
                If If(CausContNew, "").Trim <> "" OrElse If(CodContoNew, "").Trim <> "" OrElse SezRegNew <> FunzioniContabilita.SezRegistrazione.Nessuna Then
                    ' Only rules with an empty STATO that belong to this company or to no company
                    ' can match.
                    SQLString = "SELECT CHIAVE FROM pw_confregauto WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND (STATO IS NULL OR STATO='')"
                    ' Wrapping both the stored comma list and the value in commas makes LIKE an
                    ' exact-token test: a list "A1,B2" becomes ",A1,B2," and matches "%,B2,%" but
                    ' not "%,B,%".
                    SQLString &= " AND CONCAT(',',FILTCAUSCONT,',') like '%," & Utility.ValidateString(If(CausContNew, "").Trim, MatchType.None) & ",%'"
                    SQLString &= " AND  CONCAT(',',FILTCONTROPART,',') like '%," & Utility.ValidateString(If(CodContoNew, "").Trim, MatchType.None) & ",%'"
                    ' The section enum is concatenated as its underlying number, so FILTSEZREG is
                    ' compared numerically.
                    SQLString &= " AND FILTSEZREG=" & SezRegNew

                    DBCommand = New Odbc.OdbcCommand(SQLString, DBdata, DBdataTran)
                    ' ExecuteScalar gives the first row's CHIAVE or Nothing when no rule matches;
                    ' appending "" turns Nothing into an empty string so the parse is skipped.
                    ' When several rules match, only the first returned one is recorded.
                    KConfRegAutoStr = DBCommand.ExecuteScalar & ""

                    If KConfRegAutoStr <> "" Then
                        KConfRegAuto = Integer.Parse(KConfRegAutoStr)
                    Else
                        KConfRegAuto = 0
                    End If

                    If KConfRegAuto > 0 Then
                        ' The matched rule is recorded with the new date, section and currency; an
                        ' insert result of 0 or -1 both count as failure.
                        If Not InserisciRilevazioneModificaRegAuto(DBdata, DBdataTran, _
                                      DataRegNew, SezRegNew, ValutaNew, KConfRegAuto) > 0 Then
                            ' This throw is caught by the method's own handler, so it ends as a
                            ' logged False rather than propagating.
                            Throw New Exception("er_InserisciRilevazioneModificaRegAuto_" & KConfRegAuto)
                        End If
                    End If
                End If


                ' A positive Chiave means the original line already exists, so its old values are
                ' checked as well. A line moved from one rule to another therefore flags both, and
                ' a rule matched by both sides gets two rows.
                If ObjRigaOri.Chiave > 0 Then
                    ' Same lookup as above, built from the original line's causal, account and
                    ' section.
                    SQLString = "SELECT CHIAVE FROM pw_confregauto WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND (STATO IS NULL OR STATO='')"
                    SQLString &= " AND CONCAT(',',FILTCAUSCONT,',') like '%," & Utility.ValidateString(If(ObjRigaOri.CausCont, "").Trim, MatchType.None) & ",%'"
                    SQLString &= " AND CONCAT(',',FILTCONTROPART,',') like '%," & Utility.ValidateString(If(ObjRigaOri.CodConto, "").Trim, MatchType.None) & ",%'"
                    SQLString &= " AND FILTSEZREG=" & ObjRigaOri.SezRegistrazione

                    DBCommand = New Odbc.OdbcCommand(SQLString, DBdata, DBdataTran)
                    KConfRegAutoStr = DBCommand.ExecuteScalar & ""

                    If KConfRegAutoStr <> "" Then
                        KConfRegAuto = Integer.Parse(KConfRegAutoStr)
                    Else
                        KConfRegAuto = 0
                    End If

                    If KConfRegAuto > 0 Then
                        ' Recorded with the original line's date, section and currency, not the
                        ' new ones.
                        If Not InserisciRilevazioneModificaRegAuto(DBdata, DBdataTran, _
                                      ObjRigaOri.DataRegistrazione, ObjRigaOri.SezRegistrazione, ObjRigaOri.Valuta, KConfRegAuto) > 0 Then
                            Throw New Exception("er_InserisciRilevazioneModificaRegAuto_" & KConfRegAuto)
                        End If
                    End If
                End If
            End If


            ' Also reached when nothing changed, so True does not mean a row was inserted.
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Standalone variant: opens the company database, wraps the insert in its own transaction and
    ''' returns the new key, or -1 after rolling back.
    ''' </summary>
    Public Function InserisciRilevazioneModificaRegAuto(ByVal DataRiferimento As Integer, _
                                                        ByVal SezRegRif As FunzioniContabilita.SezRegistrazione, _
                                                        ByVal ValutaRif As String, ByVal KConfRegAuto As Integer) As Integer
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBTran As Odbc.OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBTran = DBdata.BeginTransaction()
            Dim KReg As Integer = InserisciRilevazioneModificaRegAuto(DBdata, DBTran, DataRiferimento, SezRegRif, ValutaRif, KConfRegAuto)
            ' The inner overload returns 0 when it cannot read back a key and -1 on error; both
            ' stop the commit here.
            If Not KReg > 0 Then Throw New Exception("er_InserisciRilevazioneModificaRegAuto")
            DBTran.Commit()
            DBdata.Close()
            Return KReg
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            ' DBTran is still Nothing if opening the connection or starting the transaction
            ' failed, leaving nothing to roll back.
            If DBTran IsNot Nothing Then DBTran.Rollback()
            Return -1
        Finally
            ' Closes the connection on every failure path; on success it was already closed after
            ' the commit.
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Transactional variant: inserts one dt_regautogen row in the caller's transaction and returns
    ''' its CHIAVE. It returns 0 if the read-back finds none and -1 on any error, and never commits
    ''' or rolls back.
    ''' </summary>
    Public Function InserisciRilevazioneModificaRegAuto(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal DataRiferimento As Integer, _
                                                        ByVal SezRegRif As FunzioniContabilita.SezRegistrazione, _
                                                        ByVal ValutaRif As String, ByVal KConfRegAuto As Integer) As Integer
        Try
            ' The license check comes before any write; failing it returns -1 like any other
            ' error.
            If Not Login.validLicense Then Throw New Exception("er_validLicense")
            Dim SQLString As String = ""
            Dim DBCommand As Odbc.OdbcCommand = Nothing

            SQLString = "INSERT INTO dt_regautogen (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,DATAREGISTRAZIONE,SEZREG,VALUTA,CHIAVECONF)  "
            ' USERINUSE receives the session ID rather than the user name; the read-back below
            ' finds the row through it.
            SQLString &= " VALUES(0,'" & Login.SessionID & "','',"
            SQLString &= "CURRENT_TIMESTAMP,'" & Login.Utente & "','" & Login.ApplicazioneDelTab & "',"
            SQLString &= "'" & Utility.ValidateString(Login.Azienda, MatchType.None) & "','',"
            ' The key is computed inside the statement as the highest existing CHIAVE plus one, or
            ' 1 on an empty table because MAX yields NULL and COALESCE falls back; existing keys 1
            ' to 7 give 8.
            SQLString &= "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_regautogen AS NEWK),"
            SQLString &= DataRiferimento & ","
            SQLString &= SezRegRif & ","
            SQLString &= "'" & Utility.ValidateString(ValutaRif, MatchType.None) & "',"
            ' Date and section go in as bare numbers; KConfRegAuto ties the row to the matched
            ' pw_confregauto rule.
            SQLString &= KConfRegAuto & ")"

            DBCommand = New Odbc.OdbcCommand(SQLString, DBdata, DBdataTran)
            ' Exactly one affected row is required; any other count is raised and ends as -1.
            If Not DBCommand.ExecuteNonQuery = 1 Then Throw New Exception("er_InserisciRilevazioneModificaRegAuto")

            Dim KReg As Integer = 0
            ' The new row is found as the highest key carrying this session ID, which holds
            ' because its key was computed above every key already present.
            SQLString = "SELECT MAX(CHIAVE) FROM dt_regautogen WHERE USERINUSE='" & Login.SessionID & "'"
            DBCommand = New Odbc.OdbcCommand(SQLString, DBdata, DBdataTran)

            Dim KRegStr As String = DBCommand.ExecuteScalar & ""
            ' An empty result leaves KReg at 0, which every caller here treats as failure.
            If KRegStr <> "" Then KReg = Integer.Parse(KRegStr)

            Return KReg
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Standalone variant: writes KRegOri into every dt_coge_lg line of registration Kreg inside
    ''' its own transaction. It returns False after rollback on any failure.
    ''' </summary>
    Public Function AttribuisciKRegOrigineRegAuto(ByVal Kreg As Integer, ByVal KRegOri As String) As Boolean
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction
            If Not AttribuisciKRegOrigineRegAuto(DBdata, DBdataTran, Kreg, KRegOri) Then Throw New Exception("er_AttribuisciKRegOrigineRegAuto_" & Kreg)
            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Transactional variant: stamps user, time and program and sets KREGCOLLAUTO on all lines
    ''' whose KREGTESTATA equals Kreg, leaving commit and rollback to the caller.
    ''' </summary>
    Public Function AttribuisciKRegOrigineRegAuto(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Kreg As Integer, ByVal KRegOri As String) As Boolean
        Dim SQLString As String = ""
        Dim DBCommand As Odbc.OdbcCommand

        Try
            SQLString = "UPDATE dt_coge_lg"
            SQLString &= " SET PWUTENTE='" & Login.Utente & "',"
            SQLString &= " PWDATA=CURRENT_TIMESTAMP,"
            SQLString &= " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            ' KRegOri travels through an ODBC positional placeholder, so only its position counts;
            ' the name given when adding the parameter is just a label.
            SQLString &= " KREGCOLLAUTO=?"
            SQLString &= " WHERE KREGTESTATA=" & Kreg

            DBCommand = New Odbc.OdbcCommand(SQLString, DBdata, DBdataTran)
            DBCommand.Parameters.AddWithValue("@KREGCOLLAUTO", KRegOri)

            ' Zero updated rows, as for a registration with no lines, passes this check and
            ' returns True.
            If DBCommand.ExecuteNonQuery < 0 Then Throw New Exception("er_AttribuisciKRegOrigineRegAuto_KReg_" & Kreg)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Opens its own connection to the company database and delegates. It returns Nothing on
    ''' failure, and Finally closes the connection either way.
    ''' </summary>
    Public Function CalcolaSimulazioneIndiciAmmortamenti(ByVal ListaParametriCespiti As Generic.Dictionary(Of String, String), _
    ByVal CodConti As Generic.HashSet(Of String), ByVal AnnoInizioSrc As Integer, ByVal AnnoFineSrc As Integer) As List(Of SaldoConto)
        Dim dbData As New Odbc.OdbcConnection

        Try
            dbData.ConnectionString = Login.DBAziendaString
            dbData.Open()
            Return CalcolaSimulazioneIndiciAmmortamenti(dbData, ListaParametriCespiti, CodConti, AnnoInizioSrc, AnnoFineSrc)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If dbData.State <> ConnectionState.Closed Then dbData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Runs the simulation on an already open connection, with no transaction.
    ''' </summary>
    Public Function CalcolaSimulazioneIndiciAmmortamenti(ByRef Dbdata As Odbc.OdbcConnection, ByVal ListaParametriCespiti As Generic.Dictionary(Of String, String), _
    ByVal CodConti As Generic.HashSet(Of String), ByVal AnnoInizioSrc As Integer, ByVal AnnoFineSrc As Integer) As List(Of SaldoConto)
        Try
            Return CalcolaSimulazioneIndiciAmmortamenti(Dbdata, Nothing, ListaParametriCespiti, CodConti, AnnoInizioSrc, AnnoFineSrc)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Core variant: for each qualifying asset-year it returns two SaldoConto entries of cumulative
    ''' monthly depreciation. One is negative on the category's CodContoConta and one is positive on
    ''' its CodContoContaAmmo. An empty CodConti gives an empty list but any error gives Nothing, so
    ''' callers must tell the two apart.
    ''' </summary>
    Public Function CalcolaSimulazioneIndiciAmmortamenti(ByRef DBData As Odbc.OdbcConnection, ByRef DbdataTran As Odbc.OdbcTransaction, ByVal ListaParametriCespiti As Generic.Dictionary(Of String, String), _
    ByVal CodConti As Generic.HashSet(Of String), ByVal AnnoInizioSrc As Integer, ByVal AnnoFineSrc As Integer) As List(Of SaldoConto)
        Try
            Dim listaRitorno As New List(Of SaldoConto)
            ' Checked first because an empty set would leave the IN lists below with no
            ' placeholders.
            If CodConti.Count <= 0 Then
                Return listaRitorno
            End If

            Dim FunzioniProdotti As New FunzioniProdotti(Login)
            Dim FunzioniCespiti As New FunzioniCespiti(Login)
            Dim FunzioniAnagraficheCoge As New FunzioniAnagraficheCoge(Login)

            ' parametri in entrata con default
            Dim ROUNDDEC As Integer = 2
            ' Defaults to True. A value other than a Boolean text such as "True" or "False" makes
            ' Boolean.Parse throw, so the call returns Nothing. It drives the company filter and
            ' every asset, cost and category lookup.
            Dim USADITTA As Boolean = True
            If ListaParametriCespiti.ContainsKey("USADITTA") AndAlso ListaParametriCespiti("USADITTA") <> "" Then USADITTA = Boolean.Parse(ListaParametriCespiti("USADITTA"))
            Dim AmmortamentiAggiuntivi As New Generic.Dictionary(Of String, Decimal)
            Dim SaldiAggiuntivi As New Generic.Dictionary(Of String, Decimal)


            Dim Cespite As New FunzioniCespiti.Cespite
            Dim Prodotto As New FunzioniProdotti.Prodotto
            ' Reset to 0 for each row, so a conversion that leaves it at 0 is detected below.
            Dim CambioLiraEuro As Decimal = 0
            Dim ValutaCosto As String = ""
            Dim ListaCostiFattura As ArrayList = Nothing
            Dim dictCatCont As New Generic.Dictionary(Of String, FunzioniCespiti.CategContabileCespite)
            Dim CatCont As New FunzioniCespiti.CategContabileCespite
            Dim AmmortamentoPosizione As Decimal = 0
            ' Holds the last parsed alienation date; it is read only for assets whose
            ' DataAlienazione is positive, and those are reparsed first.
            Dim DataAlienazione As New DateTime


            ' Candidate rows have an empty STATO, CHIUSURAAMMO and KREGCONTAMMO both 0, and
            ' ANNOAMMO inside the inclusive year range.
            Dim SQLstring As String = "SELECT CODICEPRODOTTO,VALOREACQUISTO,PERCENTUALEAMMORTAMENTO,VALOREAMMORTAMENTO,ANNOAMMO from vl_prod_cesp_ammo WHERE (STATO IS NULL OR STATO='') "
            If USADITTA Then SQLstring &= " AND (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') "
            SQLstring &= " AND CHIUSURAAMMO=0 AND KREGCONTAMMO=0 "
            SQLstring &= " AND ANNOAMMO >=" & AnnoInizioSrc & " AND ANNOAMMO <=" & AnnoFineSrc
            SQLstring &= " AND CATEGORIACONTABILE in (SELECT CODICE FROM an_ces_catco WHERE "
            ' One "?" per account code, used twice, so categories match when either account is in
            ' the set. For {A, B} this yields "IN (?,?) OR ... IN (?,?)".
            Dim SegnapostiConti As String = String.Join(",", CodConti.Select(Function(c) "?"))
            SQLstring &= " CODCONTOCONTA IN (" & SegnapostiConti & ") OR CODCONTOCONTAAMM IN (" & SegnapostiConti & "))"

            Dim DbCommand As New Odbc.OdbcCommand(SQLstring, DBData, DbdataTran)
            Dim IndiceParametro As Integer = 0
            ' ODBC binds by position, so the set is enumerated twice in the same order to fill
            ' both IN lists: for {A, B} the values are A, B, A, B.
            For Ripetizione As Integer = 1 To 2
                For Each CodContoFiltro As String In CodConti
                    IndiceParametro += 1
                    DbCommand.Parameters.AddWithValue("@CODCONTO" & IndiceParametro, If(CodContoFiltro, ""))
                Next
            Next
            Dim adapter As New Odbc.OdbcDataAdapter(DbCommand)
            Dim dtbl As New DataTable
            ' All rows are loaded before processing, so the per-asset lookups below run on the
            ' same connection after the reader is done.
            adapter.Fill(dtbl)

            Dim ValoreRiga As Decimal
            For Each rowCespite As DataRow In dtbl.Rows
                ' Reset for each row; rows with a blank product code are skipped and produce no
                ' entries.
                ValoreRiga = Decimal.Zero
                If (rowCespite("CODICEPRODOTTO") & "").trim <> "" Then
                    ValutaCosto = Login.ValutaAzienda
                    CambioLiraEuro = 0
                    ' Scratch holder for the cumulative monthly amounts; they are mirrored into
                    ' the two returned entries, and this object itself is never added.
                    Dim SaldoContabile As New SaldoConto
                    SaldoContabile.Anno = rowCespite("ANNOAMMO")
                    SaldoContabile.CodConto = ""

                    ' rilevo i dati del cespite
                    Cespite = FunzioniCespiti.PrelevaCespite(DBData, (rowCespite("CODICEPRODOTTO") & "").trim, USADITTA, FunzioniCommenti.ModalitaRestituzioneNota.Html)

                    ' Assets without a code or category, and products that are missing or have a
                    ' non-empty Stato, are skipped silently.
                    If If(Cespite.CodiceProdotto, "").Trim <> "" AndAlso If(Cespite.CategoriaContabile, "").Trim <> "" Then
                        Prodotto = FunzioniProdotti.PrelevaProdotto(DBData, If(Cespite.CodiceProdotto, "").Trim, False, False)
                        If If(Prodotto.Stato, "").Trim = "" AndAlso If(Prodotto.Codice, "").Trim <> "" Then

                            ' DataAlienazione is an integer in yyyyMMdd form, so 20230315 becomes
                            ' 15 March 2023; zero or less means no alienation date.
                            If Cespite.DataAlienazione > 0 Then DataAlienazione = Date.ParseExact(Cespite.DataAlienazione, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo)

                            ' vedo che valuta usa
                            ListaCostiFattura = FunzioniCespiti.RecuperaListaCostiFattureDaCodiceProdotto(DBData, If(Cespite.CodiceProdotto, "").Trim, USADITTA)
                            ' The currency of the first purchase-type cost invoice wins; without
                            ' one, the company currency set above stays.
                            If Not ListaCostiFattura Is Nothing AndAlso ListaCostiFattura.Count > 0 Then
                                For Each ElementCostoFattura As FunzioniCespiti.CostoFattura In ListaCostiFattura
                                    If ElementCostoFattura.TipoCosto = FunzioniCespiti.TipoCosto.Acquisto Then
                                        ValutaCosto = ElementCostoFattura.Valuta
                                        Exit For
                                    End If
                                Next
                            End If

                            ' converto il valore nella valuta della riga contabile
                            If ValutaCosto <> Login.ValutaAzienda Then
                                ' The rate is taken at today's date, not at the depreciation year.
                                Utility.CambioValuta(DBData, Login.ValutaAzienda, ValutaCosto, CInt(Date.Today.ToIntStr), 1, CambioLiraEuro)
                            Else
                                CambioLiraEuro = 1
                            End If

                            ' solo in caso di errore nel cambio
                            If CambioLiraEuro = 0 Then Throw New Exception("er_CambioReg")

                            ' recupero la categoria contabile
                            If Not dictCatCont.ContainsKey(If(Cespite.CategoriaContabile, "").Trim) Then
                                CatCont = FunzioniCespiti.PrelevaCategContabileCespite(DBData, If(Cespite.CategoriaContabile, "").Trim, USADITTA)
                                ' A category that cannot be loaded aborts the whole simulation.
                                ' Loaded categories are cached by trimmed code, so each is read
                                ' once per call.
                                If If(CatCont.Codice, "").Trim = "" Then Throw New Exception("er_PrelevaCategContabileCespite_" & If(Cespite.CategoriaContabile, "").Trim)
                                dictCatCont.Add(If(Cespite.CategoriaContabile, "").Trim, CatCont)
                            Else
                                CatCont = dictCatCont.Item(If(Cespite.CategoriaContabile, "").Trim)
                            End If

                            ' Only categories with both accounts set produce entries; otherwise
                            ' the asset-year is skipped.
                            If If(CatCont.CodContoConta, "").Trim <> "" AndAlso If(CatCont.CodContoContaAmmo, "").Trim <> "" Then


                                ' memorizzo il delta x avere un totale
                                If Not AmmortamentiAggiuntivi.ContainsKey(If(CatCont.Codice, "").Trim) Then AmmortamentiAggiuntivi.Add(If(CatCont.Codice, "").Trim, Decimal.Zero)

                                ValoreRiga = CDec(rowCespite("VALOREAMMORTAMENTO"))

                                ' Foreign amounts are divided by the rate and rounded to two
                                ' decimals away from zero; 1000 at a rate of 1.25 becomes 800.00.
                                If Login.ValutaAzienda <> ValutaCosto Then ValoreRiga = Decimal.Round((ValoreRiga / CambioLiraEuro), 2, MidpointRounding.AwayFromZero)

                                ' forzo  lanno ammo
                                Dim AnnoAmmo As Integer = CInt(rowCespite("ANNOAMMO"))

                                Dim DataRif As DateTime = Nothing
                                ' Each month's share is the days elapsed over this divisor, capped
                                ' at 1. In leap years 365 still applies, and the cap keeps
                                ' December at the full amount.
                                Dim DiviziorGiorni As Integer = 365
                                ' PW-2745 Recupero data alienazione.
                                If Cespite.DataAlienazione <= 0 Then
                                    DataRif = New DateTime(AnnoAmmo, 12, 31)
                                ElseIf AnnoAmmo = DataAlienazione.Year Then
                                    ' In the alienation year the divisor becomes that date's day
                                    ' of year. For 15 March in a non-leap year it is 74, so the
                                    ' full amount is reached by March.
                                    DataRif = DataAlienazione
                                    DiviziorGiorni = DataRif.DayOfYear
                                ElseIf AnnoAmmo > DataAlienazione.Year Then
                                    ' anno senza saldo
                                    Continue For
                                Else
                                    ' Years before the alienation year are prorated over a full
                                    ' year, like assets without an alienation date.
                                    DataRif = New DateTime(AnnoAmmo, 12, 31)
                                End If

                                ' calcolo a date
                                Dim GiorniTotali As Integer = 0
                                GiorniTotali += 31 ' 31 gennaio
                                ' VB "/" on integers yields a Double, so the share is fractional.
                                ' With 1200 and divisor 365, January gives 31/365*1200 = 101.9178,
                                ' rounded to 101.92; with divisor 74 it gives 502.70.
                                SaldoContabile.Valore01 = Math.Round((Math.Min(1, GiorniTotali / DiviziorGiorni) * Convert.ToDouble(ValoreRiga)), ROUNDDEC, MidpointRounding.AwayFromZero)

                                ' DaysInMonth uses the depreciation year, so February adds 29 in
                                ' leap years. In a non-leap year, 59/365*1200 = 193.97, or 956.76
                                ' with divisor 74.
                                GiorniTotali += System.DateTime.DaysInMonth(AnnoAmmo, 2)
                                SaldoContabile.Valore02 = Math.Round((Math.Min(1, GiorniTotali / DiviziorGiorni) * Convert.ToDouble(ValoreRiga)), ROUNDDEC, MidpointRounding.AwayFromZero)

                                GiorniTotali += System.DateTime.DaysInMonth(AnnoAmmo, 3)
                                ' With divisor 74, March's 90 days cap the share at 1, so this and
                                ' every later month equal 1200. Without alienation, March gives
                                ' 295.89.
                                SaldoContabile.Valore03 = Math.Round((Math.Min(1, GiorniTotali / DiviziorGiorni) * Convert.ToDouble(ValoreRiga)), ROUNDDEC, MidpointRounding.AwayFromZero)

                                GiorniTotali += System.DateTime.DaysInMonth(AnnoAmmo, 4)
                                SaldoContabile.Valore04 = Math.Round((Math.Min(1, GiorniTotali / DiviziorGiorni) * Convert.ToDouble(ValoreRiga)), ROUNDDEC, MidpointRounding.AwayFromZero)

                                GiorniTotali += System.DateTime.DaysInMonth(AnnoAmmo, 5)
                                SaldoContabile.Valore05 = Math.Round((Math.Min(1, GiorniTotali / DiviziorGiorni) * Convert.ToDouble(ValoreRiga)), ROUNDDEC, MidpointRounding.AwayFromZero)

                                GiorniTotali += System.DateTime.DaysInMonth(AnnoAmmo, 6)
                                SaldoContabile.Valore06 = Math.Round((Math.Min(1, GiorniTotali / DiviziorGiorni) * Convert.ToDouble(ValoreRiga)), ROUNDDEC, MidpointRounding.AwayFromZero)

                                GiorniTotali += System.DateTime.DaysInMonth(AnnoAmmo, 7)
                                SaldoContabile.Valore07 = Math.Round((Math.Min(1, GiorniTotali / DiviziorGiorni) * Convert.ToDouble(ValoreRiga)), ROUNDDEC, MidpointRounding.AwayFromZero)

                                GiorniTotali += System.DateTime.DaysInMonth(AnnoAmmo, 8)
                                SaldoContabile.Valore08 = Math.Round((Math.Min(1, GiorniTotali / DiviziorGiorni) * Convert.ToDouble(ValoreRiga)), ROUNDDEC, MidpointRounding.AwayFromZero)

                                GiorniTotali += System.DateTime.DaysInMonth(AnnoAmmo, 9)
                                SaldoContabile.Valore09 = Math.Round((Math.Min(1, GiorniTotali / DiviziorGiorni) * Convert.ToDouble(ValoreRiga)), ROUNDDEC, MidpointRounding.AwayFromZero)

                                GiorniTotali += System.DateTime.DaysInMonth(AnnoAmmo, 10)
                                SaldoContabile.Valore10 = Math.Round((Math.Min(1, GiorniTotali / DiviziorGiorni) * Convert.ToDouble(ValoreRiga)), ROUNDDEC, MidpointRounding.AwayFromZero)

                                GiorniTotali += System.DateTime.DaysInMonth(AnnoAmmo, 11)
                                SaldoContabile.Valore11 = Math.Round((Math.Min(1, GiorniTotali / DiviziorGiorni) * Convert.ToDouble(ValoreRiga)), ROUNDDEC, MidpointRounding.AwayFromZero)

                                GiorniTotali += System.DateTime.DaysInMonth(AnnoAmmo, 12)
                                ' The twelve months add up to 365 or 366 days, never fewer than
                                ' the divisor, so December equals the full rounded amount.
                                SaldoContabile.Valore12 = Math.Round((Math.Min(1, GiorniTotali / DiviziorGiorni) * Convert.ToDouble(ValoreRiga)), ROUNDDEC, MidpointRounding.AwayFromZero)

                                ' conto ammortamento in dare
                                Dim SaldoContabileContoAmmo As New SaldoConto
                                SaldoContabileContoAmmo.Anno = AnnoAmmo
                                SaldoContabileContoAmmo.CodConto = CatCont.CodContoConta
                                ' Negated absolute values make this entry negative whatever the
                                ' sign of VALOREAMMORTAMENTO, while the counterpart below is
                                ' positive, so each month's pair cancels out.
                                SaldoContabileContoAmmo.Valore01 = Decimal.Negate(Math.Abs(SaldoContabile.Valore01))
                                SaldoContabileContoAmmo.Valore02 = Decimal.Negate(Math.Abs(SaldoContabile.Valore02))
                                SaldoContabileContoAmmo.Valore03 = Decimal.Negate(Math.Abs(SaldoContabile.Valore03))
                                SaldoContabileContoAmmo.Valore04 = Decimal.Negate(Math.Abs(SaldoContabile.Valore04))
                                SaldoContabileContoAmmo.Valore05 = Decimal.Negate(Math.Abs(SaldoContabile.Valore05))
                                SaldoContabileContoAmmo.Valore06 = Decimal.Negate(Math.Abs(SaldoContabile.Valore06))
                                SaldoContabileContoAmmo.Valore07 = Decimal.Negate(Math.Abs(SaldoContabile.Valore07))
                                SaldoContabileContoAmmo.Valore08 = Decimal.Negate(Math.Abs(SaldoContabile.Valore08))
                                SaldoContabileContoAmmo.Valore09 = Decimal.Negate(Math.Abs(SaldoContabile.Valore09))
                                SaldoContabileContoAmmo.Valore10 = Decimal.Negate(Math.Abs(SaldoContabile.Valore10))
                                SaldoContabileContoAmmo.Valore11 = Decimal.Negate(Math.Abs(SaldoContabile.Valore11))
                                SaldoContabileContoAmmo.Valore12 = Decimal.Negate(Math.Abs(SaldoContabile.Valore12))
                                ' Valore13 repeats December's cumulative amount.
                                SaldoContabileContoAmmo.Valore13 = SaldoContabileContoAmmo.Valore12
                                ' Entries are appended per asset-year, not summed by account; two
                                ' assets on the same accounts and year give separate entries for
                                ' the caller to aggregate.
                                listaRitorno.Add(SaldoContabileContoAmmo)

                                ' conto ammortamento in avere
                                Dim SaldoContabilefdoAMMO As New SaldoConto
                                SaldoContabilefdoAMMO.Anno = AnnoAmmo
                                ' Counterpart on the category's CodContoContaAmmo with the same
                                ' magnitudes, sign forced positive.
                                SaldoContabilefdoAMMO.CodConto = CatCont.CodContoContaAmmo
                                SaldoContabilefdoAMMO.Valore01 = Math.Abs(SaldoContabile.Valore01)
                                SaldoContabilefdoAMMO.Valore02 = Math.Abs(SaldoContabile.Valore02)
                                SaldoContabilefdoAMMO.Valore03 = Math.Abs(SaldoContabile.Valore03)
                                SaldoContabilefdoAMMO.Valore04 = Math.Abs(SaldoContabile.Valore04)
                                SaldoContabilefdoAMMO.Valore05 = Math.Abs(SaldoContabile.Valore05)
                                SaldoContabilefdoAMMO.Valore06 = Math.Abs(SaldoContabile.Valore06)
                                SaldoContabilefdoAMMO.Valore07 = Math.Abs(SaldoContabile.Valore07)
                                SaldoContabilefdoAMMO.Valore08 = Math.Abs(SaldoContabile.Valore08)
                                SaldoContabilefdoAMMO.Valore09 = Math.Abs(SaldoContabile.Valore09)
                                SaldoContabilefdoAMMO.Valore10 = Math.Abs(SaldoContabile.Valore10)
                                SaldoContabilefdoAMMO.Valore11 = Math.Abs(SaldoContabile.Valore11)
                                SaldoContabilefdoAMMO.Valore12 = Math.Abs(SaldoContabile.Valore12)
                                SaldoContabilefdoAMMO.Valore13 = SaldoContabilefdoAMMO.Valore12
                                listaRitorno.Add(SaldoContabilefdoAMMO)
                            End If
                        End If
                    End If
                End If

            Next

            ' Order follows the DataTable rows, with each row's negative entry before its positive
            ' one.
            Return listaRitorno
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function


End Class
