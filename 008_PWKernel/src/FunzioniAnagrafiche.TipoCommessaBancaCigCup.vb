' Looks up contract-type and contract product-type records by code, and bank-lock records by code
' or by a CIG/CUP pair, then uses the CIG/CUP bank to decide whether a support bank is allowed.
' Most lookups come in overloads: one opens its own connection from Login.DBAziendaString and
' closes it in Finally, one takes an open connection, and one also takes an optional transaction.
' The shorter overloads forward to the longest one, which builds the SQL, fills a DataTable and
' maps rows through a RiempiStruttura helper. Every query limits rows to the current Login.Azienda
' or to rows with an empty DITTA. Errors are logged with Utility.LogRecord and mostly become
' Nothing, an empty string or False.
Imports System.Data.Odbc
Imports System.Math
Imports TelnoVan.TelnoVan
Partial Public Class FunzioniAnagrafiche

#Region "Tipo Commessa"


    ''' <summary>
    ''' Overload for callers without a transaction. DBData must already be open, because no
    ''' connection is opened here.
    ''' </summary>
    Public Function RecuperaTipoCommessa(ByRef DBData As OdbcConnection, ByVal Codice As String) As TipoCommessa
        Try

            Return RecuperaTipoCommessa(DBData, Nothing, Codice)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Loads the active TipoCommessa for the given code; rows with a STATO value are excluded. When
    ''' no row matches, the freshly constructed TipoCommessa is returned rather than Nothing, so
    ''' callers must inspect its contents. Nothing comes back only after an error.
    ''' </summary>
    Public Function RecuperaTipoCommessa(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Codice As String) As TipoCommessa
        Try
            Dim OdbcCmd As OdbcCommand

            Dim OdbcDataA As OdbcDataAdapter
            Dim DataT As DataTable

            Dim Struttura As TipoCommessa
            Dim StringaSql As String

            StringaSql = "SELECT * FROM an_commes_tipo WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND (STATO IS NULL OR STATO = '')"

            ' Codice & "" turns Nothing into an empty string before Trim, so a missing code
            ' searches for CODICE = ''. The code passes through Utility.ValidateString before it
            ' is placed inside the quotes.
            StringaSql = StringaSql & " AND " & _
                        "CODICE = '" & Utility.ValidateString((Codice & "").Trim, TelnoVan.TelnoVan.MatchType.Stringa) & "'"

            ' When a transaction is pending on the connection, ADO.NET requires the command to be
            ' enlisted in it, so the transaction is attached whenever one is supplied.
            If DBDataTran Is Nothing Then
                OdbcCmd = New OdbcCommand(StringaSql, DBData)
            Else
                OdbcCmd = New OdbcCommand(StringaSql, DBData, DBDataTran)
            End If

            OdbcDataA = New OdbcDataAdapter(OdbcCmd)
            DataT = New DataTable

            OdbcDataA.Fill(DataT)

            Dim RigheDati As IEnumerator = DataT.Rows.GetEnumerator

            Struttura = New TipoCommessa
            ' If several rows match, each result overwrites the previous one, so the last row
            ' returned wins. With no rows the loop body never runs.
            While RigheDati.MoveNext
                Struttura = RiempiStrutturaTipoCommessa(RigheDati)
            End While

            Return Struttura
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#End Region

#Region "Tipo Commessa -> Tipo Prodotto"
    ''' <summary>
    ''' Row shape of an_commes_tipoprod as read by RiempiStrutturaTipoProdottoCommessa. Each field
    ''' is filled from the column with the same upper-case name.
    ''' </summary>
    <Serializable()> _
    Structure TipoProdottoCommessa
        Dim Codice As String
        Dim Descrizione As String
        Dim Famiglia As String
        Dim ClasseMerceologica As String
        Dim Gruppo As String
        Dim Sottogruppo As String
        Dim Livello As FunzioniProdotti.LivelloProdotto
        Dim TipoProdotto As String
        Dim Tipologia As String
        Dim UM As String
    End Structure

    ''' <summary>
    ''' Reads the current DataRow of the enumerator by column name. CStr throws on a DBNull value,
    ''' so a NULL in any of these columns sends control to the Catch. There, Return Nothing on a
    ''' Structure yields a default instance with every string Nothing and Livello zero.
    ''' </summary>
    Private Function RiempiStrutturaTipoProdottoCommessa(ByVal RigheDati As IEnumerator) As TipoProdottoCommessa
        Try
            Dim Struttura As TipoProdottoCommessa

            Struttura = New TipoProdottoCommessa

            Struttura.Codice = CStr(RigheDati.Current("CODICE"))
            Struttura.Descrizione = CStr(RigheDati.Current("DESCRIZIONE"))
            Struttura.Famiglia = CStr(RigheDati.Current("FAMIGLIA"))
            Struttura.ClasseMerceologica = CStr(RigheDati.Current("CLASSEMERCEOLOGICA"))
            Struttura.Gruppo = CStr(RigheDati.Current("GRUPPO"))
            Struttura.Sottogruppo = CStr(RigheDati.Current("SOTTOGRUPPO"))
            ' LIVELLO is first converted to Integer and then cast to the enum. A number with no
            ' matching enum member is kept as a plain value and raises no error.
            Struttura.Livello = CType(CInt(RigheDati.Current("LIVELLO")), FunzioniProdotti.LivelloProdotto)
            Struttura.TipoProdotto = CStr(RigheDati.Current("TIPOPRODOTTO"))
            Struttura.Tipologia = CStr(RigheDati.Current("TIPOLOGIA"))
            Struttura.UM = CStr(RigheDati.Current("UM"))

            Return Struttura
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection and treats a blank Codice in the result as a failure. The thrown
    ''' exception is caught right away, logged, and turned into a default structure. As a result, a
    ''' missing code and a database error both give the caller a blank Codice.
    ''' </summary>
    Public Function RecuperaTipoProdottoCommessa(ByVal Codice As String) As TipoProdottoCommessa
        Dim DBData As New OdbcConnection

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim Struttura As TipoProdottoCommessa

            Struttura = RecuperaTipoProdottoCommessa(DBData, Nothing, Codice)

            If (Struttura.Codice & "").Trim = "" Then
                Throw New Exception("er_RecuperaTipoProdottoCommessa_" & Codice)
            End If

            ' Finally checks State before closing, so closing here does not cause a second close.
            ' Finally also closes the connection when Open or the lookup throws.
            DBData.Close()

            Return Struttura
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
    ''' Forwards with no transaction; DBData must already be open.
    ''' </summary>
    Public Function RecuperaTipoProdottoCommessa(ByRef DBData As OdbcConnection, ByVal Codice As String) As TipoProdottoCommessa
        Try

            Return RecuperaTipoProdottoCommessa(DBData, Nothing, Codice)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same pattern as the TipoCommessa lookup, against an_commes_tipoprod. Inactive rows are
    ''' excluded, the last matching row wins, and no match returns an empty structure.
    ''' </summary>
    Public Function RecuperaTipoProdottoCommessa(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Codice As String) As TipoProdottoCommessa
        Try
            Dim OdbcCmd As OdbcCommand

            Dim OdbcDataA As OdbcDataAdapter
            Dim DataT As DataTable

            Dim Struttura As TipoProdottoCommessa
            Dim StringaSql As String

            StringaSql = "SELECT * FROM an_commes_tipoprod WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND (STATO IS NULL OR STATO = '')"

            StringaSql = StringaSql & " AND " & _
                        "CODICE = '" & Utility.ValidateString((Codice & "").Trim, TelnoVan.TelnoVan.MatchType.Stringa) & "'"

            If DBDataTran Is Nothing Then
                OdbcCmd = New OdbcCommand(StringaSql, DBData)
            Else
                OdbcCmd = New OdbcCommand(StringaSql, DBData, DBDataTran)
            End If

            OdbcDataA = New OdbcDataAdapter(OdbcCmd)
            DataT = New DataTable

            OdbcDataA.Fill(DataT)

            Dim RigheDati As IEnumerator = DataT.Rows.GetEnumerator

            Struttura = New TipoProdottoCommessa
            While RigheDati.MoveNext
                Struttura = RiempiStrutturaTipoProdottoCommessa(RigheDati)
            End While

            Return Struttura
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#End Region

#Region "BLOCCO PAGAMENTO FATTURE IN BASE AL CIG + CUP"

    ''' <summary>
    ''' Bank-lock row of an_blk_cigcup_bank. Codice is the row key, Cig and Cup are the pair the row
    ''' applies to, and CodBancaAz holds the BANCAAPPOGGIO bank that the pair is bound to.
    ''' </summary>
    <Serializable()> _
    Structure BlkbancaCigCup

        Dim Codice As Integer
        Dim Cig As String
        Dim Cup As String
        Dim CodBancaAz As String

    End Structure
    ''' <summary>
    ''' Maps the current row of an IDataReader. On failure, for example a NULL column under CStr or
    ''' CInt, it logs the error and returns a default structure with Codice 0.
    ''' RecuperaBlkbancaDaCigCup relies on that 0 to skip the row.
    ''' </summary>
    Private Function RiempiStrutturaBlkbancaCigCup(ByVal DBRead As IDataReader) As BlkbancaCigCup

        Dim Struttura As BlkbancaCigCup

        Try

            Struttura = New BlkbancaCigCup

            'carico i dati che mi servono
            Struttura.Codice = CInt(DBRead("CODICE"))
            Struttura.Cig = CStr(DBRead("CIG"))
            Struttura.Cup = CStr(DBRead("CUP"))
            Struttura.CodBancaAz = CStr(DBRead("BANCAAPPOGGIO"))

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return Nothing

        End Try

        Return Struttura

    End Function
    ''' <summary>
    ''' Opens its own connection. Unlike RecuperaTipoProdottoCommessa, it does not test the result,
    ''' so a code with no row returns a structure with Codice 0 and no log entry.
    ''' </summary>
    Public Function RecuperaBlkbancaCigCup(ByVal Codice As String) As BlkbancaCigCup
        Dim DBData As New OdbcConnection

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim Struttura As BlkbancaCigCup

            Struttura = RecuperaBlkbancaCigCup(DBData, Nothing, Codice)

            DBData.Close()

            Return Struttura
        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

            Return Nothing

        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function
    Public Function RecuperaBlkbancaCigCup(ByRef DBData As OdbcConnection, ByVal Codice As String) As BlkbancaCigCup
        Try

            Return RecuperaBlkbancaCigCup(DBData, Nothing, Codice)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Looks up a bank-lock row by its key. Unlike the CIG/CUP lookups, this filter does not
    ''' exclude rows that have a STATO value, and Codice is not trimmed before validation. If
    ''' several rows match, the last one wins.
    ''' </summary>
    Public Function RecuperaBlkbancaCigCup(ByRef DBData As OdbcConnection, ByRef DBTran As OdbcTransaction, ByVal Codice As String) As BlkbancaCigCup
        Try

            Dim Struttura As BlkbancaCigCup
            Struttura = New BlkbancaCigCup

            Dim stringasql As String

            stringasql = "SELECT * FROM an_blk_cigcup_bank WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') "
            stringasql = stringasql & " AND CODICE='" & Utility.ValidateString(Codice & "", TelnoVan.TelnoVan.MatchType.Stringa) & "'"

            Dim OdbcCmd As OdbcCommand
            If Not DBTran Is Nothing Then
                OdbcCmd = New OdbcCommand(stringasql, DBData, DBTran)
            Else
                OdbcCmd = New OdbcCommand(stringasql, DBData)
            End If

            Dim OdbcDataA As New OdbcDataAdapter(OdbcCmd)
            Dim DataT As New DataTable

            OdbcDataA.Fill(DataT)

            ' CreateDataReader reads the table already loaded in memory, so the reader does not
            ' hold the ODBC connection open.
            Dim DBRead As IDataReader = DataT.CreateDataReader

            While DBRead.Read

                Struttura = RiempiStrutturaBlkbancaCigCup(DBRead)

            End While

            DBRead.Close()

            Return Struttura

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Own-connection wrapper. Errors from the inner overloads are already turned into Nothing
    ''' there, which gives a structure with Codice 0.
    ''' </summary>
    Public Function RecuperaBlkbancaDaCigCup(ByVal Cig As String, ByVal Cup As String) As BlkbancaCigCup
        Dim DBData As New OdbcConnection

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim Struttura As BlkbancaCigCup

            Struttura = RecuperaBlkbancaDaCigCup(DBData, Cig, Cup)

            DBData.Close()

            Return Struttura
        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

            Return Nothing

        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function
    Public Function RecuperaBlkbancaDaCigCup(ByRef DBData As OdbcConnection, ByVal Cig As String, ByVal Cup As String) As BlkbancaCigCup
        Try

            Return RecuperaBlkbancaDaCigCup(DBData, Nothing, Cig, Cup)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns the first row for the active CIG/CUP pair whose Codice is positive. Example: if the
    ''' rows map to Codice 0 and then 7, the result is 7. If every row maps to 0, the last of them
    ''' is returned. If no row matches, the initial empty structure with Codice 0 is returned. Cig
    ''' and Cup are used untrimmed.
    ''' </summary>
    Public Function RecuperaBlkbancaDaCigCup(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Cig As String, ByVal Cup As String) As BlkbancaCigCup
        Try

            Dim Struttura As BlkbancaCigCup
            Struttura = New BlkbancaCigCup

            Dim stringasql As String = "SELECT * FROM an_blk_cigcup_bank WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND (STATO IS NULL OR STATO = '')"

            stringasql = stringasql & " AND CIG = '" & Utility.ValidateString(Cig, TelnoVan.TelnoVan.MatchType.Stringa) & "'"
            stringasql = stringasql & " AND CUP = '" & Utility.ValidateString(Cup, TelnoVan.TelnoVan.MatchType.Stringa) & "'"

            Dim OdbcCmd As OdbcCommand = Nothing

            If Not DBDataTran Is Nothing Then
                OdbcCmd = New OdbcCommand(stringasql, DBData, DBDataTran)
            Else
                OdbcCmd = New OdbcCommand(stringasql, DBData)
            End If

            Dim OdbcDataA As New OdbcDataAdapter(OdbcCmd)
            Dim DataT As New DataTable

            OdbcDataA.Fill(DataT)

            Dim DBRead As IDataReader = DataT.CreateDataReader

            While DBRead.Read

                Struttura = RiempiStrutturaBlkbancaCigCup(DBRead)
                If Struttura.Codice > 0 Then
                    Exit While
                End If

            End While

            DBRead.Close()

            Return Struttura

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Own-connection wrapper. The overload it calls already turns errors into an empty string, so
    ''' a failure here also looks like "no bank bound".
    ''' </summary>
    Public Function RecuperaBancaBloccoDaCigCup(ByVal Cig As String, ByVal Cup As String) As String
        Dim DBData As New OdbcConnection

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim Struttura As String

            Struttura = RecuperaBancaBloccoDaCigCup(DBData, Cig, Cup)

            DBData.Close()

            Return Struttura
        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

            Return ""

        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Catches the error rethrown by the transaction overload, logs it a second time and returns
    ''' "". ControllaBancaCigCup calls the transaction overload directly, so it receives the
    ''' exception instead of an empty string.
    ''' </summary>
    Public Function RecuperaBancaBloccoDaCigCup(ByRef DBData As OdbcConnection, ByVal Cig As String, ByVal Cup As String) As String
        Try

            Return RecuperaBancaBloccoDaCigCup(DBData, Nothing, Cig, Cup)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Reads only BANCAAPPOGGIO for active rows of the pair. Cig and Cup are used as passed,
    ''' without trimming.
    ''' </summary>
    Public Function RecuperaBancaBloccoDaCigCup(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Cig As String, ByVal Cup As String) As String
        Try

            Dim strout As String = ""
            Dim stringasql As String = "SELECT BANCAAPPOGGIO FROM an_blk_cigcup_bank WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND (STATO IS NULL OR STATO = '')"

            stringasql = stringasql & " AND CIG = '" & Utility.ValidateString(Cig, TelnoVan.TelnoVan.MatchType.Stringa) & "'"
            stringasql = stringasql & " AND CUP = '" & Utility.ValidateString(Cup, TelnoVan.TelnoVan.MatchType.Stringa) & "'"

            Dim OdbcCmd As OdbcCommand = Nothing

            If Not DBDataTran Is Nothing Then
                OdbcCmd = New OdbcCommand(stringasql, DBData, DBDataTran)
            Else
                OdbcCmd = New OdbcCommand(stringasql, DBData)
            End If

            Dim OdbcDataA As New OdbcDataAdapter(OdbcCmd)
            Dim DataT As New DataTable

            OdbcDataA.Fill(DataT)

            Dim DBRead As IDataReader = DataT.CreateDataReader

            ' If several rows match, the last one's BANCAAPPOGGIO wins. A NULL BANCAAPPOGGIO gives
            ' "", which ControllaBancaCigCup reads as no bank bound. Any error is passed to the
            ' caller, so ControllaBancaCigCup does not let the document through.
            While DBRead.Read

                strout = DBRead("BANCAAPPOGGIO").ToString()

            End While

            DBRead.Close()

            Return strout

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            Throw
        End Try
    End Function
    ''' <summary>
    ''' Own-connection entry point. Any error, including one from Open, is logged and returns False,
    ''' so the bank is not accepted.
    ''' </summary>
    Public Function ControllaBancaCigCup(ByVal Provenienza As String, ByVal Cig As String, ByVal Cup As String, ByVal BancaApp As String, ByVal KScad As Integer) As Boolean
        Dim DBData As New OdbcConnection

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()


            Return ControllaBancaCigCup(DBData, Provenienza, Cig, Cup, BancaApp, KScad)


        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

            Return False

        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If

        End Try
    End Function
    ''' <summary>
    ''' Decides whether BancaApp may be used. For Provenienza "fatture" the CIG and CUP are passed
    ''' in directly; for "scadenze" they come from the supplier invoice linked to scadenza KScad.
    ''' The bank is refused only when CIG and CUP are both non-blank, a bank is bound to the pair,
    ''' and that bank differs from BancaApp after trimming. Any other Provenienza reaches End
    ''' Function without a Return and yields False, the Boolean default.
    ''' </summary>
    Public Function ControllaBancaCigCup(ByRef DBData As OdbcConnection, ByVal Provenienza As String, ByVal Cig As String, ByVal Cup As String, ByVal BancaApp As String, ByVal KScad As Integer) As Boolean
        Try

            'se il cig/cup ha una banca associata, la banca di appoggio deve essere quella
            'altrimenti non faccio proseguire

            If ((Provenienza & "").Trim = "fatture") Then
                ' Both codes must be present. If either is blank, no lookup is made and the check
                ' passes.
                If (Cig & "").Trim <> "" AndAlso _
                    (Cup & "").Trim <> "" Then

                    'verifico se il cig/cup hanno impostata una banca
                    Dim banca As String = Me.RecuperaBancaBloccoDaCigCup(DBData, Nothing, Cig, Cup)

                    If (banca & "").Trim <> "" Then

                        ' Example: a bound bank of "0123 " and a BancaApp of "0123" are equal
                        ' after trimming, so the check passes; a BancaApp of "0456" returns False.
                        If (banca & "").Trim = (BancaApp & "").Trim Then
                            Return True
                        Else
                            Return False
                        End If

                    Else
                        'non hanno impostato banca quindi è ok
                        Return True
                    End If

                Else
                    Return True
                End If
            ElseIf (Provenienza & "").Trim = "scadenze" Then

                ' The scadenza is loaded on the same connection. A Chiave that is not positive
                ' means no scadenza was found; it is raised as an error, which the Catch turns
                ' into False.
                Dim objFunzioniScadenziari As New FunzioniScadenziari(Login)
                Dim objFunzioniFattureFornitore As New FunzioniFattureFornitore(Login)

                Dim objScadenza As FunzioniScadenziari.Scadenza = objFunzioniScadenziari.PrelevaScadenza(DBData, CStr(KScad))

                If CDbl(objScadenza.Chiave) <= 0 Then
                    Throw New Exception("er_PRelevaScadenza_" & CStr(KScad))
                End If

                ' Customer scadenze are never restricted by a CIG/CUP bank.
                If objScadenza.TipoScadenziario = FunzioniScadenziari.TipoScadenziario.Cliente Then
                    Return True
                Else

                    ' A supplier scadenza with no linked invoice (ChiaveFattura not positive)
                    ' passes. Otherwise the invoice header supplies the CIG and CUP, and the same
                    ' rule as for "fatture" applies.
                    If CDbl(objScadenza.ChiaveFattura) > 0 Then
                        ' CInt throws for a key outside the Integer range; like a missing invoice
                        ' header, this ends in the Catch as False.
                        Dim fattura As FunzioniFattureFornitore.TestataFatturaFornitore = objFunzioniFattureFornitore.RecuperaTestataFatturaFornitore(DBData, CInt(objScadenza.ChiaveFattura))

                        If Not fattura.Chiave > 0 Then
                            Throw New Exception("er_RecuperaTestataFatturaFornitore_" & objScadenza.ChiaveFattura)
                        End If

                        If (fattura.Cig & "").Trim <> "" AndAlso _
                            (fattura.Cup & "").Trim <> "" Then

                            'verifico se il cig/cup hanno impostata una banca
                            Dim banca As String = Me.RecuperaBancaBloccoDaCigCup(DBData, Nothing, fattura.Cig, fattura.Cup)

                            If (banca & "").Trim <> "" Then

                                If (banca & "").Trim = (BancaApp & "").Trim Then
                                    Return True
                                Else
                                    Return False
                                End If

                            Else
                                'non hanno impostato banca quindi è ok
                                Return True
                            End If

                        Else
                            Return True
                        End If

                    Else
                        Return True
                    End If

                End If

            End If

        Catch ex As Exception
            ' Failures from any lookup end here as False, including the exceptions rethrown by
            ' RecuperaBancaBloccoDaCigCup. A failed lookup therefore refuses the bank instead of
            ' letting the document through.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region

End Class
