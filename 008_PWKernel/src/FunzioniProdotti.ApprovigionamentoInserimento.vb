' Stores and looks up a product's supply sources in the an_prod_app table. A source can be a
' purchase from a supplier, internal production on a line, or external work with both a supplier
' and a line. Most operations come as overload chains. The outer overload opens its own ODBC
' connection from Login.DBAziendaString and, for writes, its own transaction. The innermost
' overload takes a caller's connection and optional transaction, so several calls can share one
' unit of work. Every query limits rows to the current company (Login.Azienda) or to rows with a
' blank DITTA. Errors are logged with Utility.LogRecord and reported as Nothing or False, not
' thrown.
Imports System.Data.Odbc
Imports System.Web
Imports Siberix.ReportWriter

Partial Public Class FunzioniProdotti

    ''' <summary>
    ''' Binds each value as an ODBC positional parameter, in list order. ODBC matches "?" markers by
    ''' position, not by name, so the list must be filled in the same order the markers appear in
    ''' the SQL text.
    ''' </summary>
    Private Sub AggiungiParametriApprovigionamento(cmd As OdbcCommand, Valori As Generic.List(Of Object))
        For Each Valore As Object In Valori
            cmd.Parameters.AddWithValue("?", Valore)
        Next
    End Sub

    ''' <summary>
    ''' Finds the active row (blank STATO) for a product whose references match the supply type.
    ''' Purchase filters by supplier, internal production by line, external work by both supplier
    ''' and line.
    ''' </summary>
    Public Function RecuperaApprovigionamentoProdottoDaTipoRiferimenti(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, Prodotto As String,
                                                                       TipoApprovvigionamento As TipologiaApprovigionamentoProdotto, CodiceFornitore As String, CodiceLineaPrz As String) As ApprovigionamentoProdotto
        Try
            Dim AP As New ApprovigionamentoProdotto
            Dim Sql As String
            Dim Valori As New Generic.List(Of Object)
            ' Rows with a NULL or empty DITTA are shared by all companies, so they match alongside
            ' the current company's own rows.
            Sql = "SELECT * FROM an_prod_app WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND (STATO IS NULL OR STATO = '')"
            ' Concatenating with "" turns a Nothing company code into an empty string, so the
            ' parameter is never bound as null.
            Valori.Add(Login.Azienda & "")
            Sql &= " AND CODICEPRODOTTO=?"
            Valori.Add(Prodotto & "")
            ' For example, external work for supplier F01 on line L2 appends two markers and binds
            ' F01 and then L2, in that order. Only these three types add a type filter.
            Select Case TipoApprovvigionamento
                Case TipologiaApprovigionamentoProdotto.Acquisto
                    Sql &= " AND TIPOAPPROVIGIONAMENTO='A'"
                    Sql &= " AND CODICEFORNITORE=?"
                    Valori.Add(CodiceFornitore & "")
                Case TipologiaApprovigionamentoProdotto.ProduzioneInterna
                    Sql &= " AND TIPOAPPROVIGIONAMENTO='P'"
                    Sql &= " AND LINEAPRODUZIONE=?"
                    Valori.Add(CodiceLineaPrz & "")
                Case TipologiaApprovigionamentoProdotto.ProduzioneEsterna
                    Sql &= " AND TIPOAPPROVIGIONAMENTO='T'"
                    Sql &= " AND CODICEFORNITORE=?"
                    Valori.Add(CodiceFornitore & "")
                    Sql &= " AND LINEAPRODUZIONE=?"
                    Valori.Add(CodiceLineaPrz & "")
            End Select

            ' With a transaction, the command must be enlisted in it. Otherwise ODBC rejects a
            ' command run on a connection that has an open transaction.
            Dim cmd As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                cmd = New OdbcCommand(Sql, DBdata)
            Else
                cmd = New OdbcCommand(Sql, DBdata, DBdataTran)
            End If
            AggiungiParametriApprovigionamento(cmd, Valori)
            Dim da As New OdbcDataAdapter(cmd)
            Dim DTR As New DataTable
            da.Fill(DTR)

            ' There is no ORDER BY, so if several rows match, each one overwrites AP and the last
            ' row returned is used. With no rows, the freshly created AP comes back unfilled.
            For Each myRow As DataRow In DTR.Rows
                AP = RiempiStrutturaApprovigionamentoProdotto(myRow)
            Next
            Return AP
        Catch ex As Exception
            ' On error this returns Nothing rather than an empty AP, so callers get two different
            ' "not found" shapes.
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens a dedicated connection and runs the lookup without a transaction. The Finally block
    ''' closes the connection on paths where an exception skipped the explicit Close.
    ''' </summary>
    Public Function RecuperaApprovigionamentoProdottoDaTipoLinea(Prodotto As String, TipoApprovvigionamento As TipologiaApprovigionamentoProdotto, CodiceLineaPrz As String) As ApprovigionamentoProdotto
        Dim DBData As New OdbcConnection()
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim res As ApprovigionamentoProdotto = RecuperaApprovigionamentoProdottoDaTipoLinea(DBData, Nothing, Prodotto, TipoApprovvigionamento, CodiceLineaPrz)
            DBData.Close()
            Return res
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
    ''' Uses the caller's open connection without a transaction, by passing Nothing to the
    ''' five-argument overload.
    ''' </summary>
    Public Function RecuperaApprovigionamentoProdottoDaTipoLinea(ByRef DBdata As OdbcConnection, Prodotto As String,
                                                            TipoApprovvigionamento As TipologiaApprovigionamentoProdotto, CodiceLineaPrz As String) As ApprovigionamentoProdotto
        Try
            Return RecuperaApprovigionamentoProdottoDaTipoLinea(DBdata, Nothing, Prodotto, TipoApprovvigionamento, CodiceLineaPrz)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Finds a product's source by supply type and production line, whatever the type. Unlike the
    ''' other lookups, it does not filter on STATO.
    ''' </summary>
    Public Function RecuperaApprovigionamentoProdottoDaTipoLinea(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, Prodotto As String,
                                                                 TipoApprovvigionamento As TipologiaApprovigionamentoProdotto, CodiceLineaPrz As String) As ApprovigionamentoProdotto
        Try
            Dim AP As New ApprovigionamentoProdotto
            Dim Sql As String
            Dim Valori As New Generic.List(Of Object)
            Sql = "SELECT * FROM an_prod_app WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?)"
            Valori.Add(Login.Azienda & "")
            Sql &= " AND CODICEPRODOTTO=?"
            Valori.Add(Prodotto & "")
            Select Case TipoApprovvigionamento
                Case TipologiaApprovigionamentoProdotto.Acquisto
                    Sql &= " AND TIPOAPPROVIGIONAMENTO='A'"
                Case TipologiaApprovigionamentoProdotto.ProduzioneInterna
                    Sql &= " AND TIPOAPPROVIGIONAMENTO='P'"
                Case TipologiaApprovigionamentoProdotto.ProduzioneEsterna
                    Sql &= " AND TIPOAPPROVIGIONAMENTO='T'"
            End Select
            ' The line filter is added for every type, including purchases. So a purchase row is
            ' found here only if its LINEAPRODUZIONE matches.
            Sql &= " AND LINEAPRODUZIONE=?"
            Valori.Add(CodiceLineaPrz & "")
            ' Sorting PREDEFINITO descending puts rows flagged true ahead of false ones. This
            ' holds both for a boolean column and for the 'true'/'false' text the insert writes.
            Sql &= " ORDER BY PREDEFINITO DESC"

            Dim cmd As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                cmd = New OdbcCommand(Sql, DBdata)
            Else
                cmd = New OdbcCommand(Sql, DBdata, DBdataTran)
            End If
            AggiungiParametriApprovigionamento(cmd, Valori)
            Dim da As New OdbcDataAdapter(cmd)
            Dim DTR As New DataTable
            da.Fill(DTR)

            For Each myRow As DataRow In DTR.Rows
                AP = RiempiStrutturaApprovigionamentoProdotto(myRow)
                ' Only the first row is taken, so when several rows share the line, the default
                ' one wins.
                Exit For
            Next
            Return AP
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns all active sources of a product on a dedicated connection. It returns Nothing if
    ''' opening the connection or the query fails.
    ''' </summary>
    Public Function RecuperaApprovigionamentiProdotto(CodiceProdotto As String) As ArrayList
        Dim DBData As New OdbcConnection()
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim res As ArrayList = RecuperaApprovigionamentiProdotto(DBData, Nothing, CodiceProdotto)
            DBData.Close()
            Return res
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function
    Public Function RecuperaApprovigionamentiProdotto(ByRef DBdata As OdbcConnection, CodiceProdotto As String) As ArrayList
        Try
            Return RecuperaApprovigionamentiProdotto(DBdata, Nothing, CodiceProdotto)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds the list from all active rows of the product, default ones first. No rows gives an
    ''' empty ArrayList, and an error gives Nothing.
    ''' </summary>
    Public Function RecuperaApprovigionamentiProdotto(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, CodiceProdotto As String) As ArrayList
        Try
            Dim Approvv As New ArrayList()
            Dim Sql As String
            Sql = "SELECT * FROM an_prod_app WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='')" &
                " AND CODICEPRODOTTO=?"
            Sql &= " ORDER BY PREDEFINITO DESC"

            Dim cmd As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                cmd = New OdbcCommand(Sql, DBdata)
            Else
                cmd = New OdbcCommand(Sql, DBdata, DBdataTran)
            End If
            ' Added in marker order: company first, then product code.
            cmd.Parameters.AddWithValue("?", Login.Azienda & "")
            cmd.Parameters.AddWithValue("?", CodiceProdotto & "")
            Dim da As New OdbcDataAdapter(cmd)
            Dim DTR As New DataTable
            da.Fill(DTR)

            For Each myRow As DataRow In DTR.Rows
                Approvv.Add(RiempiStrutturaApprovigionamentoProdotto(myRow))
            Next
            Return Approvv
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Inserts one source inside its own transaction. The new row and the clearing of other
    ''' defaults then commit together or are rolled back together.
    ''' </summary>
    Public Function InserisciApprovigionamento(CodiceProdotto As String, TipoApprovigionamento As TipologiaApprovigionamentoProdotto, CodiceFornitore As String, Predefinito As Boolean,
                                               TempiDiConsegna As Integer, GiorniAnticipoPerOrdine As Integer, LottoMinimo As Decimal, UtilizzaMultipliLottoMin As Boolean,
                                               LineaProduzione As String, GiorniFissiProduzione As Integer, LottoStandard As Decimal, TempoProdLottoStandard As Decimal, GeneraProposteOrdinePariFabbisogno As Boolean,
                                               GeneraProposteOrdineQuantitaFissa As Boolean, GeneraProposteOrdineConMinimoQuantita As Boolean, GeneraProposteOrdineCoperturePeriodo As Boolean, PeriodoDiCopertura As Integer,
                                               LineaAutomatica As Boolean, Confermato As Boolean, PezziConf As Integer, PezziPallet As Integer, MagazzinoImpegno As String, MagazzinoImpegnoComponenti As String) As Boolean
        Dim DBData As New OdbcConnection()
        Dim DBDataTrans As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTrans = DBData.BeginTransaction()
            If InserisciApprovigionamento(DBData, DBDataTrans, CodiceProdotto, TipoApprovigionamento, CodiceFornitore, Predefinito,
                                          TempiDiConsegna, GiorniAnticipoPerOrdine, LottoMinimo, UtilizzaMultipliLottoMin,
                                          LineaProduzione, GiorniFissiProduzione, LottoStandard, TempoProdLottoStandard, GeneraProposteOrdinePariFabbisogno,
                                          GeneraProposteOrdineQuantitaFissa, GeneraProposteOrdineConMinimoQuantita, GeneraProposteOrdineCoperturePeriodo, PeriodoDiCopertura,
                                          LineaAutomatica, Confermato, PezziConf, PezziPallet, MagazzinoImpegno, MagazzinoImpegnoComponenti) = False Then
                ' The inner overload reports failure as False. Turning that into an exception
                ' sends control to the Catch, which rolls back.
                Throw New Exception("er_InserisciApprovigionamento")
            End If
            DBDataTrans.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' The transaction is still Nothing if Open or BeginTransaction failed, so there is
            ' nothing to roll back then.
            If DBDataTrans IsNot Nothing Then
                DBDataTrans.Rollback()
            End If
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Core insert on a caller's connection and optional transaction. It does not commit. The
    ''' caller owns the transaction and decides whether to commit or roll back.
    ''' </summary>
    Public Function InserisciApprovigionamento(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, CodiceProdotto As String,
                                               TipoApprovigionamento As TipologiaApprovigionamentoProdotto, CodiceFornitore As String, Predefinito As Boolean,
                                               TempiDiConsegna As Integer, GiorniAnticipoOrdine As Integer, LottoMinimo As Decimal, UtilizzaMultipliLottoMin As Boolean,
                                               LineaProduzione As String, GiorniFissiProduzione As Integer,
                                               LottoStandard As Decimal, TempoProdLottoStandard As Decimal,
                                               GeneraProposteOrdinePariFabbisogno As Boolean, GeneraProposteOrdineQuantitaFissa As Boolean, GeneraProposteOrdineConMinimoQuantita As Boolean,
                                               GeneraProposteOrdineCoperturePeriodo As Boolean, PeriodoDiCopertura As Integer,
                                               LineaAutomatica As Boolean, Confermato As Boolean, PezziConf As Integer, PezziPallet As Integer, MagazzinoImpegno As String, MagazzinoImpegnoComponenti As String) As Boolean
        Try
            Dim cmd As OdbcCommand = Nothing
            ' The new key is one more than the current maximum CHIAVE in the whole table, not just
            ' for this product. With an empty table it stays 1.
            Dim Chiave As Integer = 1
            Dim StrSQL As String
            StrSQL = "SELECT MAX(CHIAVE) FROM an_prod_app"
            If DBdataTran Is Nothing Then
                cmd = New OdbcCommand(StrSQL, DBdata)
            Else
                cmd = New OdbcCommand(StrSQL, DBdata, DBdataTran)
            End If
            ' ExecuteScalar yields DBNull on an empty table, and concatenating it with "" gives
            ' "". For example, MAX 41 gives "41", so Chiave becomes 42.
            Dim MyChiave As String = cmd.ExecuteScalar() & ""
            If MyChiave <> "" Then Chiave = Integer.Parse(MyChiave) + 1

            StrSQL = "INSERT INTO an_prod_app (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,"
            StrSQL &= "CHIAVE,CODICEPRODOTTO,TIPOAPPROVIGIONAMENTO,CODICEFORNITORE,PREDEFINITO,"
            StrSQL &= "TEMPIDICONSEGNA,GIORNIANTICIPOORDINE,LOTTOMINIMO,UTILIZZAMULTIPLILOTTOMIN,"
            StrSQL &= "LINEAPRODUZIONE,GIORNIFISSIPRODUZIONE,LOTTOSTANDARD,TEMPOPRODLOTTOSTANDARD,GENERAPROPORDPARIFABISOGNO,GENERAPROPORDQUANTITAFISSA,GENERAPROPORDCONMINIMOQUANTITA,"
            StrSQL &= "GENERAPROPORDCOPERTURAPERIODO,PERIODODICOPERTURA,LINEAAUTOMATICA,CONFERMATO,PEZZICONF,PEZZIPALLET,MAGAIMPEGNO,MAGAIMPEGNOCOMP) VALUES"
            Dim Valori As New Generic.List(Of Object)
            ' The lock columns are reset (INUSE 0, empty user and program), the timestamp comes
            ' from the database, and STATO is written empty. That keeps the new row visible to the
            ' lookups that require a blank STATO.
            StrSQL &= " (0,'','',CURRENT_TIMESTAMP,?,?,?,'',"
            Valori.Add(Login.Utente & "")
            Valori.Add(Login.ApplicazioneDelTab & "")
            Valori.Add(Login.Azienda & "")
            ' The key is written as a literal, so the later UPDATE can exclude the same number
            ' through CHIAVE<>.
            StrSQL &= Chiave & ","
            StrSQL &= "?,"
            Valori.Add(CodiceProdotto & "")
            ' Stores the same single-letter codes the lookups filter on: A for purchase, P for
            ' internal production, T for external work.
            Select Case TipoApprovigionamento
                Case TipologiaApprovigionamentoProdotto.Acquisto
                    StrSQL &= "'A',"
                Case TipologiaApprovigionamentoProdotto.ProduzioneInterna
                    StrSQL &= "'P',"
                Case TipologiaApprovigionamentoProdotto.ProduzioneEsterna
                    StrSQL &= "'T',"
            End Select
            StrSQL &= "?,"
            Valori.Add(CodiceFornitore & "")
            ' Booleans are written as the quoted lowercase text 'true' or 'false', the same form
            ' the default reset writes.
            StrSQL &= "'" & Predefinito.ToString.ToLower & "',"
            StrSQL &= TempiDiConsegna & ","
            StrSQL &= GiorniAnticipoOrdine & ","
            ' Rounds to 6 decimals and replaces a comma separator with a dot. In an Italian
            ' culture, 12.5 first formats as "12,5", and the replace turns it into the SQL literal
            ' 12.5.
            StrSQL &= Math.Round(LottoMinimo, 6).ToString.Replace(",", ".") & ","
            StrSQL &= "'" & UtilizzaMultipliLottoMin.ToString.ToLower & "',"
            StrSQL &= "?,"
            Valori.Add(LineaProduzione & "")
            StrSQL &= GiorniFissiProduzione & ","
            StrSQL &= Math.Round(LottoStandard, 6).ToString.Replace(",", ".") & ","
            ' The production time of the standard lot is kept to 4 decimals, while the lot
            ' quantities keep 6.
            StrSQL &= Math.Round(TempoProdLottoStandard, 4).ToString.Replace(",", ".") & ","
            StrSQL &= "'" & GeneraProposteOrdinePariFabbisogno.ToString.ToLower & "',"
            StrSQL &= "'" & GeneraProposteOrdineQuantitaFissa.ToString.ToLower & "',"
            StrSQL &= "'" & GeneraProposteOrdineConMinimoQuantita.ToString.ToLower & "',"
            StrSQL &= "'" & GeneraProposteOrdineCoperturePeriodo.ToString.ToLower & "',"
            StrSQL &= PeriodoDiCopertura & ","
            StrSQL &= "'" & LineaAutomatica.ToString.ToLower & "',"
            StrSQL &= "'" & Confermato.ToString.ToLower & "',"
            StrSQL &= PezziConf & ","
            StrSQL &= PezziPallet & ","
            ' The two warehouse codes are the last markers, so they must be the last two values
            ' added to Valori.
            StrSQL &= "?,"
            Valori.Add(MagazzinoImpegno & "")
            StrSQL &= "?"
            Valori.Add(MagazzinoImpegnoComponenti & "")
            StrSQL &= ")"
            If DBdataTran Is Nothing Then
                cmd = New OdbcCommand(StrSQL, DBdata)
            Else
                cmd = New OdbcCommand(StrSQL, DBdata, DBdataTran)
            End If
            AggiungiParametriApprovigionamento(cmd, Valori)
            ' A count other than 1 is treated as a failure. The exception lands in the local Catch
            ' and the method returns False without running the default reset.
            If cmd.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_InserisciApprovigionamento")
            End If

            ' A new default source clears PREDEFINITO on every other row of the same product
            ' visible to the company, so only one default remains. CHIAVE<> keeps the new row out of the reset.
            If Predefinito = True Then

                StrSQL = "UPDATE an_prod_app"
                StrSQL &= " SET PWDATA=CURRENT_TIMESTAMP,"
                StrSQL &= " PWUTENTE=?,"
                StrSQL &= " PWPROGRAMMA=?,"
                StrSQL &= " PREDEFINITO='false'"
                StrSQL &= " WHERE CODICEPRODOTTO=?"
                StrSQL &= " AND (DITTA IS NULL OR DITTA='' OR DITTA=?)"
                StrSQL &= " AND CHIAVE<>" & Chiave
                If DBdataTran Is Nothing Then
                    cmd = New OdbcCommand(StrSQL, DBdata)
                Else
                    cmd = New OdbcCommand(StrSQL, DBdata, DBdataTran)
                End If
                ' Bound in marker order: user, program, product code, company.
                cmd.Parameters.AddWithValue("?", Login.Utente & "")
                cmd.Parameters.AddWithValue("?", Login.ApplicazioneDelTab & "")
                cmd.Parameters.AddWithValue("?", CodiceProdotto & "")
                cmd.Parameters.AddWithValue("?", Login.Azienda & "")
                cmd.ExecuteNonQuery()

            End If

            ' The reset's affected-row count is not checked, because having no other rows for the
            ' product is a normal case.
            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Ensures a project-driven source exists for a product inside its own transaction. The failure
    ''' message carries the product, type, supplier and line for the log.
    ''' </summary>
    Public Function InserisciApprovvigionamentoProdottoDaCommessa(CodiceProdotto As String, TipoApprovv As TipologiaApprovigionamentoProdotto, CodiceFornitore As String, CodiceLineaPrz As String) As Boolean
        Dim DBData As New OdbcConnection()
        Dim DBDataTrans As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTrans = DBData.BeginTransaction()
            If InserisciApprovvigionamentoProdottoDaCommessa(DBData, DBDataTrans, CodiceProdotto, TipoApprovv, CodiceFornitore, CodiceLineaPrz) = False Then
                Throw New Exception("er_InserisciApprovvigionamentoProdottoDaCommessa_" & CodiceProdotto & "_" & TipoApprovv & "_" & CodiceFornitore & "_" & CodiceLineaPrz)
            End If
            DBDataTrans.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBDataTrans IsNot Nothing Then
                DBDataTrans.Rollback()
            End If
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Reuses an existing source that matches the references, or creates a minimal one. The
    ''' "GestioneCommessa" parameters decide whether that source becomes the default.
    ''' </summary>
    Public Function InserisciApprovvigionamentoProdottoDaCommessa(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, CodiceProdotto As String, TipoApprovv As TipologiaApprovigionamentoProdotto, CodiceFornitore As String, CodiceLineaPrz As String) As Boolean
        Try
            Dim Parameters As Generic.Dictionary(Of String, String)
            Parameters = Utility.GetParameters("GestioneCommessa", "", True)
            Dim Pred As Boolean = True
            ' Pred turns False only when ULTIMOAPPROVVNONPREDEFINITO is present, not blank, and
            ' parses as True. Text such as "1" makes Boolean.Parse throw, so the method logs and
            ' returns False.
            If Parameters.ContainsKey("ULTIMOAPPROVVNONPREDEFINITO") = True AndAlso (Parameters("ULTIMOAPPROVVNONPREDEFINITO") & "").Trim <> "" AndAlso Boolean.Parse((Parameters("ULTIMOAPPROVVNONPREDEFINITO") & "").Trim) = True Then
                Pred = False
            End If
            Dim AP As ApprovigionamentoProdotto
            ' A purchase without a line takes the supplier's purchase line. The lookup for
            ' purchases ignores the line, but a newly inserted row stores it.
            If TipoApprovv = TipologiaApprovigionamentoProdotto.Acquisto AndAlso (CodiceLineaPrz & "").Trim = "" Then
                Dim anag As New FunzioniAnagrafiche(Login)
                CodiceLineaPrz = (anag.RecuperaCodiceLineaAcquistoFornitore(DBData, DBDataTran, CodiceFornitore) & "").Trim
            End If
            AP = RecuperaApprovigionamentoProdottoDaTipoRiferimenti(DBData, DBDataTran, CodiceProdotto, TipoApprovv, CodiceFornitore, CodiceLineaPrz)
            ' A positive Chiave means a matching row was found. If the lookup failed and returned
            ' Nothing, reading Chiave throws, and the Catch returns False.
            If AP.Chiave > 0 Then
                If Pred = True AndAlso AP.Predefinito = False Then
                    ' Runs only when a default is wanted and the found row is not already the
                    ' default. Its False result becomes an exception.
                    If ImpostaApprovvigionamentoPredefinito(DBData, DBDataTran, CodiceProdotto, AP.Chiave) = False Then
                        Throw New Exception("er_ImpostaApprovvigionamentoPredefinito_" & CodiceProdotto & "_" & AP.Chiave)
                    End If
                End If
            Else
                ' The new row gets zero times, lots and periods, empty warehouses, and automatic
                ' line off. Only the "order proposal equal to requirement" and confirmed flags are
                ' set to True, and it is the default when Pred is True.
                If InserisciApprovigionamento(DBData, DBDataTran, CodiceProdotto, TipoApprovv, (CodiceFornitore & "").Trim, Pred, 0, 0, 0, False, (CodiceLineaPrz & "").Trim, 0, 0, 0, True, False, False, False, 0, False, True, 0, 0, "", "") = False Then
                    Throw New Exception("er_InserisciApprovigionamento_" & CodiceProdotto & "_" & TipoApprovv & "_" & CodiceLineaPrz)
                End If
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Updates the source identified by Chiave inside its own transaction. The work is done by the
    ''' overload that takes a connection and a transaction, and the commit happens only if it
    ''' reports success.
    ''' </summary>
    Public Function ModificaApprovigionamento(Chiave As Integer, CodiceFornitore As String, AppDefault As Boolean,
                                              TempiDiConsegna As Integer, GiorniAnticipoPerOrdine As Integer, LottoMinimo As Decimal, UtilizzaMultipliLottoMin As Boolean, LineaProduzione As String, GiorniFissiProduzione As Integer, LottoStandard As Decimal, TempoProdLottoStandard As Decimal,
                                              GeneraProposteOrdinePariFabbisogno As Boolean, GeneraProposteOrdineQuantitaFissa As Boolean, GeneraProposteOrdineConMinimoQuantita As Boolean, GeneraProposteOrdineCoperturePeriodo As Boolean, PeriodoDiCopertura As Integer,
                                              LineaAutomatica As Boolean, Confermato As Boolean, PezziConf As Integer, PezziPallet As Integer, MagazzinoImpegno As String, MagazzinoImpegnoComponenti As String) As Boolean
        Dim DBData As New OdbcConnection()
        Dim DBDataTrans As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTrans = DBData.BeginTransaction()
            ' The arguments are passed on in the same positional order. Swapping two parameters of
            ' the same type would compile and still write wrong columns.
            If ModificaApprovigionamento(DBData, DBDataTrans, Chiave, CodiceFornitore, AppDefault, TempiDiConsegna, GiorniAnticipoPerOrdine, LottoMinimo, UtilizzaMultipliLottoMin, LineaProduzione, GiorniFissiProduzione, LottoStandard, TempoProdLottoStandard, GeneraProposteOrdinePariFabbisogno, GeneraProposteOrdineQuantitaFissa, GeneraProposteOrdineConMinimoQuantita, GeneraProposteOrdineCoperturePeriodo, PeriodoDiCopertura, LineaAutomatica, Confermato, PezziConf, PezziPallet, MagazzinoImpegno, MagazzinoImpegnoComponenti) = False Then
                Throw New Exception("er_ModificaApprovigionamento")
            End If
            DBDataTrans.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' A failure from opening the connection leaves DBDataTrans as Nothing, so the rollback
            ' runs only once a transaction exists.
            If DBDataTrans IsNot Nothing Then
                DBDataTrans.Rollback()
            End If
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function
End Class
