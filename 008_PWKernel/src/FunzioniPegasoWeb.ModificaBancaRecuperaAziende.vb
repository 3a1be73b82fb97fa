' Maintains the current company's bank records in an_aziende_bank and reads company records from
' an_aziende into StrutturaAzienda values. Most operations come as overloads: one opens its own
' connection from Login.DBString (for the write operations also a transaction that is committed on
' success and rolled back on failure), and the others run on a caller's connection with an
' optional transaction. Failures are caught, logged through Utility.LogRecord with Login.Utente,
' and returned as False or Nothing instead of being rethrown. Every company read passes its rows
' through RiempiStrutturaAzienda, which maps one row to one structure.
Imports System.Data.Odbc
Imports TelnoVan.Extensions

Partial Public Class FunzioniPegasoWeb
    Inherits Object

#Region "Banche Azienda"

    ''' <summary>
    ''' Rewrites every column of the bank row with this code for Login.Azienda on the caller's
    ''' connection and transaction, and stamps the audit columns PWDATA, PWUTENTE and PWPROGRAMMA.
    ''' It neither commits nor rolls back. A False result can come after the first update has
    ''' already run inside the transaction, so the caller should roll back on False.
    ''' </summary>
    Public Function ModificaBancaAzienda(ByRef DBsys As OdbcConnection, ByRef DBsysTran As OdbcTransaction, ByVal codicebanca As String,
                                         ByVal descrizione As String, ByVal iban As String, ByVal contocorrente As String, ByVal sia As String,
                                         ByVal bic As String, ByVal contocoge As String, ByVal riferimento As String, ByVal indirizzo As String,
                                         ByVal civico As String, ByVal localita As String, ByVal cap As String, ByVal provincia As String,
                                         ByVal nazione As Integer, ByVal ContoRiba As String, ByVal PortafoglioRiba As String,
                                         ByVal ContoRibaAnticipi As String, ByVal Predefinito As Boolean, ByVal GGAccreditoRiba As Integer,
                                         ByVal AutoEsitoEffetti As Boolean, ByVal CUC As String, ByVal AutoPagaSepa As Boolean, ByVal RaggruppaPagaRiba As Boolean, ByVal Note As String, ByVal RaggruppaPagaSepa As Boolean,
                                         ByVal ContoAccreditoRiba As String, ByVal ContoAccreditoRibaAnticipi As String, ByVal ContoAntBon As String, ByVal ContoTransAntBon As String, ByVal PercAntBon As Decimal, ByVal RaggrAccAntBon As Boolean) As Boolean

        ' Utility is rebuilt from the current Login on each call before ValidateString,
        ' Convert_BooleanToInt and LogRecord use it.
        Utility = New TelnoVan.TelnoVan(Login)

        Try
            Dim _Command As OdbcCommand
            Dim SQLString As String = ""
            Dim CodiceBancaOriginale As String

            ' The WHERE parameter is bound from this copy. The SET clause also writes CODICEBANCA
            ' from the same argument, so this method cannot change a bank's code.
            CodiceBancaOriginale = codicebanca
            SQLString = "UPDATE an_aziende_bank"
            SQLString += " SET PWDATA=CURRENT_TIMESTAMP,"
            SQLString += " PWUTENTE='" & Login.Utente & "',"
            SQLString += " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            ' Text arguments go through ValidateString with SqlString before they are placed
            ' inside quotes. Login values and numeric arguments are concatenated as they are.
            SQLString += " CODICEBANCA='" & Utility.ValidateString(codicebanca, TelnoVan.TelnoVan.MatchType.SqlString) & "',"
            SQLString += " DESCRIZIONE='" & Utility.ValidateString(descrizione, TelnoVan.TelnoVan.MatchType.SqlString) & "',"
            SQLString += " IBAN='" & Utility.ValidateString(iban, TelnoVan.TelnoVan.MatchType.SqlString) & "',"
            SQLString += " CONTOCORRENTE='" & Utility.ValidateString(contocorrente, TelnoVan.TelnoVan.MatchType.SqlString) & "',"
            SQLString += " SIA='" & Utility.ValidateString(sia, TelnoVan.TelnoVan.MatchType.SqlString) & "',"
            SQLString += " BIC='" & Utility.ValidateString(bic, TelnoVan.TelnoVan.MatchType.SqlString) & "',"
            SQLString += " CONTOCOGE='" & Utility.ValidateString(contocoge, TelnoVan.TelnoVan.MatchType.SqlString) & "',"
            SQLString += " RIFERIMENTO='" & Utility.ValidateString(riferimento, TelnoVan.TelnoVan.MatchType.SqlString) & "',"
            SQLString += " INDIRIZZO='" & Utility.ValidateString(indirizzo, TelnoVan.TelnoVan.MatchType.SqlString) & "',"
            SQLString += " CIVICO='" & Utility.ValidateString(civico, TelnoVan.TelnoVan.MatchType.SqlString) & "',"
            SQLString += " LOCALITA='" & Utility.ValidateString(localita, TelnoVan.TelnoVan.MatchType.SqlString) & "',"
            SQLString += " CAP='" & Utility.ValidateString(cap, TelnoVan.TelnoVan.MatchType.SqlString) & "',"
            SQLString += " PROVINCIA='" & Utility.ValidateString(provincia, TelnoVan.TelnoVan.MatchType.SqlString) & "',"
            SQLString += " NAZIONE=" & nazione & ","
            SQLString += " CONTORIBA='" & Utility.ValidateString(ContoRiba, TelnoVan.TelnoVan.MatchType.SqlString) & "',"
            SQLString += " PORTAFOGLIORIBA='" & Utility.ValidateString(PortafoglioRiba, TelnoVan.TelnoVan.MatchType.SqlString) & "',"
            SQLString += " CONTORIBAANTICIPI='" & Utility.ValidateString(ContoRibaAnticipi, TelnoVan.TelnoVan.MatchType.SqlString) & "',"
            ' Booleans are stored as integers through Convert_BooleanToInt. The same applies to
            ' the other flag columns below.
            SQLString += " PREDEFINITO=" & Utility.Convert_BooleanToInt(Predefinito) & ","
            SQLString += " GGACCREDITORIBA=" & GGAccreditoRiba & ","
            SQLString += " AUTOESITOEFFETTI=" & Utility.Convert_BooleanToInt(AutoEsitoEffetti) & ","
            ' CUC and Note are turned from Nothing into an empty string and trimmed before
            ' validation. Note uses the SqlMemo match type instead of SqlString.
            SQLString += " CUC='" + Utility.ValidateString(If(CUC, "").Trim, TelnoVan.TelnoVan.MatchType.SqlString) + "',"
            SQLString += " AUTOPAGASEPA=" & Utility.Convert_BooleanToInt(AutoPagaSepa) & ","
            SQLString += " PAGRIBARAGGR=" & Utility.Convert_BooleanToInt(RaggruppaPagaRiba) & ","
            SQLString += " PAGSEPARAGGR=" & Utility.Convert_BooleanToInt(RaggruppaPagaSepa) & ","
            SQLString += " NOTA='" + Utility.ValidateString(If(Note, "").Trim, TelnoVan.TelnoVan.MatchType.SqlMemo) + "',"

            SQLString += " CONTOACCREDITORIBA='" & Utility.ValidateString(ContoAccreditoRiba, TelnoVan.TelnoVan.MatchType.SqlString) & "',"
            SQLString += " CONTOACCREDITORIBAANTICIPI='" & Utility.ValidateString(ContoAccreditoRibaAnticipi, TelnoVan.TelnoVan.MatchType.SqlString) & "',"
            SQLString += " CONTOANTICIPOBON='" & Utility.ValidateString(ContoAntBon, TelnoVan.TelnoVan.MatchType.SqlString) & "',"
            SQLString += " CONTOTRANSANTBON='" & Utility.ValidateString(ContoTransAntBon, TelnoVan.TelnoVan.MatchType.SqlString) & "',"
            ' The percentage is rounded to two decimals, and a comma decimal separator is replaced
            ' by a point so the literal parses in SQL. For example, 3.456 under a comma-decimal
            ' culture formats as "3,46" and is sent as 3.46.
            SQLString += " PERCANTBON=" & Math.Round(PercAntBon, 2).ToString.Replace(",", ".") & ","
            SQLString += " RAGGRACCANTBON=" & Utility.Convert_BooleanToInt(RaggrAccAntBon)


            ' The only placeholder is the positional ODBC "?". The single parameter added below
            ' fills it, and its "@CODICEBANCA" name is not used for matching.
            SQLString += " WHERE CODICEBANCA=? AND CODICEAZIENDA='" & Login.Azienda & "'"

            _Command = New OdbcCommand(SQLString, DBsys, DBsysTran)
            _Command.Parameters.AddWithValue("@CODICEBANCA", If(CodiceBancaOriginale, ""))
            ' Any count other than one raises Er_Modify, which is logged and becomes False. That
            ' covers zero when no bank with this code exists for the company, and more than one
            ' when duplicates exist.
            If Not _Command.ExecuteNonQuery = 1 Then Throw New Exception("Er_Modify")

            ' When this bank is made the default, a second update clears PREDEFINITO and restamps
            ' the audit columns on every other bank of the same company. It runs in the same
            ' transaction, so at most one default remains once both commit. When Predefinito is
            ' False the other rows are not touched.
            If Predefinito Then 'SE SETTATO LO PONGO FALSE A TUTTI GLI ALTRI
                SQLString = "UPDATE an_aziende_bank"
                SQLString += " SET PWDATA=CURRENT_TIMESTAMP,"
                SQLString += " PWUTENTE='" & Login.Utente & "',"
                SQLString += " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
                SQLString += " PREDEFINITO=0"
                SQLString += " WHERE CODICEBANCA<>? AND CODICEAZIENDA='" & Login.Azienda & "'"
                _Command = New OdbcCommand(SQLString, DBsys, DBsysTran)
                _Command.Parameters.AddWithValue("@CODICEBANCA", If(CodiceBancaOriginale, ""))
                ' Zero affected rows is normal here because the company may have only this bank.
                ' Only a negative count is treated as an error.
                If _Command.ExecuteNonQuery < 0 Then Throw New Exception("Er_Modify_Predefinito")
            End If

            ModificaBancaAzienda = True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ModificaBancaAzienda = False
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection and transaction, and delegates to the overload below. A False
    ''' result is turned into an exception so the Catch block rolls back. The transaction is
    ''' committed only when the inner call succeeds.
    ''' </summary>
    Public Function AnnullaBancaAzienda(ByVal CodiceBanca As String) As Boolean
        Utility = New TelnoVan.TelnoVan(Login)

        Dim Connessione As New OdbcConnection
        Dim Transazione As OdbcTransaction = Nothing
        Try
            Connessione.ConnectionString = Login.DBString
            Connessione.Open()
            Transazione = Connessione.BeginTransaction
            If Not AnnullaBancaAzienda(Connessione, Transazione, CodiceBanca) Then Throw New Exception("Impossibile creare AnnullaBancheAzienda")
            Transazione.Commit()
            Connessione.Close()
            AnnullaBancaAzienda = True
        Catch ex As Exception
            ' Transazione is still Nothing if Open or BeginTransaction failed, so a rollback is
            ' attempted only on a transaction that actually began.
            If Transazione IsNot Nothing Then Transazione.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            AnnullaBancaAzienda = False
        Finally
            ' Closes the connection on every path that left it open, such as an exception thrown
            ' after Open.
            If Connessione.State <> ConnectionState.Closed Then Connessione.Close()
        End Try
    End Function

    ''' <summary>
    ''' Marks the bank as cancelled by setting STATO to "A" through SetFlag, with conditions limited
    ''' to this bank code and Login.Azienda. Only a SetFlag result of exactly 1 counts as success.
    ''' Anything else is logged and returned as False, and commit or rollback is left to the caller.
    ''' </summary>
    Public Function AnnullaBancaAzienda(ByRef DBsys As OdbcConnection, ByRef DBsysTran As OdbcTransaction, ByVal CodiceBanca As String) As Boolean
        Utility = New TelnoVan.TelnoVan(Login)

        Try
            Dim CondWhere As New Collections.Specialized.StringCollection

            ' A Nothing code becomes an empty string before validation, so the condition is still
            ' well formed.
            CondWhere.Add("CODICEBANCA='" + Utility.ValidateString(If(CodiceBanca, ""), TelnoVan.TelnoVan.MatchType.SqlString) + "'")
            CondWhere.Add("CODICEAZIENDA='" & Login.Azienda & "'")

            If Not Utility.SetFlag(DBsys, DBsysTran, "an_aziende_bank", "A", "STATO", CondWhere) = 1 Then Throw New Exception("er_annullabancaazienda")
            AnnullaBancaAzienda = True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            AnnullaBancaAzienda = False
        End Try
    End Function

    ''' <summary>
    ''' Same pattern as the standalone AnnullaBancaAzienda: its own connection and transaction,
    ''' delegation to the overload below, commit only on True, and rollback when an exception is
    ''' thrown.
    ''' </summary>
    Public Function RipristinaBancaAzienda(ByVal CodiceBanca As String) As Boolean
        Utility = New TelnoVan.TelnoVan(Login)

        Dim Connessione As New OdbcConnection
        Dim Transazione As OdbcTransaction = Nothing
        Try
            Connessione.ConnectionString = Login.DBString
            Connessione.Open()
            Transazione = Connessione.BeginTransaction
            If Not RipristinaBancaAzienda(Connessione, Transazione, CodiceBanca) Then Throw New Exception("Impossibile creare RipristinaBancheAzienda")
            Transazione.Commit()
            Connessione.Close()
            RipristinaBancaAzienda = True
        Catch ex As Exception
            If Transazione IsNot Nothing Then Transazione.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            RipristinaBancaAzienda = False
        Finally
            If Connessione.State <> ConnectionState.Closed Then Connessione.Close()
        End Try
    End Function

    ''' <summary>
    ''' Reverses AnnullaBancaAzienda by writing an empty string into STATO for the same bank and
    ''' company conditions. As with cancelling, only a SetFlag result of 1 is success, and the
    ''' caller owns the transaction.
    ''' </summary>
    Public Function RipristinaBancaAzienda(ByRef DBsys As OdbcConnection, ByRef DBsysTran As OdbcTransaction, ByVal CodiceBanca As String) As Boolean
        Utility = New TelnoVan.TelnoVan(Login)

        Try
            Dim CondWhere As New Collections.Specialized.StringCollection

            CondWhere.Add("CODICEBANCA='" + Utility.ValidateString(If(CodiceBanca, ""), TelnoVan.TelnoVan.MatchType.SqlString) + "'")
            CondWhere.Add("CODICEAZIENDA='" & Login.Azienda & "'")

            If Not Utility.SetFlag(DBsys, DBsysTran, "an_aziende_bank", "", "STATO", CondWhere) = 1 Then Throw New Exception("er_ripristinaazienda")
            RipristinaBancaAzienda = True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RipristinaBancaAzienda = False
        End Try
    End Function
#End Region

#Region "Azienda"
    ''' <summary>
    ''' Maps the row the reader is currently on and does not advance it. Each column is concatenated
    ''' with "", so DBNull becomes an empty string. For numeric and boolean columns, a NULL becomes
    ''' "", which makes CDec, CBool or CInt throw. In that case, or when a column is missing, the
    ''' error is logged and Nothing is returned for that row.
    ''' </summary>
    Private Function RiempiStrutturaAzienda(ByRef DBRead As IDataReader) As FunzioniPegasoWeb.StrutturaAzienda
        Try
            Dim S As New StrutturaAzienda
            S.Codice = DBRead("CODICE") & ""
            S.Stato = DBRead("STATO") & ""
            S.Descrizione = DBRead("DESCRIZIONE") & ""
            S.DBString = DBRead("DB") & ""
            S.DB2String = DBRead("DB2") & ""
            S.DBGlobalString = DBRead("GLOBAL") & ""
            S.DBArchivioString = DBRead("DBARCHIVIO") & ""
            S.DocPath = DBRead("DOCPATH") & ""
            S.TemplatePath = DBRead("TEMPLATEPATH") & ""
            S.CodeMap = DBRead("CODEMAP") & ""
            S.Gruppo = DBRead("GRUPPO") & ""
            S.AliasAzienda = DBRead("ALIAS") & ""
            S.Citta = DBRead("CITTA") & ""
            S.Indirizzo = DBRead("INDIRIZZO") & ""
            S.Provincia = DBRead("PROVINCIA") & ""
            S.Nazione = DBRead("NAZIONE") & ""
            S.Valuta = DBRead("VALUTA") & ""
            S.PartitaIva = DBRead("PARTITAIVA") & ""
            S.CodiceFiscale = DBRead("CODICEFISCALE") & ""
            S.Cap = DBRead("CAP") & ""
            S.Telefono = DBRead("TELEFONO") & ""
            S.Fax = DBRead("FAX") & ""
            S.ImagesPath = DBRead("IMAGESPATH") & ""
            S.Iva = DBRead("IVA") & ""
            S.Icona = DBRead("ICONA") & ""
            S.ProvUffRegImp = DBRead("PROVUFFREGIMP") & ""
            S.NumREA = DBRead("REA") & ""
            S.CapitaleSociale = CDec(DBRead("CAPITALESOCIALE") & "")
            S.SocioUnico = CBool(DBRead("SOCIOUNICO") & "")
            S.StatoLiquidazione = CBool(DBRead("STATOLIQUIDAZIONE") & "")
            S.RegimeFiscale = DBRead("REGIMEFISCALE") & ""
            ' The integer in TIPOSOC is cast straight to the TipoSocietà enum. A value that
            ' matches no member is kept as it is.
            S.TipoSoc = CType(CInt(DBRead("TIPOSOC") & ""), FunzioniPegasoWeb.TipoSocietà)
            S.DataAgg = CInt(DBRead("DATAAGG") & "")
            S.Versione = DBRead("VERSIONE") & ""
            S.Lingue = DBRead("LINGUE") & ""
            S.Logo = DBRead("LOGO") & ""
            S.DataUpdate = CInt(DBRead("DATAUPDATE") & "")
            S.ColoreAzienda = DBRead("COLOREAZIENDA") & ""

            RiempiStrutturaAzienda = S
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RiempiStrutturaAzienda = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection and reads without a transaction. A Nothing from the inner overload
    ''' is passed through unchanged.
    ''' </summary>
    Public Function RecuperaAzienda(ByVal Codice As String) As FunzioniPegasoWeb.StrutturaAzienda
        Dim Connessione As New OdbcConnection

        Try
            Connessione.ConnectionString = Login.DBString
            Connessione.Open()
            Dim A As StrutturaAzienda
            ' Passing a Nothing transaction makes the inner overload build its command without
            ' enlisting it in any transaction.
            Dim T As System.Data.Odbc.OdbcTransaction = Nothing
            A = RecuperaAzienda(Connessione, T, Codice)
            Connessione.Close()
            RecuperaAzienda = A
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaAzienda = Nothing
        Finally
            If Connessione.State <> ConnectionState.Closed Then Connessione.Close()
        End Try
    End Function

    ''' <summary>
    ''' Convenience overload for a caller that holds a connection but no transaction.
    ''' </summary>
    Public Function RecuperaAzienda(ByRef DBsys As OdbcConnection, ByVal Codice As String) As FunzioniPegasoWeb.StrutturaAzienda
        Try
            Return RecuperaAzienda(DBsys, Nothing, Codice)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Loads the company row with this code into a DataTable and maps it through a reader over that
    ''' table, so no live reader stays open on the connection. With no matching row, the result is
    ''' an empty new StrutturaAzienda rather than Nothing. With several rows, the last one wins. A
    ''' row that fails mapping yields Nothing.
    ''' </summary>
    Public Function RecuperaAzienda(ByRef DBsys As OdbcConnection, ByRef DBsysTran As OdbcTransaction, ByVal Codice As String) As FunzioniPegasoWeb.StrutturaAzienda
        Try
            Dim Azienda As New StrutturaAzienda
            Dim _Command As OdbcCommand
            Dim SQLString As String
            Dim _DataAdapter As OdbcDataAdapter
            Dim _DataTable As DataTable
            Dim _DBRead As IDataReader

            SQLString = "SELECT * FROM an_aziende WHERE CODICE=?"

            ' The command is rebuilt with the transaction when one is given, so the same method
            ' works both inside and outside a caller's transaction.
            _Command = New OdbcCommand(SQLString, DBsys)
            If Not DBsysTran Is Nothing Then
                _Command = New OdbcCommand(SQLString, DBsys, DBsysTran)
            End If
            _Command.Parameters.AddWithValue("@CODICE", If(Codice, ""))

            _DataAdapter = New OdbcDataAdapter(_Command)
            _DataTable = New DataTable
            _DataAdapter.Fill(_DataTable)
            _DBRead = _DataTable.CreateDataReader()

            While _DBRead.Read
                Azienda = RiempiStrutturaAzienda(_DBRead)
            End While

            _DBRead.Close()
            RecuperaAzienda = Azienda

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaAzienda = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection, returns the Hashtable of active companies built by the overload
    ''' below, and returns Nothing if opening or reading fails.
    ''' </summary>
    Public Function RecuperaHashAziende() As Hashtable
        Dim Connessione As New OdbcConnection
        Try
            Connessione.ConnectionString = Login.DBString
            Connessione.Open()
            Dim H As Hashtable
            Dim T As System.Data.Odbc.OdbcTransaction = Nothing
            H = RecuperaHashAziende(Connessione, T)
            Connessione.Close()
            RecuperaHashAziende = H
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaHashAziende = Nothing
        Finally
            If Connessione.State <> ConnectionState.Closed Then Connessione.Close()
        End Try
    End Function

    Public Function RecuperaHashAziende(ByRef DBsys As OdbcConnection) As Hashtable
        Try
            Return RecuperaHashAziende(DBsys, Nothing)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns every company whose STATO is NULL or empty, keyed by the raw CODICE value. A row
    ''' whose mapping fails is stored with a Nothing value. A duplicate code makes Hashtable.Add
    ''' throw, and then the whole result is Nothing.
    ''' </summary>
    Public Function RecuperaHashAziende(ByRef DBsys As OdbcConnection, ByRef DBsysTran As OdbcTransaction) As Hashtable
        Try
            Dim H As Hashtable
            Dim _Command As OdbcCommand
            Dim SQLString As String
            Dim _DataAdapter As OdbcDataAdapter
            Dim _DataTable As DataTable
            Dim _DBRead As IDataReader

            SQLString = "SELECT * FROM an_aziende WHERE (STATO  IS NULL OR STATO = '')"

            _Command = New OdbcCommand(SQLString, DBsys)
            If Not DBsysTran Is Nothing Then
                _Command = New OdbcCommand(SQLString, DBsys, DBsysTran)
            End If

            _DataAdapter = New OdbcDataAdapter(_Command)
            _DataTable = New DataTable
            _DataAdapter.Fill(_DataTable)
            _DBRead = _DataTable.CreateDataReader()

            H = New Hashtable
            While _DBRead.Read
                H.Add(_DBRead("CODICE"), RiempiStrutturaAzienda(_DBRead))
            End While

            _DBRead.Close()
            RecuperaHashAziende = H
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaHashAziende = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection and delegates without a transaction. The connection is closed in
    ''' Finally even when reading fails.
    ''' </summary>
    Public Function RecuperaAziende(ByVal Codici As IList(Of String)) As Dictionary(Of String, StrutturaAzienda)

        Dim Connessione As New OdbcConnection
        Try
            Connessione.ConnectionString = Login.DBString
            Connessione.Open()
            Dim dict As Dictionary(Of String, StrutturaAzienda)
            Dim T As System.Data.Odbc.OdbcTransaction = Nothing
            dict = RecuperaAziende(Connessione, T, Codici)
            Connessione.Close()
            Return dict
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If Connessione.State <> ConnectionState.Closed Then Connessione.Close()
        End Try

    End Function

    Public Function RecuperaAziende(ByRef DBsys As OdbcConnection, ByVal Codici As IList(Of String)) As Dictionary(Of String, StrutturaAzienda)
        Try
            Return RecuperaAziende(DBsys, Nothing, Codici)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the active companies, STATO NULL or empty, keyed by CODICE as a string. An empty
    ''' Codici list applies no code filter and returns every active company, not none. A Nothing
    ''' list makes Count throw, so the result is Nothing. A duplicate code makes Dictionary.Add
    ''' throw, which also gives Nothing.
    ''' </summary>
    Public Function RecuperaAziende(ByRef DBsys As OdbcConnection, ByRef DBsysTran As OdbcTransaction, ByVal Codici As IList(Of String)) As Dictionary(Of String, StrutturaAzienda)

        Try
            Dim SQLString As String = "SELECT * FROM an_aziende WHERE (STATO  IS NULL OR STATO = '')"

            If Codici.Count > 0 Then
                ' The IN list is built with the TelnoVan.Extensions helpers WhereNotEmpty and
                ' ToSqList, using Login, rather than through parameters.
                SQLString += " AND CODICE IN (" + Codici.WhereNotEmpty.ToSqList(Login) + ")"
            End If

            ' Unlike the other reads, this one takes its reader from Utility.GetIDataReader with
            ' the caller's connection and transaction, and it is closed after the loop.
            Dim _DataReader As IDataReader = Utility.GetIDataReader(DBsys, DBsysTran, SQLString)
            Dim _Dictionary As New Dictionary(Of String, StrutturaAzienda)
            While _DataReader.Read
                _Dictionary.Add(CStr(_DataReader("CODICE")), RiempiStrutturaAzienda(_DataReader))
            End While
            _DataReader.Close()
            Return _Dictionary
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#End Region

End Class
