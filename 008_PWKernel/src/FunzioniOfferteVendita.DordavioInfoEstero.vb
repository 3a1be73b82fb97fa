' Reads and writes the per-offer foreign project record in lomb_offven_est (project name and
' number, opening and closing dates, involved parties, customer and project countries, PPF number,
' refusal reason) and suggests the next PPF number. Most operations come as overloads: a
' convenience form opens its own ODBC connection from Login.DBAziendaString, and writes also open
' a transaction, then it delegates to a form that takes an already open connection and optional
' transaction, so callers can group several writes in one transaction. Reads fill a DataTable and
' map each row through Dordavio_RiempiStrutturaInfoEstero. Failures are logged with
' Utility.LogRecord and reported as False, an empty string, Nothing or -1 instead of being thrown.
' The file also wraps offer creation from in-transit rows in its own transaction.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Imports System.IO
Imports System.Web
Imports System.Web.HttpContext
Imports System.Net.Mail

Imports System.Data.SqlClient

Imports Ionic.Zip
Imports PWPasswordManager.PasswordEncryptDecryptCLS
Imports System.Math
Imports TelnoVan
Imports Siberix
Imports Siberix.ReportWriter
Imports System.Security
Imports System.Security.Cryptography

Imports OfficeOpenXml
Imports OfficeOpenXml.Style
Imports OfficeOpenXml.Table
Imports OfficeOpenXml.FormulaParsing
Imports OfficeOpenXml.FormulaParsing.Excel.Functions.Text
Imports OfficeOpenXml.ExcelErrorValue


Partial Public Class FunzioniOfferteVendita

    ''' <summary>
    ''' Maps the row at RigheDati.Current, so the caller must already have called MoveNext and got
    ''' True; the callers here pass a DataRow enumerator, so each column is read by name. Any
    ''' exception while copying the columns, such as a failed conversion, is logged and Nothing is
    ''' returned instead of a partly filled object.
    ''' </summary>
    Private Function Dordavio_RiempiStrutturaInfoEstero(ByVal RigheDati As IEnumerator) As Dordavio_InfoEstero

        Try
            Dim Infoestero As New Dordavio_InfoEstero

            Infoestero.Chiave = RigheDati.Current("CHIAVE")
            Infoestero.ChiaveOfferta = RigheDati.Current("CHIAVEOFFERTA")
            Infoestero.ProjectName = RigheDati.Current("PROJECTNAME")
            Infoestero.ProjectNumber = RigheDati.Current("PROJECTNUMBER")
            Infoestero.OpeningDate = RigheDati.Current("OPENINGDATE")
            Infoestero.ClosingDate = RigheDati.Current("CLOSINGDATE")
            Infoestero.FinalCustomer = RigheDati.Current("FINALCUSTOMER")
            Infoestero.Contractor = RigheDati.Current("CONTRACTOR")
            Infoestero.Architect = RigheDati.Current("ARCHITECT")
            Infoestero.LightDesigner = RigheDati.Current("LIGHTDESIGNER")
            Infoestero.Installer = RigheDati.Current("INSTALLER")
            Infoestero.NazioneCliente = RigheDati.Current("NAZIONECLIENTE")
            Infoestero.NazioneProgetto = RigheDati.Current("NAZIONEPROGETTO")
            Infoestero.PPFNumber = RigheDati.Current("PPFNUMBER")
            ' MOTIVORIFIUTO is stored as the text '0' or '1', matching what
            ' Dordavio_ModificaInfoEstero writes; any other stored value leaves MotivoRifiuto as
            ' the new object had it.
            Select Case RigheDati.Current("MOTIVORIFIUTO")

                Case "0"
                    Infoestero.MotivoRifiuto = MotivoRifiuto.NonClassificato
                Case "1"
                    Infoestero.MotivoRifiuto = MotivoRifiuto.Prezzo

            End Select

            Dordavio_RiempiStrutturaInfoEstero = Infoestero

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Dordavio_RiempiStrutturaInfoEstero = Nothing

        End Try

    End Function

    ''' <summary>
    ''' The inner overload catches its own exceptions and returns False, so a failed save is turned
    ''' back into an exception here to reach the rollback; the commit happens only after a True
    ''' result.
    ''' </summary>
    Public Function Dordavio_ModificaInfoEstero(ChiaveOfferta As Integer, ProjectName As String, ProjectNumber As String, OpeningDate As Integer, ClosingDate As Integer, FinalCustomer As String, Contractor As String, Architect As String, LightDesigner As String, Installer As String, NazioneCliente As String, NazioneProgetto As String, PPFNumber As String, MotivoRifiuto As MotivoRifiuto) As Boolean

        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            DBdataTran = DBdata.BeginTransaction()

            If Dordavio_ModificaInfoEstero(DBdata, DBdataTran, ChiaveOfferta, ProjectName, ProjectNumber, OpeningDate, ClosingDate, FinalCustomer, Contractor, Architect, LightDesigner, Installer, NazioneCliente, NazioneProgetto, PPFNumber, MotivoRifiuto) = False Then Throw New Exception("er_ModificaInfoDordavioEstero")

            DBdataTran.Commit()
            DBdata.Close()

            Return True

        Catch ex As Exception

            ' DBdataTran is still Nothing if Open or BeginTransaction failed, in which case there
            ' is nothing to roll back.
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()

            Utility.LogRecord(ex, "er_ModificaInfoDordavioEstero")
            Return False

        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try

    End Function

    ''' <summary>
    ''' Upserts the record keyed by DITTA plus CHIAVEOFFERTA: an UPDATE if a row already exists for
    ''' the current company and offer, otherwise an INSERT. The caller owns the connection and
    ''' transaction; on failure this method only logs and returns False, leaving rollback to the
    ''' caller.
    ''' </summary>
    Public Function Dordavio_ModificaInfoEstero(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ChiaveOfferta As Integer, ProjectName As String, ProjectNumber As String, OpeningDate As Integer, ClosingDate As Integer, FinalCustomer As String, Contractor As String, Architect As String, LightDesigner As String, Installer As String, NazioneCliente As String, NazioneProgetto As String, PPFNumber As String, MotivoRifiuto As MotivoRifiuto) As Boolean

        Try

            Dim SQLString As String
            Dim Found As Integer

            SQLString = "SELECT COUNT(*) FROM lomb_offven_est WHERE DITTA='" & Login.Azienda & "' AND CHIAVEOFFERTA=" & ChiaveOfferta
            Dim cmd As New OdbcCommand(SQLString, DBdata, DBdataTran)

            ' ExecuteScalar returns the count as an Object; the comparison with 0 is late-bound.
            If cmd.ExecuteScalar > 0 Then

                'Controllo duplicazione ppf number
                If PPFNumber <> "" Then

                    ' A non-empty PPF number must not be used by any other offer; the count covers
                    ' rows with a different CHIAVEOFFERTA whatever their DITTA, and a match aborts
                    ' the save with False. An empty PPF number skips the check.
                    SQLString = "SELECT COUNT(*) FROM lomb_offven_est WHERE PPFNUMBER=? AND CHIAVEOFFERTA <> " & ChiaveOfferta
                    cmd = New OdbcCommand(SQLString, DBdata, DBdataTran)
                    cmd.Parameters.AddWithValue("@PPFNUMBER", PPFNumber)

                    If cmd.ExecuteScalar > 0 Then

                        Throw New Exception("er_ModificaInfoDordavioEstero")

                    End If

                End If

                SQLString = "UPDATE lomb_offven_est SET "
                SQLString = SQLString & "PROJECTNAME='" & Utility.ValidateString(ProjectName, MatchType.Number) & "',"
                SQLString = SQLString & "PROJECTNUMBER='" & Utility.ValidateString(ProjectNumber, MatchType.Number) & "',"
                SQLString = SQLString & "OPENINGDATE=" & OpeningDate & ","
                SQLString = SQLString & "CLOSINGDATE=" & ClosingDate & ","
                SQLString = SQLString & "FINALCUSTOMER='" & Utility.ValidateString(FinalCustomer, MatchType.Number) & "',"
                SQLString = SQLString & "CONTRACTOR='" & Utility.ValidateString(Contractor, MatchType.Number) & "',"
                SQLString = SQLString & "ARCHITECT='" & Utility.ValidateString(Architect, MatchType.Number) & "',"
                SQLString = SQLString & "LIGHTDESIGNER='" & Utility.ValidateString(LightDesigner, MatchType.Number) & "',"
                SQLString = SQLString & "INSTALLER='" & Utility.ValidateString(Installer, MatchType.Number) & "',"
                SQLString = SQLString & "PPFNUMBER='" & Utility.ValidateString(PPFNumber, MatchType.Number) & "',"
                SQLString = SQLString & "NAZIONECLIENTE=?,"
                SQLString = SQLString & "NAZIONEPROGETTO=?,"
                ' Only NonClassificato and Prezzo add the final assignment; any other value leaves
                ' the text ending with a comma before WHERE, so the statement fails when executed
                ' and the method returns False.
                Select Case MotivoRifiuto
                    Case MotivoRifiuto.NonClassificato
                        SQLString = SQLString & "MOTIVORIFIUTO='0' "
                    Case MotivoRifiuto.Prezzo
                        SQLString = SQLString & "MOTIVORIFIUTO='1' "
                End Select
                SQLString = SQLString & " WHERE DITTA='" & Login.Azienda & "' AND CHIAVEOFFERTA=" & ChiaveOfferta

            Else

                'Controllo duplicazione ppf number
                If PPFNumber <> "" Then

                    ' Same PPF uniqueness check as in the update branch, run before a new row
                    ' exists for this offer.
                    SQLString = "SELECT COUNT(*) FROM lomb_offven_est WHERE PPFNUMBER=? AND CHIAVEOFFERTA <> " & ChiaveOfferta
                    cmd = New OdbcCommand(SQLString, DBdata, DBdataTran)
                    cmd.Parameters.AddWithValue("@PPFNUMBER", PPFNumber)

                    If cmd.ExecuteScalar > 0 Then

                        Throw New Exception("er_ModificaInfoDordavioEstero")

                    End If

                End If

                ' Bookkeeping columns are set to neutral values: INUSE 0, empty user and program
                ' fields, empty STATO, and DITTA set to the current company.
                SQLString = "INSERT INTO lomb_offven_est (INUSE,USERINUSE,PRGINUSE,PWUTENTE,PWPROGRAMMA,DITTA,STATO,"
                SQLString = SQLString & "CHIAVEOFFERTA,PROJECTNAME,PROJECTNUMBER,OPENINGDATE,CLOSINGDATE,FINALCUSTOMER,CONTRACTOR,ARCHITECT,LIGHTDESIGNER,INSTALLER,NAZIONECLIENTE,PPFNUMBER,NAZIONEPROGETTO,MOTIVORIFIUTO) VALUES"
                SQLString = SQLString & "(0,'','','','','" & Login.Azienda & "','',"
                SQLString = SQLString & ChiaveOfferta & ",'" & Utility.ValidateString(ProjectName, MatchType.Number) & "',"
                SQLString = SQLString & "'" & Utility.ValidateString(ProjectNumber, MatchType.Number) & "',"
                SQLString = SQLString & OpeningDate & ","
                SQLString = SQLString & ClosingDate & ","
                SQLString = SQLString & "'" & Utility.ValidateString(FinalCustomer, MatchType.Number) & "',"
                SQLString = SQLString & "'" & Utility.ValidateString(Contractor, MatchType.Number) & "',"
                SQLString = SQLString & "'" & Utility.ValidateString(Architect, MatchType.Number) & "',"
                SQLString = SQLString & "'" & Utility.ValidateString(LightDesigner, MatchType.Number) & "',"
                SQLString = SQLString & "'" & Utility.ValidateString(Installer, MatchType.Number) & "',"
                SQLString = SQLString & "?,"
                SQLString = SQLString & "'" & Utility.ValidateString(PPFNumber, MatchType.Number) & "',"
                SQLString = SQLString & "?,"
                Select Case MotivoRifiuto
                    Case MotivoRifiuto.NonClassificato
                        SQLString = SQLString & " '0' "
                    Case MotivoRifiuto.Prezzo
                        SQLString = SQLString & "'1' "
                End Select
                SQLString = SQLString & ")"

            End If

            ' ODBC placeholders are positional, so the parameter names are ignored and only the
            ' order matters; both statements place NAZIONECLIENTE before NAZIONEPROGETTO, which
            ' lets one binding sequence serve UPDATE and INSERT. Nothing for a country is bound as
            ' an empty string.
            cmd = New OdbcCommand(SQLString, DBdata, DBdataTran)
            cmd.Parameters.AddWithValue("@NAZIONECLIENTE", If(NazioneCliente, ""))
            cmd.Parameters.AddWithValue("@NAZIONEPROGETTO", If(NazioneProgetto, ""))
            Found = cmd.ExecuteNonQuery
            ' Zero affected rows counts as failure, for example when the updated row disappeared
            ' between the count and the UPDATE.
            If Found <= 0 Then Throw New Exception("er_ModificaInfoDordavioEstero")
            Return True

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Opens a connection without a transaction, so the suggestion reads whatever rows are already
    ''' committed.
    ''' </summary>
    Public Function Dordavio_SuggerisciPPF(ChiaveOfferta As Integer) As String

        Dim DBdata As New OdbcConnection
        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Return Dordavio_SuggerisciPPF(DBdata, ChiaveOfferta)

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return ""

        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try

    End Function

    ''' <summary>
    ''' PPF numbers are built as the four-digit current year followed by a five-digit counter. The
    ''' query takes the highest non-empty PPFNUMBER that starts with the current year on any other
    ''' offer, of any DITTA. With year YYYY and a maximum of YYYY00041, the first four characters
    ''' are removed, "00041" parses to 41, and 42 is padded back to YYYY00042. No match gives
    ''' YYYY00001. The number is only suggested, not reserved: uniqueness is enforced when saving
    ''' through the duplicate check in Dordavio_ModificaInfoEstero.
    ''' </summary>
    Public Function Dordavio_SuggerisciPPF(ByRef DBdata As OdbcConnection, ChiaveOfferta As Integer) As String

        Try

            Dim SQLString As String
            Dim cmd As OdbcCommand
            Dim PPF As String

            ' MAX compares text, which orders these values by counter because year and counter
            ' have fixed widths.
            SQLString = "SELECT MAX(PPFNUMBER) FROM  lomb_offven_est WHERE PPFNUMBER<>'' AND CHIAVEOFFERTA <>" & ChiaveOfferta & " AND PPFNUMBER LIKE '" & Date.Now.Year & "%'"
            cmd = New OdbcCommand(SQLString, DBdata)
            ' MAX over no rows yields DBNull, which VB concatenation with "" turns into an empty
            ' string, so the test below catches both no rows and Nothing.
            PPF = cmd.ExecuteScalar & ""

            If PPF = "" Then

                Return Date.Now.Year & "00001"

            Else

                PPF = PPF.Remove(0, 4)
                ' PadLeft does not truncate, so a counter above 99999 gives six digits after the
                ' year; a remainder that does not parse as an integer raises an exception, which
                ' is logged and yields "".
                Return Date.Now.Year & (Integer.Parse(PPF) + 1).ToString.PadLeft(5, "0")

            End If

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return ""

        End Try

    End Function

    ''' <summary>
    ''' Looks up by the record's own key CHIAVE, not by offer, on a private connection with no
    ''' transaction.
    ''' </summary>
    Public Function Dordavio_RecuperaInfoEstero(Chiave As Integer) As Dordavio_InfoEstero

        Dim DBdata As New OdbcConnection
        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim ret As Dordavio_InfoEstero = Dordavio_RecuperaInfoEstero(DBdata, Nothing, Chiave)

            DBdata.Close()

            Return ret

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return Nothing

        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try

    End Function

    ''' <summary>
    ''' Used by callers that hold an open connection but no transaction.
    ''' </summary>
    Public Function Dordavio_RecuperaInfoEstero(ByRef DBdata As OdbcConnection, Chiave As Integer) As Dordavio_InfoEstero

        Try

            Return Dordavio_RecuperaInfoEstero(DBdata, Nothing, Chiave)

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return Nothing

        End Try

    End Function

    ''' <summary>
    ''' Filters by the current company as well as CHIAVE. If no row matches, the freshly created
    ''' empty object is returned, not Nothing; Nothing means an exception or a row that failed to
    ''' map.
    ''' </summary>
    Public Function Dordavio_RecuperaInfoEstero(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, Chiave As Integer) As Dordavio_InfoEstero

        Try

            Dim Str As String
            Dim Cmd As OdbcCommand
            Dim DA As OdbcDataAdapter
            Dim DT As DataTable
            Dim RigaDati As IEnumerator
            Dim Infoestero As New Dordavio_InfoEstero

            Str = "SELECT * FROM lomb_offven_est WHERE DITTA='" & Login.Azienda & "' AND CHIAVE=" & Chiave
            Cmd = New OdbcCommand(Str, DBdata)
            ' When the connection has a pending transaction, ODBC needs the command enlisted in
            ' it, so the transaction-bound command replaces the plain one whenever one is passed.
            If DBdataTran IsNot Nothing Then Cmd = New OdbcCommand(Str, DBdata, DBdataTran)
            DA = New OdbcDataAdapter(Cmd)
            DT = New DataTable
            DA.Fill(DT)

            RigaDati = DT.Rows.GetEnumerator
            ' Each row overwrites Infoestero, so with several matches the last row read wins.
            Do While RigaDati.MoveNext
                Infoestero = Dordavio_RiempiStrutturaInfoEstero(RigaDati)
            Loop

            Return Infoestero

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return Nothing

        End Try

    End Function

    ''' <summary>
    ''' Same lookup keyed by offer, opening its own connection without a transaction.
    ''' </summary>
    Public Function Dordavio_RecuperaInfoEsteroDaChiaveOfferta(ChiaveOfferta As Integer) As Dordavio_InfoEstero

        Dim DBdata As New OdbcConnection
        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim ret As Dordavio_InfoEstero = Dordavio_RecuperaInfoEsteroDaChiaveOfferta(DBdata, Nothing, ChiaveOfferta)

            DBdata.Close()

            Return ret

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return Nothing

        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try

    End Function

    ''' <summary>
    ''' Passes Nothing for the transaction, so the command is not enlisted in any transaction.
    ''' </summary>
    Public Function Dordavio_RecuperaInfoEsteroDaChiaveOfferta(ByRef DBdata As OdbcConnection, ChiaveOfferta As Integer) As Dordavio_InfoEstero

        Try

            Return Dordavio_RecuperaInfoEsteroDaChiaveOfferta(DBdata, Nothing, ChiaveOfferta)

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return Nothing

        End Try

    End Function

    ''' <summary>
    ''' Selects by DITTA plus CHIAVEOFFERTA, the same key Dordavio_ModificaInfoEstero uses for its
    ''' upsert, so rows written there yield at most one match. As with the CHIAVE lookup, no match
    ''' returns an empty object and a failure returns Nothing.
    ''' </summary>
    Public Function Dordavio_RecuperaInfoEsteroDaChiaveOfferta(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ChiaveOfferta As Integer) As Dordavio_InfoEstero

        Try

            Dim Str As String
            Dim Cmd As OdbcCommand
            Dim DA As OdbcDataAdapter
            Dim DT As DataTable
            Dim RigaDati As IEnumerator
            Dim Infoestero As New Dordavio_InfoEstero

            Str = "SELECT * FROM lomb_offven_est WHERE DITTA='" & Login.Azienda & "' AND CHIAVEOFFERTA=" & ChiaveOfferta
            Cmd = New OdbcCommand(Str, DBdata)
            If DBdataTran IsNot Nothing Then Cmd = New OdbcCommand(Str, DBdata, DBdataTran)
            DA = New OdbcDataAdapter(Cmd)
            DT = New DataTable
            DA.Fill(DT)

            RigaDati = DT.Rows.GetEnumerator
            ' If several rows ever matched, the last one read would be returned.
            Do While RigaDati.MoveNext
                Infoestero = Dordavio_RiempiStrutturaInfoEstero(RigaDati)
            Loop

            Return Infoestero

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return Nothing

        End Try

    End Function

    ''' <summary>
    ''' Runs the overload that takes a connection and transaction inside a new transaction and
    ''' commits only when it returns a positive document key. A result of zero or less is treated as
    ''' failure: the transaction is rolled back and -1 is returned, as for any exception.
    ''' </summary>
    Function CreaNuovaOffertaDaRigheInTransito(NumeroProgetto As String, NumeroOfferta As String, Revisione As String, DataOfferta As Integer, Intestatario As String, Valuta As String,
                                               IndirizzoAlternativo As String, CausaleVendita As String, Descrizione As String, ModalitaPagamento As String, Magazzino As String,
                                               ModalitaConsegna As String, ModalitaSpedizione As String, TempiConsegna As String, Imballo As String,
                                               PercentualeScarto As String, Vettore As String, Vettore2 As String, ContattoRifFatturazione As Integer,
                                               ContattoRifSpedizione As Integer, BancaAppoggio As String, OrigineMerce As String,
                                               ListaChiaviRigheOffertaInTransito As String, ListaChiaviRigheDistintaInTransito As String, ListaChiaviRighePromozioniInTransito As String, InserisciDistintaBaseInTabellaDistinta As Boolean,
                                               Consorzio As String, Associazione As String, Capozona As String, Agente As String, Negozio As String, AspettoEsterioreBeni As String, PesoNetto As Decimal, PesoLordo As Decimal, Colli As Integer, Pallet As Integer, PesoPallet As Decimal, DataEsito As Integer, Ricorsiva As Ricorsiva, Validita As Integer, ScontoPagamento As Decimal, Contratto As Integer, ChiaveListino As Integer) As Integer
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            DBdataTran = DBdata.BeginTransaction()

            Dim DocumentoGenerato As Integer = CreaNuovaOffertaDaRigheInTransito(DBdata, DBdataTran, NumeroProgetto, NumeroOfferta, Revisione, DataOfferta, Intestatario, Valuta, IndirizzoAlternativo, CausaleVendita, Descrizione, ModalitaPagamento, Magazzino, ModalitaConsegna, ModalitaSpedizione, TempiConsegna, Imballo, PercentualeScarto, Vettore, Vettore2, ContattoRifFatturazione, ContattoRifSpedizione, BancaAppoggio, OrigineMerce, ListaChiaviRigheOffertaInTransito, ListaChiaviRigheDistintaInTransito, ListaChiaviRighePromozioniInTransito, InserisciDistintaBaseInTabellaDistinta, Consorzio, Associazione, Capozona, Agente, Negozio, AspettoEsterioreBeni, PesoNetto, PesoLordo, Colli, Pallet, PesoPallet, DataEsito, Ricorsiva, Validita, ScontoPagamento, Contratto, ChiaveListino)

            If DocumentoGenerato <= 0 Then Throw New Exception("er_CreaNuovaOffertaDaRigheInTransito")

            DBdataTran.Commit()
            DBdata.Close()

            Return DocumentoGenerato

        Catch ex As Exception

            ' Rolls back only if BeginTransaction succeeded; a failure in Open leaves DBdataTran
            ' as Nothing.
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()

            Utility.LogRecord(ex, Login.Utente)
            Return -1

        Finally
            ' Closes the connection whatever happened, since the Close after Commit is skipped
            ' when an exception occurs.
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

End Class
