' Reads sale-preparation headers from table dt_allven_head and their rows from dt_allven_rows,
' always filtered by the company code held in the login. Each public lookup comes in three
' overloads. The simplest opens and closes its own connection from Login.DBAziendaString. The next
' reuses the caller's open connection. The last also enlists the command in the caller's
' transaction when one is given, and only that overload runs the query. Header rows are turned
' into TestataAllestimentoVendita objects by RiempiStrutturaTestataAllestimentoVendita. Every
' failure is logged through Utility.LogRecord with the login user and reported to the caller as
' Nothing.
Imports System.Data.Odbc

Partial Public Class FunzioniAllestimentiVendita

    ''' <summary>
    ''' Login data cast once in the constructor; every query reads its connection string, company
    ''' code (Azienda) and user name (Utente) from here.
    ''' </summary>
    Private ReadOnly Login As TelnoVan.TelnoVan.StrutturaLogin
    ''' <summary>
    ''' Shared helper built from the same login, used by every method only to log caught exceptions.
    ''' </summary>
    Private ReadOnly Utility As TelnoVan.TelnoVan

    ''' <summary>
    ''' LoginValue must really be a StrutturaLogin; CType throws here if it is not, so no instance
    ''' exists without valid login data.
    ''' </summary>
    Public Sub New(ByVal LoginValue As Object)
        Login = CType(LoginValue, TelnoVan.TelnoVan.StrutturaLogin)
        Utility = New TelnoVan.TelnoVan(Login)
    End Sub


    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    '''''''''''''''''''''' Funzioni per gestire l'Allestimento di Vendita''''''''''''''
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

    '''''' STRUTTURA PRIVATA PER GESTIRE LE FUNZIONI '''''
    Private Function RiempiStrutturaTestataAllestimentoVendita(ByVal RigheDati As IEnumerator(Of DataRow)) As TestataAllestimentoVendita
        ' Reads the current row of the enumerator the caller has already advanced, so the caller
        ' must call MoveNext before each call. Any cast or parse failure is caught below, and the
        ' result is then Nothing instead of a partly filled header.
        Try

            Dim Allestimento As New TestataAllestimentoVendita

            ' Most columns are cast directly, so a DBNull in any of them throws and makes the
            ' whole mapping return Nothing. Only STAMPATO and DATAORASPEDIZIONE are guarded
            ' against missing values.
            Allestimento.Chiave = CType(RigheDati.Current("CHIAVE"), Integer)
            Allestimento.NumeroAllestimento = CStr(RigheDati.Current("NUMEROALLESTIMENTO"))
            Allestimento.DataAllestimento = CType(RigheDati.Current("DATAALLESTIMENTO"), Integer)
            Allestimento.Intestatario = CStr(RigheDati.Current("INTESTATARIO"))
            Allestimento.ClienteFatturazione = CStr(RigheDati.Current("CLIENTEFATTURAZIONE"))
            ' Appending "" turns DBNull into text, so an empty or blank value gives False. Any
            ' other text must be "True" or "False" (case-insensitive) for Boolean.Parse; a value
            ' such as "1" throws and the row maps to Nothing.
            Allestimento.Stampato = If((RigheDati.Current("STAMPATO") & "").trim <> "", Boolean.Parse(CStr(RigheDati.Current("STAMPATO") & "")), False)
            Allestimento.Causale = CStr(RigheDati.Current("CAUSALE"))
            Allestimento.IndirizzoAlternativo = CStr(RigheDati.Current("INDIRIZZOALTERNATIVO"))
            Allestimento.ModalitaPagamento = CStr(RigheDati.Current("MODALITAPAGAMENTO"))
            Allestimento.DataConsegna = CType(RigheDati.Current("DATACONSEGNA"), Integer)
            ' These five weights and counts go through text and Decimal.Parse, which uses the
            ' current culture's decimal separator. The later numeric columns are converted
            ' directly with CDec.
            Allestimento.PesoNetto = Decimal.Parse(CStr(RigheDati.Current("PESONETTO")))
            Allestimento.PesoLordo = Decimal.Parse(CStr(RigheDati.Current("PESOLORDO")))
            Allestimento.TotaleColli = Decimal.Parse(CStr(RigheDati.Current("COLLI")))
            Allestimento.Pallet = Decimal.Parse(CStr(RigheDati.Current("PALLET")))
            Allestimento.PesoPallet = Decimal.Parse(CStr(RigheDati.Current("PESOPALLET")))
            ' Only the codes N, P and C are mapped. Any other value, including DBNull, matches no
            ' case and leaves AvanzamentoBollettazione at its default.
            Select Case RigheDati.Current("AVANZAMENTOBOLLETTAZIONE")
                Case "N"
                    Allestimento.AvanzamentoBollettazione = Avanzamento.NonIniziata
                Case "P"
                    Allestimento.AvanzamentoBollettazione = Avanzamento.Parziale
                Case "C"
                    Allestimento.AvanzamentoBollettazione = Avanzamento.Completata
            End Select
            Allestimento.DataBollettazione = CType(RigheDati.Current("DATABOLLETTAZIONE"), Integer)
            Allestimento.Valuta = CStr(RigheDati.Current("VALUTA"))
            Allestimento.Magazzino = CStr(RigheDati.Current("MAGAZZINO"))
            Allestimento.ModalitaConsegna = CStr(RigheDati.Current("MODALITACONSEGNA"))
            Allestimento.ModalitaSpedizione = CStr(RigheDati.Current("MODALITASPEDIZIONE"))
            Allestimento.Vettore = CStr(RigheDati.Current("VETTORE"))
            Allestimento.ChiaveDDT = CType(RigheDati.Current("CHIAVEDDT"), Integer)
            ' The stored number is cast straight to the enum, so an unknown number is kept as is
            ' rather than rejected. The same holds for VETTCALC and BLKDDTINFAT below.
            Allestimento.AvanzPrelievo = CType(RigheDati.Current("AVANZPRELIEVO"), FunzioniMagazzino.AvanzPrelievo)
            Allestimento.TipoSped = CStr(RigheDati.Current("TIPOSPED"))
            Allestimento.UtenteCreazione = CStr(RigheDati.Current("UTENTECREAZIONE"))
            Allestimento.DataCreazione = CDate(RigheDati.Current("DATACREAZIONE"))
            Allestimento.PreparatoUser = CStr(RigheDati.Current("PREPARATOUSER"))
            Allestimento.PreparatoData = CType(RigheDati.Current("PREPARATODATA"), Integer)
            Allestimento.ScontoPagamento = CDec(RigheDati.Current("SCONTOPAGAMENTO"))
            Allestimento.TotaleVolume = CDec(RigheDati.Current("TOTALEVOLUME"))
            ' Shipment date-time is optional. When the column is DBNull the property keeps the
            ' default of a new TestataAllestimentoVendita instead of failing the whole row.
            If Not RigheDati.Current("DATAORASPEDIZIONE") Is DBNull.Value Then
                Allestimento.DataOraSpedizione = CDate(RigheDati.Current("DATAORASPEDIZIONE"))
            End If
            Allestimento.ColliSfusi = CDec(RigheDati.Current("COLLISFUSI"))
            Allestimento.DettagliRitiro = CStr(RigheDati.Current("DETTAGLIRITIRO"))
            Allestimento.AspettoBeni1 = CStr(RigheDati.Current("ASPETTOESTERIOREDEIBENI1"))
            Allestimento.AspettoBeni2 = CStr(RigheDati.Current("ASPETTOESTERIOREDEIBENI2"))
            Allestimento.Inviato = CBool(RigheDati.Current("INVIATO"))
            Allestimento.VettCalc = CType(RigheDati.Current("VETTCALC"), TelnoVan.TelnoVan.VettoreCalcolato)
            Allestimento.TotaleVolumeTeorico = CDec(RigheDati.Current("TOTALEVOLUMETEORICO"))
            Allestimento.Rotta = CStr(RigheDati.Current("ROTTA"))
            Allestimento.PalletTeorici = CInt(RigheDati.Current("PALLETTEORICI"))
            Allestimento.BlkDDTInFat = CType(RigheDati.Current("BLKDDTINFAT"), TelnoVan.TelnoVan.TipoBloccoMov)

            Return Allestimento

        Catch ex As Exception
            ' The exception is logged with the current user and swallowed. Callers see only
            ' Nothing and cannot tell which column failed.
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function


    ''''''''' FUNZIONI PUBBLICHE ''''''''
    Public Function RecuperaTestataAllestimentoVendita(ByVal Chiave As Integer) As TestataAllestimentoVendita
        ' Self-contained overload: opens a connection of its own, runs the lookup with no
        ' transaction and always releases the connection.
        Dim DBData As New OdbcConnection()
        Try
            ' Queries always go to the company database named in the login.
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim DBDataTran As OdbcTransaction = Nothing
            Dim Lista As TestataAllestimentoVendita = RecuperaTestataAllestimentoVendita(DBData, DBDataTran, Chiave)
            DBData.Close()
            Return Lista
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            ' Reached on success (connection already closed) and after an exception raised after
            ' Open; the state check closes it only in the second case.
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' For callers that already hold an open connection: it passes a Nothing transaction, so the
    ''' command runs outside any transaction. The connection is neither opened nor closed here.
    ''' </summary>
    Public Function RecuperaTestataAllestimentoVendita(ByRef DBdata As OdbcConnection, ByVal Chiave As Integer) As TestataAllestimentoVendita
        Try
            Dim DBDataTran As OdbcTransaction = Nothing
            Return RecuperaTestataAllestimentoVendita(DBdata, DBDataTran, Chiave)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Working overload. With a Nothing transaction the command uses the bare connection; otherwise
    ''' it is enlisted in DBdataTran, which must belong to DBdata. Both are taken ByRef but not
    ''' reassigned here.
    ''' </summary>
    Public Function RecuperaTestataAllestimentoVendita(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer) As TestataAllestimentoVendita
        Try
            Dim Allestimento As New TestataAllestimentoVendita
            Dim Testo As String
            Dim DBCommand As OdbcCommand = Nothing
            Dim DBReader As OdbcDataAdapter
            Dim DBTable As DataTable

            ' The company code is bound as a positional ODBC parameter, while the Integer key is
            ' written into the SQL text. For example, Chiave 57 gives "... AND CHIAVE=57".
            Testo = "SELECT * FROM dt_allven_head WHERE DITTA=? AND CHIAVE=" & Chiave
            ' Choosing the constructor by transaction lets the same query run inside a caller's
            ' open transaction.
            If DBdataTran Is Nothing Then
                DBCommand = New OdbcCommand(Testo, DBdata)
            Else
                DBCommand = New OdbcCommand(Testo, DBdata, DBdataTran)
            End If
            ' ODBC binds "?" placeholders by position, so the name "@DITTA" is ignored and only
            ' the order of AddWithValue calls matters. Appending "" turns a Nothing company code
            ' into an empty string.
            DBCommand.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            DBReader = New OdbcDataAdapter(DBCommand)
            DBTable = New DataTable

            DBReader.Fill(DBTable)
            Dim RigheAllestimento As IEnumerator = DBTable.Rows.GetEnumerator
            ' Each row overwrites the previous result, so if several rows match, only the last one
            ' is returned.
            While RigheAllestimento.MoveNext
                Allestimento = RiempiStrutturaTestataAllestimentoVendita(CType(RigheAllestimento, IEnumerator(Of DataRow)))
            End While

            ' With no matching row this is the blank header created at the start, not Nothing.
            ' Nothing means the query or the mapping of the last row failed.
            Return Allestimento
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same three-overload pattern as the lookup by key, but it finds the header by the key stored
    ''' in its CHIAVEDDT column.
    ''' </summary>
    Public Function RecuperaTestataAllestimentoVenditaDaChiaveDDT(ByVal ChiaveDDT As Integer) As TestataAllestimentoVendita
        Dim DBData As New OdbcConnection()
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim DBDataTran As OdbcTransaction = Nothing
            Dim Ris As TestataAllestimentoVendita = RecuperaTestataAllestimentoVenditaDaChiaveDDT(DBData, DBDataTran, ChiaveDDT)
            DBData.Close()
            Return Ris
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function
    Public Function RecuperaTestataAllestimentoVenditaDaChiaveDDT(ByRef DBdata As OdbcConnection, ByVal ChiaveDDT As Integer) As TestataAllestimentoVendita
        Try
            Dim DBDataTran As OdbcTransaction = Nothing
            Return RecuperaTestataAllestimentoVenditaDaChiaveDDT(DBdata, DBDataTran, ChiaveDDT)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Works as the key-based working overload; only the filter column differs.
    ''' </summary>
    Public Function RecuperaTestataAllestimentoVenditaDaChiaveDDT(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveDDT As Integer) As TestataAllestimentoVendita
        Try
            Dim Allestimento As New TestataAllestimentoVendita
            Dim Testo As String
            Dim DBCommand As OdbcCommand = Nothing
            Dim DBReader As OdbcDataAdapter
            Dim DBTable As DataTable

            ' ChiaveDDT is written as an Integer into the SQL text. If several headers share it,
            ' the last row read wins, and 0 or an unmatched key returns a blank header.
            Testo = "SELECT * FROM dt_allven_head WHERE DITTA=? AND CHIAVEDDT=" & ChiaveDDT
            If DBdataTran Is Nothing Then
                DBCommand = New OdbcCommand(Testo, DBdata)
            Else
                DBCommand = New OdbcCommand(Testo, DBdata, DBdataTran)
            End If
            DBCommand.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            DBReader = New OdbcDataAdapter(DBCommand)
            DBTable = New DataTable

            DBReader.Fill(DBTable)
            Dim RigheAllestimento As IEnumerator = DBTable.Rows.GetEnumerator
            While RigheAllestimento.MoveNext
                Allestimento = RiempiStrutturaTestataAllestimentoVendita(CType(RigheAllestimento, IEnumerator(Of DataRow)))
            End While

            Return Allestimento
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Lookup by preparation number, which the caller passes as an Integer. The query compares it
    ''' as text.
    ''' </summary>
    Public Function RecuperaTestataAllestimentoVenditaDaNumeroAllestimento(ByVal NumAllestimento As Integer) As TestataAllestimentoVendita
        Dim DBData As New OdbcConnection()
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim DBDataTran As OdbcTransaction = Nothing
            Dim Ris As TestataAllestimentoVendita = RecuperaTestataAllestimentoVenditaDaNumeroAllestimento(DBData, DBDataTran, NumAllestimento)
            DBData.Close()
            Return Ris
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function
    Public Function RecuperaTestataAllestimentoVenditaDaNumeroAllestimento(ByRef DBdata As OdbcConnection, ByVal NumAllestimento As Integer) As TestataAllestimentoVendita
        Try
            Dim DBDataTran As OdbcTransaction = Nothing
            Return RecuperaTestataAllestimentoVenditaDaNumeroAllestimento(DBdata, DBDataTran, NumAllestimento)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Unlike the key-based lookups, this one also skips rows that have a status set. It accepts
    ''' rows whose company code is null or empty as well as the login's company.
    ''' </summary>
    Public Function RecuperaTestataAllestimentoVenditaDaNumeroAllestimento(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal NumAllestimento As Integer) As TestataAllestimentoVendita
        Try
            Dim Allestimento As New TestataAllestimentoVendita
            Dim Testo As String
            Dim DBCommand As OdbcCommand = Nothing
            Dim DBReader As OdbcDataAdapter
            Dim DBTable As DataTable

            ' The number is quoted because NUMEROALLESTIMENTO is compared as text. For example, 42
            ' becomes NUMEROALLESTIMENTO='42', so a stored value with leading zeros such as '0042'
            ' would not match.
            Testo = "SELECT * FROM dt_allven_head WHERE (STATO IS NULL OR STATO='') AND (DITTA IS NULL OR DITTA='' OR DITTA=?) AND NUMEROALLESTIMENTO='" & NumAllestimento & "'"
            If DBdataTran Is Nothing Then
                DBCommand = New OdbcCommand(Testo, DBdata)
            Else
                DBCommand = New OdbcCommand(Testo, DBdata, DBdataTran)
            End If
            DBCommand.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            DBReader = New OdbcDataAdapter(DBCommand)
            DBTable = New DataTable

            DBReader.Fill(DBTable)
            Dim RigheAllestimento As IEnumerator = DBTable.Rows.GetEnumerator
            While RigheAllestimento.MoveNext
                Allestimento = RiempiStrutturaTestataAllestimentoVendita(CType(RigheAllestimento, IEnumerator(Of DataRow)))
            End While

            Return Allestimento
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Lookup by preparation number and date together. Here the number is a String and is bound as
    ''' a parameter instead of being written into the SQL.
    ''' </summary>
    Public Function RecuperaTestataAllestimentoVenditaDaNumeroData(ByVal NumAllestimento As String, ByVal DataAllestimento As Integer) As TestataAllestimentoVendita
        Dim DBData As New OdbcConnection()
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim DBDataTran As OdbcTransaction = Nothing
            Dim Ris As TestataAllestimentoVendita = RecuperaTestataAllestimentoVenditaDaNumeroData(DBData, DBDataTran, NumAllestimento, DataAllestimento)
            DBData.Close()
            Return Ris
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function
    Public Function RecuperaTestataAllestimentoVenditaDaNumeroData(ByRef DBdata As OdbcConnection, ByVal NumAllestimento As String, ByVal DataAllestimento As Integer) As TestataAllestimentoVendita
        Try
            Dim DBDataTran As OdbcTransaction = Nothing
            Return RecuperaTestataAllestimentoVenditaDaNumeroData(DBdata, DBDataTran, NumAllestimento, DataAllestimento)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Same status and company filters as the number-only lookup, narrowed further by
    ''' DATAALLESTIMENTO.
    ''' </summary>
    Public Function RecuperaTestataAllestimentoVenditaDaNumeroData(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal NumAllestimento As String, ByVal DataAllestimento As Integer) As TestataAllestimentoVendita
        Try
            Dim Allestimento As New TestataAllestimentoVendita
            Dim Testo As String
            Dim DBCommand As OdbcCommand = Nothing
            Dim DBReader As OdbcDataAdapter
            Dim DBTable As DataTable

            Testo = "SELECT * FROM dt_allven_head WHERE (STATO IS NULL OR STATO='') AND (DITTA IS NULL OR DITTA='' OR DITTA=?) "
            ' The second "?" is the preparation number, so its AddWithValue call must stay after
            ' the company code's. The Integer date is written straight into the text.
            Testo = Testo & " AND NUMEROALLESTIMENTO=?"
            Testo = Testo & " AND DATAALLESTIMENTO=" & DataAllestimento
            If DBdataTran Is Nothing Then
                DBCommand = New OdbcCommand(Testo, DBdata)
            Else
                DBCommand = New OdbcCommand(Testo, DBdata, DBdataTran)
            End If
            ' Order matters: the first parameter fills the DITTA placeholder and the second fills
            ' NUMEROALLESTIMENTO.
            DBCommand.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            ' Appending "" turns a Nothing number into an empty string, so the query then looks
            ' for an empty NUMEROALLESTIMENTO.
            DBCommand.Parameters.AddWithValue("@NUMEROALLESTIMENTO", NumAllestimento & "")
            DBReader = New OdbcDataAdapter(DBCommand)
            DBTable = New DataTable

            DBReader.Fill(DBTable)
            Dim RigheAllestimento As IEnumerator = DBTable.Rows.GetEnumerator
            While RigheAllestimento.MoveNext
                Allestimento = RiempiStrutturaTestataAllestimentoVendita(CType(RigheAllestimento, IEnumerator(Of DataRow)))
            End While

            Return Allestimento
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Returns the preparation rows tied to one order key as an untyped ArrayList, opening and
    ''' closing its own connection.
    ''' </summary>
    Public Function RecuperaRigheAllestimentoVenditaDaChiaveOrdine(ByVal ChiaveOrdine As Integer) As ArrayList
        Dim DBData As New OdbcConnection()
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim DBDataTran As OdbcTransaction = Nothing
            Dim Ris As ArrayList = RecuperaRigheAllestimentoVenditaDaChiaveOrdine(DBData, DBDataTran, ChiaveOrdine)
            DBData.Close()
            Return Ris
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function
    Public Function RecuperaRigheAllestimentoVenditaDaChiaveOrdine(ByRef DBdata As OdbcConnection, ByVal ChiaveOrdine As Integer) As ArrayList
        Try
            Dim DBDataTran As OdbcTransaction = Nothing
            Return RecuperaRigheAllestimentoVenditaDaChiaveOrdine(DBdata, DBDataTran, ChiaveOrdine)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Unlike the header lookups, this keeps every matching row: one element per row read, in the
    ''' order the adapter returns them.
    ''' </summary>
    Public Function RecuperaRigheAllestimentoVenditaDaChiaveOrdine(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveOrdine As Integer) As ArrayList
        Try
            Dim ListaRigheAllestimento As New ArrayList
            Dim Testo As String
            Dim DBCommand As OdbcCommand = Nothing
            Dim DBReader As OdbcDataAdapter
            Dim DBTable As DataTable

            ' Reads the row table, not the header table. It filters only by company and the
            ' Integer order key written into the SQL.
            Testo = "SELECT * FROM dt_allven_rows WHERE DITTA=? AND CHIAVEORDINE=" & ChiaveOrdine
            If DBdataTran Is Nothing Then
                DBCommand = New OdbcCommand(Testo, DBdata)
            Else
                DBCommand = New OdbcCommand(Testo, DBdata, DBdataTran)
            End If
            DBCommand.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            DBReader = New OdbcDataAdapter(DBCommand)
            DBTable = New DataTable

            DBReader.Fill(DBTable)
            Dim RigheAllestimento As IEnumerator = DBTable.Rows.GetEnumerator
            While RigheAllestimento.MoveNext
                ' Each row goes through RiempiStrutturaRigaAllestimento with Nothing as its second
                ' argument. Whatever that returns is added, so the list length equals the number
                ' of rows read.
                ListaRigheAllestimento.Add(RiempiStrutturaRigaAllestimento(CType(RigheAllestimento, IEnumerator(Of DataRow)), Nothing))
            End While

            ' No matching rows give an empty list. Nothing is returned only when the query itself
            ' throws.
            Return ListaRigheAllestimento
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the open sale preparations as a typed list, through a connection it opens and closes
    ''' itself. The selection is made by the overload that takes a transaction.
    ''' </summary>
    Public Function RecuperaAllestimentiVenditaAperti() As List(Of TestataAllestimentoVendita)
        Dim DBData As New OdbcConnection()
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim DBDataTran As OdbcTransaction = Nothing
            Dim Ris As List(Of TestataAllestimentoVendita) = RecuperaAllestimentiVenditaAperti(DBData, DBDataTran)
            DBData.Close()
            Return Ris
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
    ''' Reuses the caller's connection and delegates with a Nothing transaction. It does not change
    ''' the connection's state.
    ''' </summary>
    Public Function RecuperaAllestimentiVenditaAperti(ByRef DBdata As OdbcConnection) As List(Of TestataAllestimentoVendita)
        Try
            Dim DBDataTran As OdbcTransaction = Nothing
            Return RecuperaAllestimentiVenditaAperti(DBdata, DBDataTran)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

End Class
