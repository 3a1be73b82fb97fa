' Reads and updates a shipment-planning table (dt_prospe), attaches notes to customers, products,
' orders and order lines, overrides planned dates, and builds a per-session picking list in
' tm_prospe_liprel. Most operations come in pairs. A public overload opens its own connection from
' Login.DBAziendaString, plus a transaction when it writes, then commits and closes. A second
' overload takes the caller's connection and transaction so several steps can share one unit of
' work. Failures are logged through Utility.LogRecord with the user and returned as Nothing or
' False instead of being rethrown. Session state lives in tm_prospe_inclu, which IncludiOrdine and
' EscludiOrdine maintain and CreaListaPrelievoInTransito reads when it rebuilds the session's
' picking list.
Imports System.Data.Odbc
Imports System.Collections.Specialized

Public Class FunzioniProspettoSpedizioni
    ''' <summary>
    ''' Supplies everything the class needs from the caller: the connection string, the company code
    ''' bound to the DITTA parameters, the user name used for logging, and the SessionID that scopes
    ''' the temporary picking-list tables.
    ''' </summary>
    Private Login As TelnoVan.TelnoVan.StrutturaLogin
    ''' <summary>
    ''' Built from the same login in the constructor; used for error logging in every Catch and for
    ''' ValidateString when descriptions are written to the picking list.
    ''' </summary>
    Private Utility As TelnoVan.TelnoVan

    Public Sub New(ByVal LoginValue As TelnoVan.TelnoVan.StrutturaLogin)
        Login = LoginValue
        Utility = New TelnoVan.TelnoVan(Login)
    End Sub

#Region "Struct x dati"
    ''' <summary>
    ''' Holds one dt_prospe row as read by RiempiStrutturaRigaProspetto. Dates are Integer values
    ''' that the SQL in this class compares numerically, and a zero date is treated as unset in
    ''' CreaListaPrelievoInTransito. The four Nota flags record whether at least one note exists for
    ''' the customer, product, order or order line that the row refers to.
    ''' </summary>
    Public Structure RigaProspetto
        Public Chiave As Integer
        Public ChiaveOrdine As Integer
        Public ChiaveRigaOrdine As Integer
        Public NumeroOrdine As String
        Public DataOrdine As Integer
        Public Elemento As String
        Public DescrizioneElemento As String
        Public DataConsegnaOrdine As Integer
        Public CodiceArticolo As String
        Public DescrizioneArticolo As String
        Public QuantitaOrdine As Decimal
        Public QuantitaSpedita As Decimal
        Public QuantitaAllestita As Decimal
        Public Giacenza As Decimal
        Public DataConsegnaRichiestaForzata As Integer
        Public DataEvasionePrevista As Integer
        Public DataConsegnaPrevista As Integer
        Public Priorita As Integer
        Public NotaCliente As Boolean
        Public NotaProdotto As Boolean
        Public NotaOrdine As Boolean
        Public NotaRigaOrdine As Boolean
    End Structure
    ''' <summary>
    ''' Expects an enumerator over DataRows that the caller has already advanced with MoveNext, so
    ''' Current is a DataRow and columns are read by name through late binding. DESCRIZIONEPRODOTTO
    ''' feeds DescrizioneArticolo. If any column is missing, a numeric column holds DBNull, or a
    ''' note flag is not parseable, the error is logged and Nothing is returned. For a Structure,
    ''' Nothing means a default instance with zero keys, Nothing strings and False flags.
    ''' </summary>
    Private Function RiempiStrutturaRigaProspetto(ByVal RigheDati As System.Collections.IEnumerator) As FunzioniProspettoSpedizioni.RigaProspetto
        Try
            Dim RigaTrovata As New FunzioniProspettoSpedizioni.RigaProspetto
            RigaTrovata.Chiave = RigheDati.Current("CHIAVE")
            RigaTrovata.ChiaveOrdine = RigheDati.Current("CHIAVEORDINE")
            RigaTrovata.ChiaveRigaOrdine = RigheDati.Current("CHIAVERIGAORDINE")
            RigaTrovata.NumeroOrdine = RigheDati.Current("NUMEROORDINE")
            RigaTrovata.DataOrdine = RigheDati.Current("DATAORDINE")
            RigaTrovata.Elemento = RigheDati.Current("ELEMENTO")
            RigaTrovata.DescrizioneElemento = RigheDati.Current("DESCRIZIONEELEMENTO")
            RigaTrovata.DataConsegnaOrdine = RigheDati.Current("DATACONSEGNAORDINE")
            RigaTrovata.CodiceArticolo = RigheDati.Current("CODICEARTICOLO")
            RigaTrovata.DescrizioneArticolo = RigheDati.Current("DESCRIZIONEPRODOTTO")
            RigaTrovata.QuantitaOrdine = RigheDati.Current("QUANTITAORDINE")
            RigaTrovata.QuantitaSpedita = RigheDati.Current("QUANTITASPEDITA")
            RigaTrovata.QuantitaAllestita = RigheDati.Current("QUANTITAALLESTITA")
            RigaTrovata.Giacenza = RigheDati.Current("GIACENZA")
            RigaTrovata.DataConsegnaRichiestaForzata = RigheDati.Current("DATACONSEGNARICHIESTAFORZATA")
            RigaTrovata.DataEvasionePrevista = RigheDati.Current("DATAEVASIONEPREVISTA")
            RigaTrovata.DataConsegnaPrevista = RigheDati.Current("DATACONSEGNAPREVISTA")
            RigaTrovata.Priorita = RigheDati.Current("PRIORITA")

            ' The note columns hold text. Concatenating with "" turns DBNull into an empty string,
            ' so empty, blank or null values give False. Boolean.Parse accepts "true" and "false"
            ' in any case, which matches the 'true' and 'false' literals that InserisciNota and
            ' EliminaNota write. Any other text throws and sends the whole row to the Catch.
            If (RigheDati.Current("NOTACLIENTE") & "").trim <> "" Then
                RigaTrovata.NotaCliente = Boolean.Parse(RigheDati.Current("NOTACLIENTE") & "")
            Else
                RigaTrovata.NotaCliente = False
            End If

            If (RigheDati.Current("NOTAPRODOTTO") & "").trim <> "" Then
                RigaTrovata.NotaProdotto = Boolean.Parse(RigheDati.Current("NOTAPRODOTTO") & "")
            Else
                RigaTrovata.NotaProdotto = False
            End If

            If (RigheDati.Current("NOTAORDINE") & "").trim <> "" Then
                RigaTrovata.NotaOrdine = Boolean.Parse(RigheDati.Current("NOTAORDINE") & "")
            Else
                RigaTrovata.NotaOrdine = False
            End If

            If (RigheDati.Current("NOTARIGAORDINE") & "").trim <> "" Then
                RigaTrovata.NotaRigaOrdine = Boolean.Parse(RigheDati.Current("NOTARIGAORDINE") & "")
            Else
                RigaTrovata.NotaRigaOrdine = False
            End If

            If (RigheDati.Current("NOTARIGAORDINE") & "").trim <> "" Then
                RigaTrovata.NotaRigaOrdine = Boolean.Parse(RigheDati.Current("NOTARIGAORDINE") & "")
            Else
                RigaTrovata.NotaRigaOrdine = False
            End If

            Return RigaTrovata
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Opens a connection without a transaction for a single read. On failure the caller receives
    ''' the default structure, not a null reference.
    ''' </summary>
    Public Function RecuperaRigaProspetto(ByVal Chiave As Integer) As FunzioniProspettoSpedizioni.RigaProspetto
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim DBdataTran As OdbcTransaction = Nothing
            ' A Nothing transaction makes the three-argument overload build its command without
            ' enlisting it in a transaction.
            Dim Risultato As FunzioniProspettoSpedizioni.RigaProspetto = RecuperaRigaProspetto(DBdata, DBdataTran, Chiave)
            DBdata.Close()
            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            ' Reached after an exception thrown once Open succeeded; the success path has already
            ' closed the connection, so the state check avoids a second close.
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' For callers that already hold an open connection but no transaction; it forwards with
    ''' Nothing as the transaction.
    ''' </summary>
    Public Function RecuperaRigaProspetto(ByRef DBdata As OdbcConnection, ByVal Chiave As Integer) As FunzioniProspettoSpedizioni.RigaProspetto
        Try
            Return RecuperaRigaProspetto(DBdata, Nothing, Chiave)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Looks up one row by its CHIAVE, restricted to the current company. When no row matches, the
    ''' freshly created default structure is returned, and that value is identical to the one
    ''' returned on error.
    ''' </summary>
    Public Function RecuperaRigaProspetto(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer) As FunzioniProspettoSpedizioni.RigaProspetto
        Try
            Dim RigaProspetto As New FunzioniProspettoSpedizioni.RigaProspetto

            Dim StringaSql As String = "SELECT * FROM dt_prospe WHERE DITTA=? AND CHIAVE=" & Chiave
            Dim DBCommand As OdbcCommand = New OdbcCommand(StringaSql, DBdata)
            ' A command on a connection with a pending local transaction must be enlisted in that
            ' transaction for ADO.NET to execute it, so the command is rebuilt with the
            ' transaction whenever one is passed.
            If DBdataTran IsNot Nothing Then
                DBCommand = New OdbcCommand(StringaSql, DBdata, DBdataTran)
            End If
            ' ODBC binds ? placeholders by position and ignores the parameter name, so this single
            ' parameter fills the DITTA placeholder.
            DBCommand.Parameters.AddWithValue("DITTA", Login.Azienda)
            Dim DBDataAdapter As OdbcDataAdapter = New OdbcDataAdapter(DBCommand)
            Dim DBDataTable As DataTable = New DataTable()
            DBDataAdapter.Fill(DBDataTable)
            Dim RigheDati As System.Collections.IEnumerator = DBDataTable.Rows.GetEnumerator()
            ' If more than one row matched, each overwrites the previous one and the last row read
            ' is returned.
            While RigheDati.MoveNext
                RigaProspetto = RiempiStrutturaRigaProspetto(RigheDati)
            End While

            Return RigaProspetto
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Same connection handling as RecuperaRigaProspetto. The result is an ArrayList of
    ''' RigaProspetto values, or Nothing when opening or reading fails.
    ''' </summary>
    Public Function RecuperaRigheProspettoAllaDataConsegnaPromessa(ByVal Data As Integer) As System.Collections.ArrayList
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim DBDataTran As OdbcTransaction = Nothing
            Dim Righe As System.Collections.ArrayList = RecuperaRigheProspettoAllaDataConsegnaPromessa(DBData, DBDataTran, Data)
            DBData.Close()
            Return Righe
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
    ''' Forwards with no transaction, for callers that already hold an open connection.
    ''' </summary>
    Public Function RecuperaRigheProspettoAllaDataConsegnaPromessa(ByRef DBData As OdbcConnection, ByVal Data As Integer) As System.Collections.ArrayList
        Try
            Return RecuperaRigheProspettoAllaDataConsegnaPromessa(DBData, Nothing, Data)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Selects rows whose planned dispatch date or planned delivery date equals Data, so a row
    ''' matching on both dates still appears once. Unlike RecuperaRigaProspetto, the filter uses
    ''' only the two dates. An empty list means no match. Rows that fail conversion are added as
    ''' default structures rather than skipped.
    ''' </summary>
    Public Function RecuperaRigheProspettoAllaDataConsegnaPromessa(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Data As Integer) As System.Collections.ArrayList
        Try
            Dim Righe As New System.Collections.ArrayList

            Dim StringaSql As String = "SELECT * FROM dt_prospe WHERE DATAEVASIONEPREVISTA=" & Data & " OR DATACONSEGNAPREVISTA=" & Data
            Dim DBCommand As OdbcCommand = Nothing
            ' Same rule as the single-row lookup: enlist the command only when a transaction is
            ' supplied.
            If DBDataTran Is Nothing Then
                DBCommand = New OdbcCommand(StringaSql, DBData)
            Else
                DBCommand = New OdbcCommand(StringaSql, DBData, DBDataTran)
            End If
            Dim DBDataAdapter As OdbcDataAdapter = New OdbcDataAdapter(DBCommand)
            Dim DBDataTable As DataTable = New DataTable()
            DBDataAdapter.Fill(DBDataTable)
            Dim RigheDati As System.Collections.IEnumerator = DBDataTable.Rows.GetEnumerator()
            While RigheDati.MoveNext
                Righe.Add(RiempiStrutturaRigaProspetto(RigheDati))
            End While

            Return Righe
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    '0 cliente
    '1 prodotto
    '2 chiaveordine
    '3 chiaverigaordine
    Public Enum TipoRiferimentoNota
        ''' <summary>
        ''' Each value picks both the module that stores the note and the dt_prospe column whose
        ''' flag is set or cleared: Cliente matches ELEMENTO, Prodotto matches CODICEARTICOLO,
        ''' ChiaveOrdine matches CHIAVEORDINE, and ChiaveRigaOrdine matches CHIAVERIGAORDINE.
        ''' </summary>
        Cliente = 0
        Prodotto = 1
        ChiaveOrdine = 2
        ChiaveRigaOrdine = 3
    End Enum
    ''' <summary>
    ''' Wraps the transactional overload in its own connection and transaction. The inner overload
    ''' reports failure as False rather than throwing, so this wrapper commits in either case and
    ''' passes the flag on. The Catch covers only failures of Open, BeginTransaction or Commit, and
    ''' its Nothing becomes False for a Boolean result.
    ''' </summary>
    Public Function InserisciNota(ByVal TipoRiferimentoNota As FunzioniProspettoSpedizioni.TipoRiferimentoNota, ByVal Riferimento As String, ByVal ArgomentoNota As String, _
                                       ByVal DataScadenza As Integer, ByVal Nota As String) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBDataTran = DBdata.BeginTransaction

            Dim Ris As Boolean = Me.InserisciNota(DBdata, DBDataTran, TipoRiferimentoNota, Riferimento, ArgomentoNota, DataScadenza, Nota)

            DBDataTran.Commit()
            DBdata.Close()
            Return Ris
        Catch ex As Exception
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Stores the note through the module that owns the referenced entity, then marks every
    ''' matching dt_prospe row as having a note. Riferimento is an element code for Cliente, an
    ''' article code for Prodotto, and a numeric key in text form for the two order types. CInt
    ''' throws on non-numeric text, which ends in the Catch and returns False.
    ''' </summary>
    Public Function InserisciNota(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal TipoRiferimentoNota As FunzioniProspettoSpedizioni.TipoRiferimentoNota, ByVal Riferimento As String, ByVal ArgomentoNota As String, _
                                       ByVal DataScadenza As Integer, ByVal Nota As String) As Boolean
        Try
            Select Case TipoRiferimentoNota
                Case FunzioniProspettoSpedizioni.TipoRiferimentoNota.Cliente
                    Dim FunzioniElementi As New FunzioniElementi(Login)
                    ' The customer-note call returns an integer rather than a Boolean; any value
                    ' of zero or below is treated as a failed insert.
                    Dim Risultato As Integer = FunzioniElementi.InserisciNota(DBdata, DBdataTran, Riferimento, Nota, "", False, ArgomentoNota, DataScadenza, Nothing, FunzioniCommenti.TipoNota.Utente)
                    If Risultato <= 0 Then
                        ' Throwing skips the flag update below, so dt_prospe is marked only after
                        ' the note itself was stored.
                        Throw New Exception("er_InserisciNota")
                    End If
                Case FunzioniProspettoSpedizioni.TipoRiferimentoNota.Prodotto
                    Dim FunzioniProdotti As New FunzioniProdotti(Login)
                    Dim Ris As Boolean = FunzioniProdotti.InserisciNota(DBdata, DBdataTran, Riferimento, Nota, "", False, FunzioniProdotti.TipoNotaProdotto.Normale, ArgomentoNota, False, DataScadenza, Nothing)
                    If Ris = False Then
                        Throw New Exception("er_InserisciNota")
                    End If
                Case FunzioniProspettoSpedizioni.TipoRiferimentoNota.ChiaveOrdine
                    Dim FunzioniOrdiniVendita As New FunzioniOrdiniVendita(Login)
                    ' Order-header notes pass "FONDO" and a TipoNota.Utente type, with 0 and a row
                    ' of False switches for the remaining options of the called method.
                    Dim Risultato As Boolean = FunzioniOrdiniVendita.InserisciNotaTestataOrdineVendita(DBdata, DBdataTran, CInt(Riferimento), Nota, "FONDO", False, ArgomentoNota, DataScadenza, FunzioniCommenti.TipoNota.Utente, 0, False, False, False, False, False, False)
                    If Risultato = False Then
                        Throw New Exception("er_InserisciNota")
                    End If
                Case FunzioniProspettoSpedizioni.TipoRiferimentoNota.ChiaveRigaOrdine
                    Dim FunzioniOrdiniVendita As New FunzioniOrdiniVendita(Login)
                    Dim Risultato As Boolean = FunzioniOrdiniVendita.InserisciNotaRigaOrdine(DBdata, DBdataTran, CInt(Riferimento), 0, Nota, FunzioniCommenti.TipoNota.Utente, False, False, False, False, False, False)
                    If Risultato = False Then
                        Throw New Exception("er_InserisciNota")
                    End If
            End Select

            ' Once the note exists, the matching flag is set to the text 'true' on all rows
            ' sharing the reference. For example, a customer note on element code E flags every
            ' dt_prospe row whose ELEMENTO is E, across all its orders.
            Dim StringaSql As String = ""
            Select Case TipoRiferimentoNota
                Case FunzioniProspettoSpedizioni.TipoRiferimentoNota.Cliente
                    StringaSql = "UPDATE dt_prospe SET NOTACLIENTE='true' WHERE ELEMENTO=?"
                Case FunzioniProspettoSpedizioni.TipoRiferimentoNota.Prodotto
                    StringaSql = "UPDATE dt_prospe SET NOTAPRODOTTO='true' WHERE CODICEARTICOLO=?"
                Case FunzioniProspettoSpedizioni.TipoRiferimentoNota.ChiaveOrdine
                    StringaSql = "UPDATE dt_prospe SET NOTAORDINE='true' WHERE CHIAVEORDINE=?"
                Case FunzioniProspettoSpedizioni.TipoRiferimentoNota.ChiaveRigaOrdine
                    StringaSql = "UPDATE dt_prospe SET NOTARIGAORDINE='true' WHERE CHIAVERIGAORDINE=?"
            End Select
            ' The transaction may be Nothing here; the command then runs outside any transaction
            ' on the given connection.
            Dim DBCommand As OdbcCommand = New OdbcCommand(StringaSql, DBdata, DBdataTran)
            ' Concatenating with "" turns a Nothing reference into an empty string so the
            ' parameter always carries a string value.
            DBCommand.Parameters.AddWithValue("RIFERIMENTO", Riferimento & "")
            DBCommand.ExecuteNonQuery()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Same wrapper pattern as InserisciNota: a new connection and transaction, a commit after the
    ''' inner call, and the inner Boolean returned.
    ''' </summary>
    Public Function ModificaNota(ByVal TipoRiferimentoNota As FunzioniProspettoSpedizioni.TipoRiferimentoNota, ByVal Riferimento As String, ByVal ChiaveNota As Integer, ByVal ArgomentoNota As String, _
                                       ByVal DataScadenza As Integer, ByVal Nota As String) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBDataTran = DBdata.BeginTransaction

            Dim Ris As Boolean = Me.ModificaNota(DBdata, DBDataTran, TipoRiferimentoNota, Riferimento, ChiaveNota, ArgomentoNota, DataScadenza, Nota)

            DBDataTran.Commit()
            DBdata.Close()
            Return Ris
        Catch ex As Exception
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Edits an existing note identified by ChiaveNota in the owning module. Because a note still
    ''' exists afterwards, the dt_prospe flags are left as they are. Riferimento is passed on only
    ''' in the product case.
    ''' </summary>
    Public Function ModificaNota(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal TipoRiferimentoNota As FunzioniProspettoSpedizioni.TipoRiferimentoNota, ByVal Riferimento As String, ByVal ChiaveNota As Integer, ByVal ArgomentoNota As String, _
                                       ByVal DataScadenza As Integer, ByVal Nota As String) As Boolean
        Try
            Select Case TipoRiferimentoNota
                Case FunzioniProspettoSpedizioni.TipoRiferimentoNota.Cliente
                    Dim FunzioniElementi As New FunzioniElementi(Login)
                    Dim Ris As Boolean = FunzioniElementi.ModificaNota(DBdata, DBdataTran, ChiaveNota, Nota, "", False, ArgomentoNota, DataScadenza, Nothing)
                    If Ris = False Then
                        ' Failures of every branch raise the same "er_InserisciNota" text, so the
                        ' log does not distinguish an edit from an insert.
                        Throw New Exception("er_InserisciNota")
                    End If
                Case FunzioniProspettoSpedizioni.TipoRiferimentoNota.Prodotto
                    Dim FunzioniProdotti As New FunzioniProdotti(Login)
                    Dim Ris As Boolean = FunzioniProdotti.ModificaNota(DBdata, DBdataTran, ChiaveNota, Riferimento, Nota, "", False, FunzioniProdotti.TipoNotaProdotto.Normale, ArgomentoNota, False, DataScadenza, Nothing, Nothing)
                    If Ris = False Then
                        Throw New Exception("er_InserisciNota")
                    End If
                Case FunzioniProspettoSpedizioni.TipoRiferimentoNota.ChiaveOrdine
                    Dim FunzioniOrdiniVendita As New FunzioniOrdiniVendita(Login)
                    Dim Ris As Boolean = FunzioniOrdiniVendita.ModificaNotaTestataOrdineVendita(DBdata, DBdataTran, ChiaveNota, Nota, "FONDO", False, ArgomentoNota, DataScadenza, 0, False, False, False, False, False, False)
                    If Ris = False Then
                        Throw New Exception("er_InserisciNota")
                    End If
                Case FunzioniProspettoSpedizioni.TipoRiferimentoNota.ChiaveRigaOrdine
                    Dim FunzioniOrdiniVendita As New FunzioniOrdiniVendita(Login)
                    Dim Ris As Boolean = FunzioniOrdiniVendita.ModificaNotaRigaOrdine(DBdata, DBdataTran, ChiaveNota, Nota, False, False, False, False, False, False)
                    If Ris = False Then
                        Throw New Exception("er_InserisciNota")
                    End If
            End Select

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Same wrapper pattern as InserisciNota and ModificaNota.
    ''' </summary>
    Public Function EliminaNota(ByVal TipoRiferimentoNota As FunzioniProspettoSpedizioni.TipoRiferimentoNota, ByVal Riferimento As String, ByVal ChiaveNota As Integer) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBDataTran = DBdata.BeginTransaction

            Dim Ris As Boolean = Me.EliminaNota(DBdata, DBDataTran, TipoRiferimentoNota, Riferimento, ChiaveNota)

            DBDataTran.Commit()
            DBdata.Close()
            Return Ris
        Catch ex As Exception
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Deletes the note by ChiaveNota, then reloads the notes still attached to the same reference.
    ''' The dt_prospe flag is cleared only when none remain. This keeps the flag true while at least
    ''' one note is left, for example when one of two product notes is deleted.
    ''' </summary>
    Public Function EliminaNota(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal TipoRiferimentoNota As FunzioniProspettoSpedizioni.TipoRiferimentoNota, ByVal Riferimento As String, ByVal ChiaveNota As Integer) As Boolean
        Try
            Dim Note As ArrayList = Nothing
            Select Case TipoRiferimentoNota
                Case FunzioniProspettoSpedizioni.TipoRiferimentoNota.Cliente
                    Dim FunzioniElementi As New FunzioniElementi(Login)
                    Dim Ris As Boolean = FunzioniElementi.EliminaNota(DBData, DBDataTran, ChiaveNota, False)
                    If Ris = False Then
                        Throw New Exception("er_InserisciNota")
                    End If
                    ' Only the count of the returned list is used here. The customer case asks
                    ' only for the normal notes, so the flag is cleared when no normal note
                    ' remains for that element.
                    Note = FunzioniElementi.RecuperaNote(DBData, DBDataTran, Riferimento, FunzioniCommenti.NoteDaRecuperare.Normali, FunzioniCommenti.ModalitaRestituzioneNota.TextBox, Nothing)
                Case FunzioniProspettoSpedizioni.TipoRiferimentoNota.Prodotto
                    Dim FunzioniProdotti As New FunzioniProdotti(Login)
                    Dim Ris As Boolean = FunzioniProdotti.EliminaNota(DBData, DBDataTran, ChiaveNota, Riferimento, False)
                    If Ris = False Then
                        Throw New Exception("er_InserisciNota")
                    End If
                    Note = FunzioniProdotti.RecuperaNote(DBData, DBDataTran, Riferimento, FunzioniCommenti.ModalitaRestituzioneNota.TextBox)
                Case FunzioniProspettoSpedizioni.TipoRiferimentoNota.ChiaveOrdine
                    Dim FunzioniOrdiniVendita As New FunzioniOrdiniVendita(Login)
                    Dim Ris As Boolean = FunzioniOrdiniVendita.EliminaNotaTestataOrdineVendita(DBData, DBDataTran, ChiaveNota, False)
                    If Ris = False Then
                        Throw New Exception("er_InserisciNota")
                    End If
                    ' Order-header notes are reloaded with NoteDaRecuperare.Tutte, so any
                    ' remaining note of any kind keeps NOTAORDINE true.
                    Note = FunzioniOrdiniVendita.RecuperaNoteTestataOrdineVendita(DBData, DBDataTran, CInt(Riferimento), FunzioniCommenti.ModalitaRestituzioneNota.Html, FunzioniCommenti.NoteDaRecuperare.Tutte)
                Case FunzioniProspettoSpedizioni.TipoRiferimentoNota.ChiaveRigaOrdine
                    Dim FunzioniOrdiniVendita As New FunzioniOrdiniVendita(Login)
                    Dim Ris As Boolean = FunzioniOrdiniVendita.EliminaNotaRigaOrdine(DBData, DBDataTran, ChiaveNota, False)
                    If Ris = False Then
                        Throw New Exception("er_InserisciNota")
                    End If
                    Note = FunzioniOrdiniVendita.RecuperaNoteRigaOrdineVendita(DBData, DBDataTran, CInt(Riferimento), FunzioniCommenti.ModalitaRestituzioneNota.Html)
            End Select

            ' A Nothing list is treated like an empty one, so the flag is also cleared when the
            ' reload returns no list.
            If Note Is Nothing OrElse Note.Count = 0 Then
                Dim StringaSql As String = ""
                Select Case TipoRiferimentoNota
                    Case FunzioniProspettoSpedizioni.TipoRiferimentoNota.Cliente
                        StringaSql = "UPDATE dt_prospe SET NOTACLIENTE='false' WHERE ELEMENTO=?"
                    Case FunzioniProspettoSpedizioni.TipoRiferimentoNota.Prodotto
                        StringaSql = "UPDATE dt_prospe SET NOTAPRODOTTO='false' WHERE CODICEARTICOLO=?"
                    Case FunzioniProspettoSpedizioni.TipoRiferimentoNota.ChiaveOrdine
                        StringaSql = "UPDATE dt_prospe SET NOTAORDINE='false' WHERE CHIAVEORDINE=?"
                    Case FunzioniProspettoSpedizioni.TipoRiferimentoNota.ChiaveRigaOrdine
                        StringaSql = "UPDATE dt_prospe SET NOTARIGAORDINE='false' WHERE CHIAVERIGAORDINE=?"
                End Select
                Dim DBCommand As OdbcCommand = New OdbcCommand(StringaSql, DBData, DBDataTran)
                DBCommand.Parameters.AddWithValue("RIFERIMENTO", Riferimento & "")
                DBCommand.ExecuteNonQuery()

            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' ChiaveRiga is the dt_prospe CHIAVE. The method writes the forced requested delivery date on
    ''' that row and records the same value in dt_prospe_info, which holds one row per order line.
    ''' The info row is updated if it exists and created otherwise.
    ''' </summary>
    Public Function ModificaDataConsegnaRichiesta(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal ChiaveRiga As Integer, ByVal Data As Integer) As Boolean
        Try
            Dim StringaSql As String = "SELECT CHIAVERIGAORDINE FROM dt_prospe WHERE CHIAVE=" & ChiaveRiga
            Dim DBCommand As OdbcCommand = New OdbcCommand(StringaSql, DBData, DBDataTran)
            ' ExecuteScalar returns Nothing when no row matches, and converting Nothing to Integer
            ' gives 0. The later lookup and insert then use order-line key 0.
            Dim CHIAVERIGAORDINE As Integer = DBCommand.ExecuteScalar

            StringaSql = "UPDATE dt_prospe set DATACONSEGNARICHIESTAFORZATA=" & Data & " WHERE CHIAVE=" & ChiaveRiga
            DBCommand = New OdbcCommand(StringaSql, DBData, DBDataTran)
            DBCommand.ExecuteNonQuery()

            StringaSql = "SELECT CHIAVE FROM dt_prospe_info WHERE CHIAVERIGAORDINE=" & CHIAVERIGAORDINE
            DBCommand = New OdbcCommand(StringaSql, DBData, DBDataTran)
            Dim CHIAVE As Object = DBCommand.ExecuteScalar
            ' ExecuteScalar yields Nothing when no row matched and DBNull when the column is null;
            ' both mean there is no info row for this order line yet.
            If CHIAVE Is Nothing OrElse CHIAVE Is DBNull.Value Then
                ' The new key is the highest existing CHIAVE plus one, or 1 for an empty table.
                ' MAX over an empty table returns NULL, and DBNull concatenated with "" is an
                ' empty string. For example, a maximum of 41 gives 42.
                Dim CodiceDB As Integer = 1
                StringaSql = "SELECT MAX(CHIAVE) FROM dt_prospe_info"
                DBCommand = New OdbcCommand(StringaSql, DBData, DBDataTran)

                Dim MaxChiave As String = DBCommand.ExecuteScalar & ""
                If MaxChiave <> "" Then
                    CodiceDB = Integer.Parse(MaxChiave) + 1
                End If
                ' The new row sets only the forced requested date. The other two date columns
                ' start at 0, and the bookkeeping columns get 0 or empty strings. The only
                ' placeholder is DITTA, bound just below.
                StringaSql = "INSERT INTO dt_prospe_info(INUSE,USERINUSE,PRGINUSE,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,CHIAVERIGAORDINE,DATACONSEGNARICHIESTAFORZATA,DATAEVASIONEPREVISTA,DATACONSEGNAPREVISTA)"
                ' No space is needed before VALUES because the closing parenthesis of the column
                ' list already separates the tokens.
                StringaSql = StringaSql & "VALUES"
                StringaSql = StringaSql & "(0,'','','','',?,''," & _
                 CodiceDB & "," & CHIAVERIGAORDINE & "," & Data & ",0,0)"

                DBCommand = New OdbcCommand(StringaSql, DBData, DBDataTran)
                DBCommand.Parameters.AddWithValue("DITTA", Login.Azienda)
                DBCommand.ExecuteNonQuery()
            Else
                ' An existing info row has only this one column changed, so dates set earlier by
                ' the other Modifica methods are kept.
                StringaSql = "UPDATE dt_prospe_info SET DATACONSEGNARICHIESTAFORZATA=" & Data & " WHERE CHIAVE=" & CHIAVE
                DBCommand = New OdbcCommand(StringaSql, DBData, DBDataTran)
                DBCommand.ExecuteNonQuery()
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Same steps as ModificaDataConsegnaRichiesta, but for the planned dispatch date
    ''' (DATAEVASIONEPREVISTA) on both tables.
    ''' </summary>
    Public Function ModificaDataEvasionePrevista(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal ChiaveRiga As Integer, ByVal Data As Integer) As Boolean
        Try
            Dim StringaSql As String = "SELECT CHIAVERIGAORDINE FROM dt_prospe WHERE CHIAVE=" & ChiaveRiga
            Dim DBCommand As OdbcCommand = New OdbcCommand(StringaSql, DBData, DBDataTran)
            Dim CHIAVERIGAORDINE As Integer = DBCommand.ExecuteScalar

            StringaSql = "UPDATE dt_prospe set DATAEVASIONEPREVISTA=" & Data & " WHERE CHIAVE=" & ChiaveRiga
            DBCommand = New OdbcCommand(StringaSql, DBData, DBDataTran)
            DBCommand.ExecuteNonQuery()

            StringaSql = "SELECT CHIAVE FROM dt_prospe_info WHERE CHIAVERIGAORDINE=" & CHIAVERIGAORDINE
            DBCommand = New OdbcCommand(StringaSql, DBData, DBDataTran)
            Dim CHIAVE As Object = DBCommand.ExecuteScalar
            If CHIAVE Is Nothing OrElse CHIAVE Is DBNull.Value Then
                Dim CodiceDB As Integer = 1
                StringaSql = "SELECT MAX(CHIAVE) FROM dt_prospe_info"
                DBCommand = New OdbcCommand(StringaSql, DBData, DBDataTran)

                Dim MaxChiave As String = DBCommand.ExecuteScalar & ""
                If MaxChiave <> "" Then
                    CodiceDB = Integer.Parse(MaxChiave) + 1
                End If
                StringaSql = "INSERT INTO dt_prospe_info(INUSE,USERINUSE,PRGINUSE,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,CHIAVERIGAORDINE,DATACONSEGNARICHIESTAFORZATA,DATAEVASIONEPREVISTA,DATACONSEGNAPREVISTA)"
                StringaSql = StringaSql & "VALUES"
                StringaSql = StringaSql & "(0,'','','','',?,''," & _
                 CodiceDB & "," & CHIAVERIGAORDINE & ",0," & Data & ",0)"

                DBCommand = New OdbcCommand(StringaSql, DBData, DBDataTran)
                DBCommand.Parameters.AddWithValue("DITTA", Login.Azienda)
                DBCommand.ExecuteNonQuery()
            Else
                StringaSql = "UPDATE dt_prospe_info SET DATAEVASIONEPREVISTA=" & Data & " WHERE CHIAVE=" & CHIAVE
                DBCommand = New OdbcCommand(StringaSql, DBData, DBDataTran)
                DBCommand.ExecuteNonQuery()
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Same steps as ModificaDataConsegnaRichiesta, but for the planned delivery date
    ''' (DATACONSEGNAPREVISTA).
    ''' </summary>
    Public Function ModificaDataConsegnaPrevista(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal ChiaveRiga As Integer, ByVal Data As Integer) As Boolean
        Try
            Dim StringaSql As String = "SELECT CHIAVERIGAORDINE FROM dt_prospe WHERE CHIAVE=" & ChiaveRiga
            Dim DBCommand As OdbcCommand = New OdbcCommand(StringaSql, DBData, DBDataTran)
            Dim CHIAVERIGAORDINE As Integer = DBCommand.ExecuteScalar

            StringaSql = "UPDATE dt_prospe set DATACONSEGNAPREVISTA=" & Data & " WHERE CHIAVE=" & ChiaveRiga
            DBCommand = New OdbcCommand(StringaSql, DBData, DBDataTran)
            DBCommand.ExecuteNonQuery()

            StringaSql = "SELECT CHIAVE FROM dt_prospe_info WHERE CHIAVERIGAORDINE=" & CHIAVERIGAORDINE
            DBCommand = New OdbcCommand(StringaSql, DBData, DBDataTran)
            Dim CHIAVE As Object = DBCommand.ExecuteScalar
            If CHIAVE Is Nothing OrElse CHIAVE Is DBNull.Value Then
                Dim CodiceDB As Integer = 1
                StringaSql = "SELECT MAX(CHIAVE) FROM dt_prospe_info"
                DBCommand = New OdbcCommand(StringaSql, DBData, DBDataTran)

                Dim MaxChiave As String = DBCommand.ExecuteScalar & ""
                If MaxChiave <> "" Then
                    CodiceDB = Integer.Parse(MaxChiave) + 1
                End If
                StringaSql = "INSERT INTO dt_prospe_info(INUSE,USERINUSE,PRGINUSE,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,CHIAVERIGAORDINE,DATACONSEGNARICHIESTAFORZATA,DATAEVASIONEPREVISTA,DATACONSEGNAPREVISTA)"
                StringaSql = StringaSql & "VALUES"
                StringaSql = StringaSql & "(0,'','','','',?,''," & _
                 CodiceDB & "," & CHIAVERIGAORDINE & ",0,0," & Data & ")"

                DBCommand = New OdbcCommand(StringaSql, DBData, DBDataTran)
                DBCommand.Parameters.AddWithValue("DITTA", Login.Azienda)
                DBCommand.ExecuteNonQuery()
            Else
                StringaSql = "UPDATE dt_prospe_info SET DATACONSEGNAPREVISTA=" & Data & " WHERE CHIAVE=" & CHIAVE
                DBCommand = New OdbcCommand(StringaSql, DBData, DBDataTran)
                DBCommand.ExecuteNonQuery()
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Takes the order-line key directly, so no lookup through dt_prospe is needed. The update
    ''' reaches every dt_prospe row of that order line, and the info row is created or updated as in
    ''' the single-row methods.
    ''' </summary>
    Public Function ModificaDataEvasionePrevistaDaRigaOrdine(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal ChiaveRigaOrdine As Integer, ByVal Data As Integer) As Boolean
        Try
            Dim StringaSql As String


            StringaSql = "UPDATE dt_prospe set DATAEVASIONEPREVISTA=" & Data & " WHERE CHIAVERIGAORDINE=" & ChiaveRigaOrdine
            Dim DBCommand As OdbcCommand = New OdbcCommand(StringaSql, DBData, DBDataTran)
            DBCommand.ExecuteNonQuery()

            StringaSql = "SELECT CHIAVE FROM dt_prospe_info WHERE CHIAVERIGAORDINE=" & ChiaveRigaOrdine
            DBCommand = New OdbcCommand(StringaSql, DBData, DBDataTran)
            Dim CHIAVE As Object = DBCommand.ExecuteScalar
            If CHIAVE Is Nothing OrElse CHIAVE Is DBNull.Value Then
                Dim CodiceDB As Integer = 1
                StringaSql = "SELECT MAX(CHIAVE) FROM dt_prospe_info"
                DBCommand = New OdbcCommand(StringaSql, DBData, DBDataTran)

                Dim MaxChiave As String = DBCommand.ExecuteScalar & ""
                If MaxChiave <> "" Then
                    CodiceDB = Integer.Parse(MaxChiave) + 1
                End If
                StringaSql = "INSERT INTO dt_prospe_info(INUSE,USERINUSE,PRGINUSE,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,CHIAVERIGAORDINE,DATACONSEGNARICHIESTAFORZATA,DATAEVASIONEPREVISTA,DATACONSEGNAPREVISTA)"
                StringaSql = StringaSql & "VALUES"
                StringaSql = StringaSql & "(0,'','','','',?,''," & _
                 CodiceDB & "," & ChiaveRigaOrdine & ",0," & Data & ",0)"

                DBCommand = New OdbcCommand(StringaSql, DBData, DBDataTran)
                DBCommand.Parameters.AddWithValue("DITTA", Login.Azienda)
                DBCommand.ExecuteNonQuery()
            Else
                StringaSql = "UPDATE dt_prospe_info SET DATAEVASIONEPREVISTA=" & Data & " WHERE CHIAVE=" & CHIAVE
                DBCommand = New OdbcCommand(StringaSql, DBData, DBDataTran)
                DBCommand.ExecuteNonQuery()
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Delivery-date counterpart of ModificaDataEvasionePrevistaDaRigaOrdine, with the same update
    ''' and create-or-update logic.
    ''' </summary>
    Public Function ModificaDataConsegnaPrevistaDaRigaOrdine(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal ChiaveRigaOrdine As Integer, ByVal Data As Integer) As Boolean
        Try
            Dim StringaSql As String

            StringaSql = "UPDATE dt_prospe set DATACONSEGNAPREVISTA=" & Data & " WHERE CHIAVERIGAORDINE=" & ChiaveRigaOrdine
            Dim DBCommand As OdbcCommand = New OdbcCommand(StringaSql, DBData, DBDataTran)
            DBCommand.ExecuteNonQuery()

            StringaSql = "SELECT CHIAVE FROM dt_prospe_info WHERE CHIAVERIGAORDINE=" & ChiaveRigaOrdine
            DBCommand = New OdbcCommand(StringaSql, DBData, DBDataTran)
            Dim CHIAVE As Object = DBCommand.ExecuteScalar
            If CHIAVE Is Nothing OrElse CHIAVE Is DBNull.Value Then
                Dim CodiceDB As Integer = 1
                StringaSql = "SELECT MAX(CHIAVE) FROM dt_prospe_info"
                DBCommand = New OdbcCommand(StringaSql, DBData, DBDataTran)

                Dim MaxChiave As String = DBCommand.ExecuteScalar & ""
                If MaxChiave <> "" Then
                    CodiceDB = Integer.Parse(MaxChiave) + 1
                End If
                StringaSql = "INSERT INTO dt_prospe_info(INUSE,USERINUSE,PRGINUSE,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,CHIAVERIGAORDINE,DATACONSEGNARICHIESTAFORZATA,DATAEVASIONEPREVISTA,DATACONSEGNAPREVISTA)"
                StringaSql = StringaSql & "VALUES"
                StringaSql = StringaSql & "(0,'','','','',?,''," & _
                 CodiceDB & "," & ChiaveRigaOrdine & ",0,0," & Data & ")"

                DBCommand = New OdbcCommand(StringaSql, DBData, DBDataTran)
                DBCommand.Parameters.AddWithValue("DITTA", Login.Azienda)
                DBCommand.ExecuteNonQuery()
            Else
                StringaSql = "UPDATE dt_prospe_info SET DATACONSEGNAPREVISTA=" & Data & " WHERE CHIAVE=" & CHIAVE
                DBCommand = New OdbcCommand(StringaSql, DBData, DBDataTran)
                DBCommand.ExecuteNonQuery()
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Sets the planned delivery date on every dt_prospe row of one article, then creates or
    ''' updates the dt_prospe_info row for each order line those rows belong to.
    ''' </summary>
    Public Function ModificaDataConsegnaPrevistaDaProdotto(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Prodotto As String, ByVal Data As Integer) As Boolean
        Try
            Dim StringaSql As String

            StringaSql = "UPDATE dt_prospe set DATACONSEGNAPREVISTA=" & Data & " WHERE CODICEARTICOLO=?"
            Dim DBCommand As OdbcCommand = New OdbcCommand(StringaSql, DBData, DBDataTran)
            DBCommand.Parameters.AddWithValue("CODICEARTICOLO", Prodotto & "")
            DBCommand.ExecuteNonQuery()

            ' The order lines are read after the update, inside the same transaction. The list
            ' comes from dt_prospe, so it includes every row with this article code.
            StringaSql = "SELECT CHIAVERIGAORDINE FROM dt_prospe WHERE CODICEARTICOLO=?"
            DBCommand = New OdbcCommand(StringaSql, DBData, DBDataTran)
            DBCommand.Parameters.AddWithValue("CODICEARTICOLO", Prodotto & "")
            Dim DBDataAdapter As OdbcDataAdapter = New OdbcDataAdapter(DBCommand)
            Dim DBDataTable As DataTable = New DataTable()
            DBDataAdapter.Fill(DBDataTable)
            Dim RigheDati As System.Collections.IEnumerator = DBDataTable.Rows.GetEnumerator()
            While RigheDati.MoveNext

                ' When two dt_prospe rows share an order line, the second pass finds the info row
                ' inserted by the first and updates it instead of inserting again.
                StringaSql = "SELECT CHIAVE FROM dt_prospe_info WHERE CHIAVERIGAORDINE=" & RigheDati.Current("CHIAVERIGAORDINE")
                DBCommand = New OdbcCommand(StringaSql, DBData, DBDataTran)
                Dim CHIAVE As Object = DBCommand.ExecuteScalar
                If CHIAVE Is Nothing OrElse CHIAVE Is DBNull.Value Then
                    Dim CodiceDB As Integer = 1
                    ' MAX is recomputed on each pass inside the transaction, so it sees rows
                    ' inserted by earlier passes. For example, with a maximum of 10, three new
                    ' order lines receive keys 11, 12 and 13.
                    StringaSql = "SELECT MAX(CHIAVE) FROM dt_prospe_info"
                    DBCommand = New OdbcCommand(StringaSql, DBData, DBDataTran)

                    Dim MaxChiave As String = DBCommand.ExecuteScalar & ""
                    If MaxChiave <> "" Then
                        CodiceDB = Integer.Parse(MaxChiave) + 1
                    End If
                    StringaSql = "INSERT INTO dt_prospe_info(INUSE,USERINUSE,PRGINUSE,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,CHIAVERIGAORDINE,DATACONSEGNARICHIESTAFORZATA,DATAEVASIONEPREVISTA,DATACONSEGNAPREVISTA)"
                    StringaSql = StringaSql & "VALUES"
                    StringaSql = StringaSql & "(0,'','','','',?,''," & _
                     CodiceDB & "," & RigheDati.Current("CHIAVERIGAORDINE") & ",0,0," & Data & ")"

                    DBCommand = New OdbcCommand(StringaSql, DBData, DBDataTran)
                    DBCommand.Parameters.AddWithValue("DITTA", Login.Azienda)
                    DBCommand.ExecuteNonQuery()
                Else
                    StringaSql = "UPDATE dt_prospe_info SET DATACONSEGNAPREVISTA=" & Data & " WHERE CHIAVE=" & CHIAVE
                    DBCommand = New OdbcCommand(StringaSql, DBData, DBDataTran)
                    DBCommand.ExecuteNonQuery()
                End If
            End While
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds the picking list in its own transaction. A False from the inner overload is turned
    ''' into an exception so the rollback discards the partial list. Errors are not logged here,
    ''' because the inner overload has already logged its own.
    ''' </summary>
    Public Function CreaListaPrelievoInTransito(ByVal DataTermineControllo As Integer, ByVal HashMaxFatturato As Hashtable, ByVal Magazziniere As String) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            If Me.CreaListaPrelievoInTransito(DBData, DBDataTran, DataTermineControllo, HashMaxFatturato, Magazziniere) = False Then Throw New Exception("er_CreaListaPrelievoInTransito")

            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Rebuilds the session's rows in tm_prospe_liprel from dt_prospe rows with stock whose forced
    ''' requested date is at most DataTermineControllo. Rows are taken in priority order, stock per
    ''' article is shared out, and the discounted value of each row is added to a running total per
    ''' CAUSALE. HashMaxFatturato maps each CAUSALE to its maximum amount. INCLUSIONE marks each
    ''' written row; a final pass sets it to 'false' for the orders that first exceeded a limit.
    ''' </summary>
    Public Function CreaListaPrelievoInTransito(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal DataTermineControllo As Integer, ByVal HashMaxFatturato As Hashtable, ByVal Magazziniere As String) As Boolean
        Try
            Dim FunzioniOrdiniVendita As New FunzioniOrdiniVendita(Login)

            ' HashMaxDispCliente maps an article code to its remaining stock. HashCausale maps a
            ' CAUSALE to the value already counted. HashCliente marks each CAUSALE whose limit has
            ' been exceeded. HashOrdiniDaExcludereCliente holds the first order that exceeded the
            ' limit for each CAUSALE. OrdiniDaInserire lists the session's forced orders.
            Dim HashMaxDispCliente As New Hashtable
            Dim OrdiniDaInserire As New StringCollection
            Dim HashCliente As New Hashtable
            Dim HashCausale As New Hashtable
            Dim HashOrdiniDaExcludereCliente As New Hashtable


            '---- Recupero gli id degli ordini già inseriti, quelli devono essere INCLUSI nel risultato 
            '---- Il controllo di fido viene fatto però lo stesso, così il magazziniere può capire dove è
            '--- forzata la lista con gli ordini già inseriti
            Dim StringaSql As String = "DELETE FROM tm_prospe_liprel WHERE SESSIONID=?"
            ' The list is always rebuilt from scratch for the session, so rows from a previous
            ' build never mix with the new ones.
            Dim DBCommand As OdbcCommand = New OdbcCommand(StringaSql, DBdata, DBdataTran)
            DBCommand.Parameters.AddWithValue("SESSIONID", Login.SessionID)
            DBCommand.ExecuteNonQuery()

            ' DISTINCT reads each forced order once, even if IncludiOrdine stored it more than
            ' once.
            StringaSql = "SELECT DISTINCT CHIAVEORDINE FROM tm_prospe_inclu WHERE SESSIONID=?"
            DBCommand = New OdbcCommand(StringaSql, DBdata, DBdataTran)
            DBCommand.Parameters.AddWithValue("SESSIONID", Login.SessionID)
            Dim DBDataAdapter As OdbcDataAdapter = New OdbcDataAdapter(DBCommand)
            Dim DBDataTable As DataTable = New DataTable()
            DBDataAdapter.Fill(DBDataTable)

            Dim datareader As IDataReader = DBDataTable.CreateDataReader
            While datareader.Read
                OrdiniDaInserire.Add(datareader("CHIAVEORDINE"))
            End While
            datareader.Close()

            '---- Recupero tutti i prodotti con le quantià a giacenza, 
            '---- Il controllo è in base a quali ordini già inseriti (quindi rimasti dall'elaborazione precedente)
            '---- poi confronta con le giacenze e termina
            StringaSql = "SELECT DISTINCT CODICEARTICOLO,GIACENZA FROM dt_prospe WHERE DATACONSEGNARICHIESTAFORZATA<=" & DataTermineControllo & " AND GIACENZA>0"
            DBCommand = New OdbcCommand(StringaSql, DBdata, DBdataTran)
            DBDataAdapter = New OdbcDataAdapter(DBCommand)
            DBDataTable = New DataTable()
            DBDataAdapter.Fill(DBDataTable)

            datareader = DBDataTable.CreateDataReader
            While datareader.Read
                HashMaxDispCliente.Add(datareader("CODICEARTICOLO"), datareader("GIACENZA"))
            End While
            datareader.Close()

            '--- eseguo il controllo dei mancanti togliendo della giacenza totale disponibile i clienti su cui è stato
            '--- sforato il credito massimo e gli ordini in quell'elemento che eccedono il credito massimo
            Dim GiàInseriti As New StringCollection
            ' The outer loop visits order lines from highest to lowest PRIORITA, then from the
            ' earliest forced date. The first unprocessed line of an element pulls in all of that
            ' element's lines, so one element's orders are handled together at the position of its
            ' highest-ranked line.
            StringaSql = "SELECT DISTINCT ELEMENTO,CHIAVERIGAORDINE FROM dt_prospe WHERE DATACONSEGNARICHIESTAFORZATA<=" & DataTermineControllo & " AND GIACENZA>0 ORDER BY PRIORITA DESC,DATACONSEGNARICHIESTAFORZATA"
            DBCommand = New OdbcCommand(StringaSql, DBdata, DBdataTran)
            DBDataAdapter = New OdbcDataAdapter(DBCommand)
            DBDataTable = New DataTable()
            DBDataAdapter.Fill(DBDataTable)

            datareader = DBDataTable.CreateDataReader
            Dim indice As Integer = 1
            While datareader.Read
                ' GiàInseriti is a StringCollection, so keys are compared in their string form.
                ' Each order line is processed at most once across all three nested loops.
                If GiàInseriti.Contains(datareader("CHIAVERIGAORDINE")) = False Then

                    ' Uses the same date and stock filter as the outer query, narrowed to one
                    ' element and returned in the same priority order.
                    StringaSql = "SELECT DISTINCT CHIAVEORDINE,CHIAVERIGAORDINE FROM dt_prospe WHERE DATACONSEGNARICHIESTAFORZATA<=" & DataTermineControllo & " AND GIACENZA>0  AND ELEMENTO=? ORDER BY PRIORITA DESC,DATACONSEGNARICHIESTAFORZATA"
                    DBCommand = New OdbcCommand(StringaSql, DBdata, DBdataTran)
                    DBCommand.Parameters.AddWithValue("ELEMENTO", datareader("ELEMENTO") & "")
                    DBDataAdapter = New OdbcDataAdapter(DBCommand)
                    DBDataTable = New DataTable()
                    DBDataAdapter.Fill(DBDataTable)

                    Dim datareaderElemento As IDataReader = DBDataTable.CreateDataReader
                    While datareaderElemento.Read
                        If GiàInseriti.Contains(datareaderElemento("CHIAVERIGAORDINE")) = False Then

                            Dim EsistonoOrdini As Boolean = False

                            '--- recupero il magazziniere legato all'ordine
                            StringaSql = "SELECT MAGAZZINIERE FROM dt_maga_list_lmagord WHERE CHIAVEORDINE=" & datareaderElemento("CHIAVEORDINE") & ""
                            DBCommand = New OdbcCommand(StringaSql, DBdata, DBdataTran)
                            ' An order with no link row yields an empty string, so when
                            ' Magazziniere is empty every unlinked order counts as belonging to
                            ' this warehouseman.
                            Dim Mag As Object = DBCommand.ExecuteScalar & ""
                            If Mag = Magazziniere Then
                                EsistonoOrdini = True
                            End If

                            '------- recupero tutte le righe relative a quel ordine partendo dalle righe che sforano di più il credito
                            StringaSql = "SELECT * FROM dt_prospe WHERE DATACONSEGNARICHIESTAFORZATA<=" & DataTermineControllo & " AND GIACENZA>0  AND ELEMENTO=? AND CHIAVEORDINE=" & datareaderElemento("CHIAVEORDINE") & " ORDER BY PRIORITA DESC,DATACONSEGNARICHIESTAFORZATA"
                            DBCommand = New OdbcCommand(StringaSql, DBdata, DBdataTran)
                            DBCommand.Parameters.AddWithValue("ELEMENTO", datareader("ELEMENTO") & "")
                            DBDataAdapter = New OdbcDataAdapter(DBCommand)
                            DBDataTable = New DataTable()
                            DBDataAdapter.Fill(DBDataTable)
                            Dim datareaderOrdine As IDataReader = DBDataTable.CreateDataReader
                            While datareaderOrdine.Read
                                If GiàInseriti.Contains(datareaderOrdine("CHIAVERIGAORDINE")) = False Then

                                    Dim QuantitàDaEvadere As Decimal = 0
                                    ' The article is always in the map because this query uses the
                                    ' same filter as the one that built it. The quantity to ship
                                    ' is the smaller of the ordered quantity and the remaining
                                    ' stock. Example: with stock 10 and lines of 6 and 7, the
                                    ' first gets 6 and stock drops to 4, the second gets 4 and
                                    ' stock drops to 0, and a third line gets 0.
                                    Dim GiacenzaTotaleCliente As Decimal = HashMaxDispCliente.Item(datareaderOrdine("CODICEARTICOLO"))
                                    If GiacenzaTotaleCliente > datareaderOrdine("QUANTITAORDINE") Then
                                        QuantitàDaEvadere = datareaderOrdine("QUANTITAORDINE")
                                    Else
                                        QuantitàDaEvadere = GiacenzaTotaleCliente
                                    End If

                                    ' A line with nothing left to ship writes no row and does not
                                    ' advance indice, but it is still added to GiàInseriti below.
                                    If QuantitàDaEvadere > 0 Then

                                        'Prezzo unitario e totale 
                                        Dim ImportoUnitarioScontato As Decimal = FunzioniOrdiniVendita.CalcolaPrezzoScontatoRigaOrdine(DBdata, DBdataTran, datareaderOrdine("CHIAVERIGAORDINE"))
                                        Dim TotaleScontato As Decimal = QuantitàDaEvadere * ImportoUnitarioScontato

                                        'Verifico che lo sfornamento del ogni cliente non sia stato superato in caso positivo inserisco
                                        'il cliente che non deve essere incluso
                                        If HashCliente.ContainsKey(datareaderOrdine("CAUSALE")) = False OrElse Not HashCliente.Item(datareaderOrdine("CAUSALE")) Then
                                            Dim TotaleInseritoInLista As Decimal = 0
                                            If HashCausale.ContainsKey(datareaderOrdine("CAUSALE")) Then
                                                TotaleInseritoInLista = HashCausale.Item(datareaderOrdine("CAUSALE"))
                                            End If

                                            ' A missing or non-positive limit means no limit.
                                            ' Example: a limit of 1000, 800 already counted and a
                                            ' row worth 300 give 1100, which is over 1000. The
                                            ' CAUSALE is then flagged, and this row's order
                                            ' becomes the one to exclude at the end.
                                            If HashMaxFatturato.ContainsKey(datareaderOrdine("CAUSALE")) AndAlso HashMaxFatturato(datareaderOrdine("CAUSALE")) > 0 AndAlso (TotaleInseritoInLista + TotaleScontato) > HashMaxFatturato(datareaderOrdine("CAUSALE")) Then
                                                If Not HashOrdiniDaExcludereCliente.ContainsKey(datareaderOrdine("CAUSALE")) Then
                                                    HashOrdiniDaExcludereCliente.Add(datareaderOrdine("CAUSALE"), datareaderOrdine("CHIAVEORDINE"))
                                                End If
                                                If Not HashCliente.ContainsKey(datareaderOrdine("CAUSALE")) Then
                                                    HashCliente.Add(datareaderOrdine("CAUSALE"), True)
                                                End If
                                            End If
                                        End If

                                        Dim DataConsegnaOrdine As Integer = datareaderOrdine("DATACONSEGNAORDINE")
                                        ' A non-zero forced date replaces the order's delivery
                                        ' date only when it is earlier, so the picking-list row
                                        ' carries the earlier of the two.
                                        If datareaderOrdine("DATACONSEGNARICHIESTAFORZATA") <> 0 AndAlso datareaderOrdine("DATACONSEGNARICHIESTAFORZATA") < DataConsegnaOrdine Then
                                            DataConsegnaOrdine = datareaderOrdine("DATACONSEGNARICHIESTAFORZATA")
                                        End If


                                        ' PROGRESSIVO takes indice, which starts at 1 and grows
                                        ' only when a row is written, so rows in a session are
                                        ' numbered consecutively in processing order.
                                        StringaSql = "INSERT INTO tm_prospe_liprel(STATO,DITTA,INUSE,USERINUSE,PRGINUSE,"
                                        StringaSql = StringaSql & "SESSIONID,PROGRESSIVO,ELEMENTO,DESCRIZIONEELEMENTO,ARTICOLO,DESCRIZIONEARTICOLO,CHIAVEORDINE,CHIAVERIGAORDINE,NUMEROORDINE,DATAORDINE,DATASCADENZA,QUANTITA,VALORE,CAUSALE,INCLUSIONE,CHIAVERIGAPROSPETTO) VALUES "
                                        StringaSql = StringaSql & "('',?,0,'','',"
                                        StringaSql = StringaSql & "?," & indice & ",?,?,?,?," & datareaderOrdine("CHIAVEORDINE") & "," & datareaderOrdine("CHIAVERIGAORDINE") & "," & datareaderOrdine("NUMEROORDINE") & "," & datareaderOrdine("DATAORDINE") & "," & DataConsegnaOrdine & ","

                                        ' Rounded to 6 decimals and written with a dot as the
                                        ' decimal separator, so a culture that formats 2.5 as
                                        ' "2,5" still produces a valid SQL numeric literal.
                                        StringaSql = StringaSql & Math.Round(QuantitàDaEvadere, 6).ToString.Replace(",", ".") & ","
                                        StringaSql = StringaSql & Math.Round(TotaleScontato, 6).ToString.Replace(",", ".") & ","
                                        StringaSql = StringaSql & "?,"
                                        ' INCLUSIONE is 'true' when the order was forced for the
                                        ' session, its CAUSALE is over the limit (including the
                                        ' row that caused the overrun), or the order is linked to
                                        ' the given warehouseman.
                                        If OrdiniDaInserire.Contains(datareaderOrdine("CHIAVEORDINE")) OrElse HashCliente.ContainsKey(datareaderOrdine("CAUSALE")) OrElse EsistonoOrdini Then
                                            StringaSql = StringaSql & "'true',"
                                        Else
                                            StringaSql = StringaSql & "'false',"
                                        End If

                                        StringaSql = StringaSql & datareaderOrdine("CHIAVE") & ")"
                                        DBCommand = New OdbcCommand(StringaSql, DBdata, DBdataTran)
                                        ' The parameters are positional and must be added in the
                                        ' order of the placeholders: DITTA, SESSIONID, ELEMENTO,
                                        ' the element description, the article, the article
                                        ' description, then CAUSALE.
                                        DBCommand.Parameters.AddWithValue("DITTA", Login.Azienda)
                                        DBCommand.Parameters.AddWithValue("SESSIONID", Login.SessionID)
                                        DBCommand.Parameters.AddWithValue("ELEMENTO", datareaderOrdine("ELEMENTO") & "")
                                        DBCommand.Parameters.AddWithValue("DESCRIZIONEELEMENTO", Utility.ValidateString(datareaderOrdine("DESCRIZIONEELEMENTO"), TelnoVan.TelnoVan.MatchType.NumericAlpha) & "")
                                        DBCommand.Parameters.AddWithValue("ARTICOLO", datareaderOrdine("CODICEARTICOLO") & "")
                                        DBCommand.Parameters.AddWithValue("DESCRIZIONEARTICOLO", Utility.ValidateString(datareaderOrdine("DESCRIZIONEPRODOTTO"), TelnoVan.TelnoVan.MatchType.NumericAlpha) & "")
                                        DBCommand.Parameters.AddWithValue("CAUSALE", datareaderOrdine("CAUSALE") & "")
                                        ' An insert that affects no row aborts the whole build
                                        ' through the Catch, and the wrapper then rolls it back.
                                        If DBCommand.ExecuteNonQuery <= 0 Then
                                            Throw New Exception("er_intemp_prospettospedizioni_listaprelievo")
                                        End If

                                        '--- aggiorno la  giacenza
                                        If OrdiniDaInserire.Contains(datareaderOrdine("CHIAVEORDINE")) = False AndAlso HashCliente.ContainsKey(datareaderOrdine("CAUSALE")) = False AndAlso EsistonoOrdini = False Then
                                            HashMaxDispCliente.Item(datareaderOrdine("CODICEARTICOLO")) = GiacenzaTotaleCliente - QuantitàDaEvadere

                                            If HashCausale.ContainsKey(datareaderOrdine("CAUSALE")) Then
                                                HashCausale.Item(datareaderOrdine("CAUSALE")) = HashCausale.Item(datareaderOrdine("CAUSALE")) + TotaleScontato
                                            Else
                                                HashCausale.Add(datareaderOrdine("CAUSALE"), TotaleScontato)
                                            End If

                                        End If

                                        indice = indice + 1
                                    End If

                                    '--- aggiungo l'ordine tra quelli gia proccessati
                                    GiàInseriti.Add(datareaderOrdine("CHIAVERIGAORDINE"))
                                End If
                            End While
                            datareaderOrdine.Close()
                        End If
                    End While
                    datareaderElemento.Close()
                End If
            End While
            datareader.Close()


            '----------- ESCLUDO TUTTI GLI ORDINI DEI CLIENTI SUI QUALI SI è CHIESTA L'ESCLUSIONE
            Dim datareaderEnum As IEnumerator = HashOrdiniDaExcludereCliente.GetEnumerator
            While datareaderEnum.MoveNext

                StringaSql = "UPDATE tm_prospe_liprel SET INCLUSIONE='false' WHERE SESSIONID=? AND CHIAVEORDINE=" & datareaderEnum.Current.value
                DBCommand = New OdbcCommand(StringaSql, DBdata, DBdataTran)
                DBCommand.Parameters.AddWithValue("SESSIONID", Login.SessionID)
                DBCommand.ExecuteNonQuery()
            End While

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same wrapper pattern as CreaListaPrelievoInTransito: an inner False becomes an exception and
    ''' the transaction is rolled back.
    ''' </summary>
    Public Function EscludiOrdine(ByVal ChiaveOrdine As Integer) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            If Me.EscludiOrdine(DBData, DBDataTran, ChiaveOrdine) = False Then Throw New Exception("er_EscludiOrdine")

            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Removes the order from the session's forced list, so the next CreaListaPrelievoInTransito no
    ''' longer includes it. Its rows already in the current picking list are switched to 'false' at
    ''' once.
    ''' </summary>
    Public Function EscludiOrdine(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal ChiaveOrdine As Integer) As Boolean
        Try
            Dim StringaSql As String = "DELETE FROM tm_prospe_inclu WHERE SESSIONID=? AND CHIAVEORDINE=" & ChiaveOrdine
            Dim DBCommand As OdbcCommand = New OdbcCommand(StringaSql, DBData, DBDataTran)
            DBCommand.Parameters.AddWithValue("SESSIONID", Login.SessionID)
            DBCommand.ExecuteNonQuery()

            StringaSql = "UPDATE tm_prospe_liprel SET INCLUSIONE='false' WHERE SESSIONID=? AND CHIAVEORDINE=" & ChiaveOrdine
            DBCommand = New OdbcCommand(StringaSql, DBData, DBDataTran)
            DBCommand.Parameters.AddWithValue("SESSIONID", Login.SessionID)
            DBCommand.ExecuteNonQuery()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Same wrapper pattern as EscludiOrdine.
    ''' </summary>
    Public Function IncludiOrdine(ByVal ChiaveOrdine As Integer) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            If Me.IncludiOrdine(DBData, DBDataTran, ChiaveOrdine) = False Then Throw New Exception("er_IncludiOrdine")

            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Adds the order to the session's forced list and switches its current picking-list rows to
    ''' 'true'. No existence check is made, so repeated calls add repeated rows;
    ''' CreaListaPrelievoInTransito reads them with DISTINCT.
    ''' </summary>
    Public Function IncludiOrdine(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal ChiaveOrdine As Integer) As Boolean
        Try
            Dim StringaSql As String = "INSERT INTO tm_prospe_inclu (STATO,DITTA,INUSE,USERINUSE,PRGINUSE,SESSIONID,CHIAVEORDINE) VALUES ('',?,0,'','',?," & ChiaveOrdine & ") "

            Dim DBCommand As OdbcCommand = New OdbcCommand(StringaSql, DBData, DBDataTran)
            DBCommand.Parameters.AddWithValue("DITTA", Login.Azienda)
            DBCommand.Parameters.AddWithValue("SESSIONID", Login.SessionID)
            DBCommand.ExecuteNonQuery()

            StringaSql = "UPDATE tm_prospe_liprel SET INCLUSIONE='true' WHERE SESSIONID=? AND CHIAVEORDINE=" & ChiaveOrdine
            DBCommand = New OdbcCommand(StringaSql, DBData, DBDataTran)
            DBCommand.Parameters.AddWithValue("SESSIONID", Login.SessionID)
            DBCommand.ExecuteNonQuery()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Returns the warehouseman linked to an order, or an empty string when there is no link or the
    ''' query fails. Concatenating with "" turns both Nothing and DBNull into an empty string.
    ''' </summary>
    Private Function RecuperaMagazziniereLegatoAOrdine(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal ChiaveOrdine As Integer) As String
        Try
            Dim StringaSql As String = "SELECT MAGAZZINIERE FROM dt_maga_list_lmagord WHERE CHIAVEORDINE=" & ChiaveOrdine
            Dim DBCommand As OdbcCommand = New OdbcCommand(StringaSql, DBData, DBDataTran)
            Dim Rit As String = DBCommand.ExecuteScalar & ""
            Return Rit
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Links an order to a warehouseman with the current date written as a yyyyMMdd number. The
    ''' user and program come from Login. The four ? placeholders are bound in order: user, program,
    ''' company, warehouseman.
    ''' </summary>
    Private Function InserisciMagazziniereLegatoAOrdine(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal ChiaveOrdine As Integer, ByVal Magazziniere As String) As Boolean
        Try
            Dim StringaSql As String = "INSERT INTO dt_maga_list_lmagord (INUSE,USERINUSE,PRGINUSE,PWUTENTE,PWPROGRAMMA,DITTA,STATO,"
            StringaSql = StringaSql & "CHIAVEORDINE,MAGAZZINIERE,DATA) VALUES (0,'','',?,?,?,''," & ChiaveOrdine & ",?," & Date.Now.ToString("yyyyMMdd") & ")"

            Dim DBCommand As OdbcCommand = New OdbcCommand(StringaSql, DBData, DBDataTran)
            DBCommand.Parameters.AddWithValue("PWUTENTE", Login.Utente)
            DBCommand.Parameters.AddWithValue("PWPROGRAMMA", Login.ApplicazioneDelTab)
            DBCommand.Parameters.AddWithValue("DITTA", Login.Azienda)
            DBCommand.Parameters.AddWithValue("MAGAZZINIERE", Magazziniere & "")
            ' Any non-negative affected-row count, including 0, is reported as success; only an
            ' exception leads to False.
            If DBCommand.ExecuteNonQuery >= 0 Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

End Class
