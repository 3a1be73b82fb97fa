' Maps recall-list headers and rows from the `dt_listerich` and `dt_listerich_rows` tables into
' `TestataListaRichiamo` and `RigaListaRichiamo` objects, updates a single row, and works out a
' header's progress state from its linked movement lists. Most operations come in up to three
' overloads. The shortest opens its own ODBC connection from `Login.DBAziendaString`, the middle
' one reuses a caller's connection, and the longest also takes an optional transaction. The
' longest overload holds the real work, and the others delegate to it. Each method catches its own
' exceptions, logs them through `Utility.LogRecord` with the current user, and returns Nothing or
' False instead of rethrowing.
Imports System.Data.Odbc

Partial Public Class FunzioniLogistica

    ''' <summary>
    ''' Session data shared by every method: the company connection string, the user written to logs
    ''' and audit columns, the company code used in filters and the program name.
    ''' </summary>
    Dim Login As TelnoVan.TelnoVan.StrutturaLogin
    Dim Utility As TelnoVan.TelnoVan

    ''' <summary>
    ''' `Utility` is built from the same login, so logging and string validation run in the session
    ''' passed here.
    ''' </summary>
    Public Sub New(ByVal LoginValue As TelnoVan.TelnoVan.StrutturaLogin)
        Login = LoginValue
        Utility = New TelnoVan.TelnoVan(Login)
    End Sub

#Region "Liste Di Richiamo"

    ''' <summary>
    ''' Reads only the row the enumerator currently points at, so the caller must already have
    ''' called `MoveNext` and got True. Any failure while mapping a column is logged and turns into
    ''' Nothing, so callers can get Nothing even when the row exists.
    ''' </summary>
    Public Function RiempiStrutturaTestataListaRichiamo(ByVal RigheDati As IEnumerator(Of DataRow)) As TestataListaRichiamo
        Dim ListaRichiamo As TestataListaRichiamo
        Try
            ListaRichiamo = New TestataListaRichiamo()
            ListaRichiamo.Chiave = RigheDati.Current("CHIAVE")
            ListaRichiamo.DataElaborazione = RigheDati.Current("DATA")
            ListaRichiamo.GruppoMagazzino = RigheDati.Current("GRUPPOMAGAZZINO")
            ' Prefixing "0" lets a null or empty column parse as 0 (DBNull & "0" gives "0"), and
            ' "3" becomes "03", which parses to 3. A number outside `AvanzPrelievo` takes the
            ' Nothing branch, which in this Integer-typed If is 0, so unknown states also end up
            ' as 0.
            ListaRichiamo.StatoAvanzamento = If(System.Enum.IsDefined(GetType(FunzioniMagazzino.AvanzPrelievo), Integer.Parse("0" & RigheDati.Current("STATOAVANZAMENTO"))), Integer.Parse("0" & RigheDati.Current("STATOAVANZAMENTO")), Nothing)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
        Return ListaRichiamo
    End Function

    ''' <summary>
    ''' The note format picks how HTML in NOTA is cleaned. Html mode removes quoted HTML, and the
    ''' default TextBox mode turns HTML into plain text.
    ''' </summary>
    Public Function RiempiStrutturaRigaListaRichiamo(ByVal RigheDati As IEnumerator(Of DataRow), Optional ByVal TipoNota As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.TextBox) As RigaListaRichiamo
        Dim MatchTypeNota As TelnoVan.TelnoVan.MatchType = TelnoVan.TelnoVan.MatchType.HtmlToText
        If TipoNota = FunzioniCommenti.ModalitaRestituzioneNota.Html Then
            MatchTypeNota = TelnoVan.TelnoVan.MatchType.RemoveQuotedHTML
        End If
        Dim ListaRichiamo As New RigaListaRichiamo
        Try
            ListaRichiamo = New RigaListaRichiamo
            ListaRichiamo.Chiave = RigheDati.Current("CHIAVE")
            ListaRichiamo.ChiaveLista = RigheDati.Current("CHIAVELISTA")
            ListaRichiamo.Componente = RigheDati.Current("PRODOTTO")
            ListaRichiamo.DescrizioneComp = RigheDati.Current("DESCPRODOTTO")
            ListaRichiamo.Data = RigheDati.Current("DATASCADENZA")
            ListaRichiamo.GiacenzaEsterna = RigheDati.Current("GIACENZAESTERNA")
            ListaRichiamo.GiacenzaInterna = RigheDati.Current("GIACENZAINTERNA")
            ListaRichiamo.MagazzinoInterno = RigheDati.Current("MAGAZZINOINTERNO")
            ListaRichiamo.MagazzinoOrigine = RigheDati.Current("MAGAZZINO")
            ListaRichiamo.Ordine = RigheDati.Current("CHIAVEORDINE")
            ListaRichiamo.Priorita = RigheDati.Current("PRIORITA")
            ListaRichiamo.QtaPrelievo = RigheDati.Current("QTAPRELIEVO")
            ListaRichiamo.Quantita = RigheDati.Current("FABBISOGNO")
            ' Appending "" turns a DBNull note into an empty string before Trim, so a missing note
            ' yields an empty `Nota` instead of an exception.
            ListaRichiamo.Nota = Utility.ValidateString((RigheDati.Current("NOTA") & "").Trim, MatchTypeNota)
            ListaRichiamo.QtaMancante = RigheDati.Current("QTAMANCANTE")
            ListaRichiamo.FabbInterni = RigheDati.Current("FABBISOGNIINTERNI")
            ListaRichiamo.FabbEsterni = RigheDati.Current("FABBISOGNIESTERNI")
            ListaRichiamo.GiacenzaCO = RigheDati.Current("GIACENZACO")
            ' Same "0" prefix and `IsDefined` check as the header's progress state. An empty or
            ' unknown TIPOIMPEGNO maps to 0.
            ListaRichiamo.TipoImpegno = If(System.Enum.IsDefined(GetType(TelnoVan.TelnoVan.TipoOrdine), Integer.Parse("0" & RigheDati.Current("TIPOIMPEGNO"))), Integer.Parse("0" & RigheDati.Current("TIPOIMPEGNO")), Nothing)
            ListaRichiamo.ChiaveListaMovimentazione = RigheDati.Current("CHIAVELISTAMOVIMENTAZIONE")
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
        Return ListaRichiamo
    End Function

    ''' <summary>
    ''' Runs the row update inside its own connection and transaction, so the change is committed
    ''' only when the update reports success. On any failure the transaction is rolled back and
    ''' False is returned. The Finally block closes the connection on every path.
    ''' </summary>
    Public Function ModificaRigaListaRichiamo(ByVal Chiave As Integer, ByVal DescProdotto As String, ByVal Fabbisogno As Decimal, ByVal MagazzinoInterno As String, ByVal GiacenzaInterna As Decimal, ByVal MagazzinoEsterno As String, ByVal GiacenzaEsterna As Decimal, ByVal QtaMancante As Decimal, ByVal DataScadenza As Integer, ByVal FabbisogniInterni As Decimal, ByVal FabbisogniEsterni As Decimal, ByVal Priorita As FunzioniAnagrafiche.Priorita, ByVal Nota As String, ByVal GiacenzaCo As Decimal, ByVal ChiaveListaMovimentazione As Integer) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction
            ' The inner overload signals failure by returning False, not by throwing, so the False
            ' is turned into an exception here to reach the rollback in the Catch.
            If Not ModificaRigaListaRichiamo(DBData, DBDataTran, Chiave, DescProdotto, Fabbisogno, MagazzinoInterno, GiacenzaInterna, MagazzinoEsterno, GiacenzaEsterna, QtaMancante, DataScadenza, FabbisogniInterni, FabbisogniEsterni, Priorita, Nota, GiacenzaCo, ChiaveListaMovimentazione) Then Throw New Exception("er_ModificaRigaListaRichiamo")
            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Updates one `dt_listerich_rows` row inside the caller's connection and transaction. The
    ''' caller keeps ownership of commit and rollback. Besides the business columns, it stamps
    ''' PWDATA with the server time and writes the current user and program into PWUTENTE and
    ''' PWPROGRAMMA.
    ''' </summary>
    Public Function ModificaRigaListaRichiamo(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer, ByVal DescProdotto As String, ByVal Fabbisogno As Decimal, ByVal MagazzinoInterno As String, ByVal GiacenzaInterna As Decimal, ByVal MagazzinoEsterno As String, ByVal GiacenzaEsterna As Decimal, ByVal QtaMancante As Decimal, ByVal DataScadenza As Integer, ByVal FabbisogniInterni As Decimal, ByVal FabbisogniEsterni As Decimal, ByVal Priorita As FunzioniAnagrafiche.Priorita, ByVal Nota As String, ByVal GiacenzaCo As Decimal, ByVal ChiaveListaMovimentazione As Integer) As Boolean
        Try
            Dim My_CMD As String = "UPDATE dt_listerich_rows"
            My_CMD &= " SET PWDATA=CURRENT_TIMESTAMP,"
            ' The two ? markers are ODBC positional parameters. They are bound in the order the
            ' parameters are added below (user first, then program), and the names given to
            ' `AddWithValue` play no part in matching.
            My_CMD &= " PWUTENTE=?,"
            My_CMD &= " PWPROGRAMMA=?,"
            ' Null text arguments become "" before validation, so a Nothing description, warehouse
            ' or note clears the column instead of failing.
            My_CMD &= " DESCPRODOTTO='" & Utility.ValidateString(If(DescProdotto, ""), TelnoVan.TelnoVan.MatchType.Letter) & "',"
            ' Quantities are rounded to six decimals, and any comma is replaced with a dot, so the
            ' literal stays valid SQL under a culture that uses a comma separator. For example,
            ' 12.3456789 rounds to 12.345679, which may print as "12,345679" and is sent as
            ' 12.345679.
            My_CMD &= " FABBISOGNO=" & Math.Round(Fabbisogno, 6).ToString.Replace(",", ".") & ","
            My_CMD &= " MAGAZZINOINTERNO ='" & Utility.ValidateString(If(MagazzinoInterno, ""), TelnoVan.TelnoVan.MatchType.Letter) & "',"
            My_CMD &= " GIACENZAINTERNA=" & Math.Round(GiacenzaInterna, 6).ToString.Replace(",", ".") & ","
            My_CMD &= " MAGAZZINO ='" & Utility.ValidateString(If(MagazzinoEsterno, ""), TelnoVan.TelnoVan.MatchType.Letter) & "',"
            My_CMD &= " GIACENZAESTERNA=" & Math.Round(GiacenzaEsterna, 6).ToString.Replace(",", ".") & ","
            My_CMD &= " QTAMANCANTE=" & Math.Round(QtaMancante, 6).ToString.Replace(",", ".") & ","
            My_CMD &= " GIACENZACO=" & Math.Round(GiacenzaCo, 6).ToString.Replace(",", ".") & ","
            My_CMD &= " DATASCADENZA=" & DataScadenza & ","
            My_CMD &= " FABBISOGNIINTERNI=" & Math.Round(FabbisogniInterni, 6).ToString.Replace(",", ".") & ","
            My_CMD &= " FABBISOGNIESTERNI=" & Math.Round(FabbisogniEsterni, 6).ToString.Replace(",", ".") & ","
            My_CMD &= " PRIORITA=" & Priorita & ","
            ' Unlike the descriptive fields, which go through the Letter filter, the note is only
            ' stripped of HTML.
            My_CMD &= " NOTA='" & Utility.ValidateString(If(Nota, ""), TelnoVan.TelnoVan.MatchType.RemoveHtml) & "',"
            My_CMD &= " CHIAVELISTAMOVIMENTAZIONE=" & ChiaveListaMovimentazione
            My_CMD &= " WHERE CHIAVE=" & Chiave
            ' The command is enlisted in the caller's transaction, so the update stays uncommitted
            ' until the caller commits it.
            Dim Comando As New OdbcCommand(My_CMD, DBdata, DBdataTran)
            Comando.Parameters.AddWithValue("PWUTENTE", If(Login.Utente, ""))
            Comando.Parameters.AddWithValue("PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))
            Dim RigheAggiornate As Integer = Comando.ExecuteNonQuery()
            ' Exactly one affected row counts as success. Zero rows (unknown CHIAVE) or more than
            ' one both raise, get logged, and return False.
            If RigheAggiornate <> 1 Then Throw New Exception("er_ModificaRigaListaRichiamo") Else Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try


    End Function


    ''' <summary>
    ''' Opens a short-lived connection, delegates, and closes it in Finally. Nothing is returned
    ''' only when opening or the lookup throws.
    ''' </summary>
    Public Function RecuperaTestataListaRichiamo(ByVal Chiave As Integer) As TestataListaRichiamo
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Return RecuperaTestataListaRichiamo(DBData, Chiave)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Delegates with no transaction, so the query runs outside any transaction on the given
    ''' connection.
    ''' </summary>
    Public Function RecuperaTestataListaRichiamo(ByRef DBData As OdbcConnection, ByVal Chiave As Integer) As TestataListaRichiamo
        Try
            Return RecuperaTestataListaRichiamo(DBData, Nothing, Chiave)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the header whose CHIAVE matches, provided it belongs to the session company (or has
    ''' no company) and has an empty STATO. When nothing matches, the freshly built empty
    ''' `TestataListaRichiamo` comes back rather than Nothing, so callers test `Chiave &lt;= 0` to
    ''' detect "not found".
    ''' </summary>
    Public Function RecuperaTestataListaRichiamo(ByRef DBData As OdbcConnection, ByVal DBDataTran As OdbcTransaction, ByVal Chiave As Integer) As TestataListaRichiamo
        Try
            Dim ListaRichiamo As New TestataListaRichiamo
            Dim Com As String = "SELECT * FROM dt_listerich" & _
                                " WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?)" & _
                                " AND (STATO IS NULL OR STATO = '')" & _
                                " AND CHIAVE = " & Chiave
            Dim DBCommand As OdbcCommand = Nothing
            ' An `OdbcCommand` on a connection with an open transaction must be given that
            ' transaction, so the command is built with it only when one is passed.
            If DBDataTran Is Nothing Then
                DBCommand = New OdbcCommand(Com, DBData)
            Else
                DBCommand = New OdbcCommand(Com, DBData, DBDataTran)
            End If
            ' Binds the single ? in the DITTA filter. A null company code becomes "", which also
            ' matches rows stored with an empty DITTA.
            DBCommand.Parameters.AddWithValue("DITTA", If(Login.Azienda, ""))
            Dim DBAdapter As New OdbcDataAdapter(DBCommand)
            Dim RigheDati As New DataTable
            DBAdapter.Fill(RigheDati)
            Dim EnumRighe As IEnumerator(Of DataRow) = RigheDati.Rows.GetEnumerator
            ' If several rows matched, each one overwrites the previous result and only the last
            ' is returned. A row that fails to map sets the result to Nothing.
            While EnumRighe.MoveNext
                ListaRichiamo = RiempiStrutturaTestataListaRichiamo(EnumRighe)
            End While
            Return ListaRichiamo
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Connection-owning entry point for one recall row. The note format is passed through
    ''' unchanged to the mapping step.
    ''' </summary>
    Public Function RecuperaRigaListaRichiamo(ByVal Chiave As Integer, Optional ByVal ModResNota As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.TextBox) As RigaListaRichiamo
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Return RecuperaRigaListaRichiamo(DBData, Chiave, ModResNota)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Delegates with no transaction, keeping the requested note format.
    ''' </summary>
    Public Function RecuperaRigaListaRichiamo(ByRef DBData As OdbcConnection, ByVal Chiave As Integer, Optional ByVal ModResNota As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.TextBox) As RigaListaRichiamo
        Try
            Return RecuperaRigaListaRichiamo(DBData, Nothing, Chiave, ModResNota)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Same filtering and empty-object-on-miss rules as the header lookup, applied to
    ''' `dt_listerich_rows` by row key.
    ''' </summary>
    Public Function RecuperaRigaListaRichiamo(ByRef DBData As OdbcConnection, ByVal DBDataTran As OdbcTransaction, ByVal Chiave As Integer, Optional ByVal ModResNota As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.TextBox) As RigaListaRichiamo
        Try
            Dim ListaRichiamo As New RigaListaRichiamo
            Dim Com As String = "SELECT * FROM dt_listerich_rows" & _
                                " WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?)" & _
                                " AND (STATO IS NULL OR STATO = '')" & _
                                " AND CHIAVE = " & Chiave
            Dim DBCommand As OdbcCommand = Nothing
            If DBDataTran Is Nothing Then
                DBCommand = New OdbcCommand(Com, DBData)
            Else
                DBCommand = New OdbcCommand(Com, DBData, DBDataTran)
            End If
            DBCommand.Parameters.AddWithValue("DITTA", If(Login.Azienda, ""))
            Dim DBAdapter As New OdbcDataAdapter(DBCommand)
            Dim RigheDati As New DataTable
            DBAdapter.Fill(RigheDati)
            Dim EnumRighe As IEnumerator(Of DataRow) = RigheDati.Rows.GetEnumerator
            While EnumRighe.MoveNext
                ListaRichiamo = RiempiStrutturaRigaListaRichiamo(EnumRighe, ModResNota)
            End While
            Return ListaRichiamo
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns all active rows of one recall list, or Nothing when the connection or the query
    ''' fails. An existing list with no matching rows gives an empty list.
    ''' </summary>
    Public Function RecuperaRigheListaRichiamoDaChiaveLista(ByVal ChiaveLista As Integer, Optional ByVal ModResNota As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.TextBox) As List(Of RigaListaRichiamo)
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Return RecuperaRigheListaRichiamoDaChiaveLista(DBData, ChiaveLista, ModResNota)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Delegates with no transaction on the caller's connection.
    ''' </summary>
    Public Function RecuperaRigheListaRichiamoDaChiaveLista(ByRef DBData As OdbcConnection, ByVal ChiaveLista As Integer, Optional ByVal ModResNota As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.TextBox) As List(Of RigaListaRichiamo)
        Try
            Return RecuperaRigheListaRichiamoDaChiaveLista(DBData, Nothing, ChiaveLista, ModResNota)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Selects rows by their parent list key (CHIAVELISTA) instead of their own key. The same
    ''' company and empty-STATO filter applies.
    ''' </summary>
    Public Function RecuperaRigheListaRichiamoDaChiaveLista(ByRef DBData As OdbcConnection, ByVal DBDataTran As OdbcTransaction, ByVal ChiaveLista As Integer, Optional ByVal ModResNota As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.TextBox) As List(Of RigaListaRichiamo)
        Try
            Dim Liste As New List(Of RigaListaRichiamo)
            Dim ListaRichiamo As New RigaListaRichiamo
            Dim Com As String = "SELECT * FROM dt_listerich_rows" & _
                                " WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?)" & _
                                " AND (STATO IS NULL OR STATO = '')" & _
                                " AND CHIAVELISTA = " & ChiaveLista

            Dim DBCommand As OdbcCommand = Nothing
            If DBDataTran Is Nothing Then
                DBCommand = New OdbcCommand(Com, DBData)
            Else
                DBCommand = New OdbcCommand(Com, DBData, DBDataTran)
            End If
            DBCommand.Parameters.AddWithValue("DITTA", If(Login.Azienda, ""))
            Dim DBAdapter As New OdbcDataAdapter(DBCommand)
            Dim RigheDati As New DataTable
            DBAdapter.Fill(RigheDati)
            Dim EnumRighe As IEnumerator(Of DataRow) = RigheDati.Rows.GetEnumerator
            While EnumRighe.MoveNext
                ListaRichiamo = RiempiStrutturaRigaListaRichiamo(EnumRighe, ModResNota)
                ' Only rows that mapped to a positive key are kept. If a row fails to map, the
                ' mapper returns Nothing, reading its `Chiave` throws, and the whole call returns
                ' Nothing.
                If ListaRichiamo.Chiave > 0 Then Liste.Add(ListaRichiamo)
            End While
            Return Liste
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Recomputes STATOAVANZAMENTO on a header from the states of its linked movement lists, inside
    ''' the caller's transaction. It does not commit. With no linked lists the state is `Nessuno`.
    ''' When every linked list is `Chiusa` or `InChiusura` it becomes `ListaChiusa`, and otherwise
    ''' `ListaConfermata`.
    ''' </summary>
    Public Function SettaAvanzamentoListaRichiamo(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal ChiaveLista As Integer) As Boolean
        Try
            Dim TestataListaRichiamo As TestataListaRichiamo = RecuperaTestataListaRichiamo(DBData, DBDataTran, ChiaveLista)
            ' A missing header arrives as an empty object with key 0 and is rejected here. If the
            ' lookup itself returned Nothing, reading `Chiave` throws and ends in the same logged
            ' False.
            If TestataListaRichiamo.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataListaRichiamo_" & ChiaveLista)
            Dim Liste As List(Of FunzioniMagazzino.ListaMovimentazione) = RecuperaListeCollegate(DBData, DBDataTran, ChiaveLista)
            ' Nothing means the linked-list lookup failed. That is different from an empty list,
            ' which is a valid state handled next.
            If Liste Is Nothing Then Throw New Exception("er_RecuperaListeCollegate_" & ChiaveLista)

            If Liste.Count = 0 Then
                ' `SetFlag` must report exactly one updated header. Any other count aborts with
                ' False, so the caller can roll back.
                If Not Utility.SetFlag(DBData, DBDataTran, "dt_listerich", FunzioniMagazzino.AvanzPrelievo.Nessuno, "STATOAVANZAMENTO", New Specialized.StringCollection From {"CHIAVE = " & ChiaveLista}) = 1 Then Throw New Exception("er_SettaAvanzamentoPrelievoDistinta_" & ChiaveLista)
                Return True
            End If

            Dim ListaChiusa As Boolean = True
            For Each Movimentazione As FunzioniMagazzino.ListaMovimentazione In Liste
                ' The scan stops at the first list that is neither closed nor closing. For
                ' example, states Chiusa, InChiusura give `ListaChiusa`, while Chiusa followed by
                ' any other state gives `ListaConfermata`.
                If Movimentazione.StatoLista <> FunzioniMagazzino.StatoListaMovimentazione.Chiusa AndAlso Movimentazione.StatoLista <> FunzioniMagazzino.StatoListaMovimentazione.InChiusura Then
                    ListaChiusa = False
                    Exit For
                End If
            Next

            ' The same single-row rule applies to the final state write, and the header is matched
            ' only by CHIAVE.
            If Not Utility.SetFlag(DBData, DBDataTran, "dt_listerich", CType(If(ListaChiusa, FunzioniMagazzino.AvanzPrelievo.ListaChiusa, FunzioniMagazzino.AvanzPrelievo.ListaConfermata), FunzioniMagazzino.AvanzPrelievo), "STATOAVANZAMENTO", New Specialized.StringCollection From {"CHIAVE = " & ChiaveLista}) = 1 Then Throw New Exception("er_SettaAvanzamentoPrelievoDistinta_" & ChiaveLista)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection and looks up the linked movement lists without a transaction. The
    ''' explicit Close on success is repeated safely by the Finally check.
    ''' </summary>
    Public Function RecuperaListeCollegate(ByVal ChiaveListaRichiamo As Integer) As List(Of FunzioniMagazzino.ListaMovimentazione)
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim ListeCollegate = RecuperaListeCollegate(DBData, Nothing, ChiaveListaRichiamo)
            DBData.Close()
            Return ListeCollegate
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Runs the linked-list lookup on the caller's connection with no transaction. Exceptions are
    ''' logged and give Nothing.
    ''' </summary>
    Public Function RecuperaListeCollegate(ByRef DBData As OdbcConnection, ByVal ChiaveListaRichiamo As Integer) As List(Of FunzioniMagazzino.ListaMovimentazione)
        Try
            Return RecuperaListeCollegate(DBData, Nothing, ChiaveListaRichiamo)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#End Region

End Class
