' Reads sales reason rows from the company database and returns them as single structures,
' comma-separated code lists, a dictionary keyed by code, or the one default code that best fits a
' customer and nation. Most lookups come in three overloads: one opens and closes its own
' connection from Login.DBAziendaString, one takes an open connection, and one also takes an
' optional transaction; the shorter overloads delegate to the longest. Every query keeps only rows
' whose DITTA is blank (in some queries also NULL) or equal to Login.Azienda. Turning rows into
' structures is left to RiempiStrutturaCausaleVendita and RiempiStrutturaCausaleVenditaDefault.
' Any exception is logged with Login.Utente and becomes a Nothing return, so callers must tell
' Nothing (error) from an empty result (no match).
Imports System
Imports System.Data
Imports System.Data.Odbc
Imports System.IO
Imports TelnoVan.TelnoVan
Imports TelnoVan.TelnoVan.StrutturaLogin
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Data.OleDb

Partial Public Class FunzioniAnagrafiche

#Region "Causale di vendita"
    ''' <summary>
    ''' Variant for callers with an open connection but no transaction; passing Nothing makes the
    ''' full overload build its command without a transaction.
    ''' </summary>
    Public Function RecuperaCausaleVendita(ByRef DBdata As OdbcConnection, Codice As String) As CausaleVendita
        Try
            Return RecuperaCausaleVendita(DBdata, Nothing, Codice)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Each loop pass overwrites ris, so when several rows share the code (for example a
    ''' blank-company row and one for the current company), the row the database returns last wins.
    ''' With no match the result is a new, empty CausaleVendita, not Nothing.
    ''' </summary>
    Public Function RecuperaCausaleVendita(ByRef DBdata As OdbcConnection, ByRef DBTran As OdbcTransaction, Codice As String) As CausaleVendita
        Try

            Dim ris As New CausaleVendita

            Dim SelectCmd As String = "SELECT * FROM vl_causaliven WHERE (DITTA='' OR DITTA='" & Login.Azienda & "')"
            ' Prefixing "" turns a Nothing code into an empty string before it is run through
            ' ValidateString and spliced into the SQL text.
            SelectCmd &= " AND CODICE='" & Utility.ValidateString("" & Codice, MatchType.NoPunctuaction) & "'"
            Dim DbCmd As OdbcCommand = Nothing
            ' When the caller has a transaction open on this connection, the command must be
            ' enlisted in it or ODBC refuses to run it; the same choice recurs in every full
            ' overload below.
            If Not DBTran Is Nothing Then
                DbCmd = New OdbcCommand(SelectCmd, DBdata, DBTran)
            Else
                DbCmd = New OdbcCommand(SelectCmd, DBdata)
            End If
            Dim dataadapter As New OdbcDataAdapter(DbCmd)
            Dim dataTable As New DataTable
            dataadapter.Fill(dataTable)
            Dim Enumeratore As IEnumerator = dataTable.Rows.GetEnumerator
            Do While Enumeratore.MoveNext()
                ' The enumerator itself is handed over, and the filler reads the row it currently
                ' points at.
                ris = RiempiStrutturaCausaleVendita(Enumeratore)
            Loop
            Return ris

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
#End Region

#Region "Causale di vendita default"
    ''' <summary>
    ''' Owns its connection: the Close in the Try covers the normal path, and the Finally closes it
    ''' only if an exception left it open, so the two Close calls never clash.
    ''' </summary>
    Public Function RecuperaDefaultCausaleVendita(chiave As Integer) As CausaleVenditaDefault

        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim ris = RecuperaDefaultCausaleVendita(DBdata, Nothing, chiave)
            DBdata.Close()
            Return ris
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function
    Public Function RecuperaDefaultCausaleVendita(ByRef DBdata As OdbcConnection, chiave As Integer) As CausaleVenditaDefault
        Try
            Return RecuperaDefaultCausaleVendita(DBdata, Nothing, chiave)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Fetches one default row by its integer key, e.g. chiave 5 gives " AND CHIAVE=5"; unlike
    ''' RecuperaCausaleVendita it also accepts NULL DITTA. With no match it returns an empty
    ''' CausaleVenditaDefault.
    ''' </summary>
    Public Function RecuperaDefaultCausaleVendita(ByRef DBdata As OdbcConnection, ByRef DBTran As OdbcTransaction, chiave As Integer) As CausaleVenditaDefault
        Try
            Dim ris As New CausaleVenditaDefault

            Dim SelectCmd As String = "SELECT * FROM pw_causven_def WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')"
            SelectCmd &= " AND CHIAVE=" & chiave
            Dim DbCmd As OdbcCommand = Nothing
            If Not DBTran Is Nothing Then
                DbCmd = New OdbcCommand(SelectCmd, DBdata, DBTran)
            Else
                DbCmd = New OdbcCommand(SelectCmd, DBdata)
            End If
            Dim dataadapter As New OdbcDataAdapter(DbCmd)
            Dim dataTable As New DataTable
            dataadapter.Fill(dataTable)
            ' CreateDataReader wraps the in-memory table in an IDataReader, so the filler can read
            ' fields by name just as from a live reader, and the connection is no longer needed
            ' here.
            Dim myReader As IDataReader = dataTable.CreateDataReader
            Do While (myReader.Read() = True)
                ris = RiempiStrutturaCausaleVenditaDefault(myReader)
            Loop
            myReader.Close()

            Return ris
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
#End Region

#Region "Lista Causali vendita"
    ''' <summary>
    ''' Opens its own connection and returns the comma-separated list built by the full overload.
    ''' </summary>
    Public Function RecuperaCausaliVenditaDaTipo(TipoCausale As TipoCausaleVendita) As String
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim ris = RecuperaCausaliVenditaDaTipo(DBdata, Nothing, TipoCausale)
            DBdata.Close()
            Return ris
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function
    Public Function RecuperaCausaliVenditaDaTipo(ByRef DBdata As OdbcConnection, TipoCausale As TipoCausaleVendita) As String
        Try
            Return RecuperaCausaliVenditaDaTipo(DBdata, Nothing, TipoCausale)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Lists the codes of active rows (STATO NULL or blank) whose TIPOCAUSALE equals the code that
    ''' ConvertiTipoCausale_DaEnumeratore_ACodice gives for TipoCausale, with the enum handed over
    ''' through CStr.
    ''' </summary>
    Public Function RecuperaCausaliVenditaDaTipo(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, TipoCausale As TipoCausaleVendita) As String
        Try
            Dim lista As String = ""
            Dim SelectCommand As String = "SELECT CODICE FROM an_causaliven WHERE (STATO IS NULL OR STATO='') AND (DITTA='' OR DITTA='" & Login.Azienda & "')"
            SelectCommand &= " AND TIPOCAUSALE='" & ConvertiTipoCausale_DaEnumeratore_ACodice(FunzioniAnagrafiche.TipoCausale.Vendita, CStr(TipoCausale)) & "'"

            Dim DbCmdDelete As OdbcCommand = Nothing
            If Not DBdataTran Is Nothing Then
                DbCmdDelete = New OdbcCommand(SelectCommand, DBdata, DBdataTran)
            Else
                DbCmdDelete = New OdbcCommand(SelectCommand, DBdata)
            End If
            Dim dataadapter As New OdbcDataAdapter(DbCmdDelete)
            Dim dataTable As New DataTable
            dataadapter.Fill(dataTable)
            Dim myReader As IDataReader = dataTable.CreateDataReader
            Do While (myReader.Read() = True)
                ' Each code is followed by a comma, and the trim below removes the last one: codes
                ' A1 and B2 give "A1,B2," and then "A1,B2". With no rows the result is "".
                lista &= myReader("CODICE") & ","
            Loop
            myReader.Close()
            If lista.EndsWith(",") Then lista = lista.Remove(lista.Length - 1, 1)
            Return lista
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Opens its own connection and returns the comma-separated list built by the full overload.
    ''' </summary>
    Public Function RecuperaCausaliVenditaPerRifFatture(TipoCausale As TipoCausaleVendita) As String
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim ris = RecuperaCausaliVenditaPerRifFatture(DBdata, Nothing, TipoCausale)
            DBdata.Close()
            Return ris
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function
    Public Function RecuperaCausaliVenditaPerRifFatture(ByRef DBdata As OdbcConnection, TipoCausale As TipoCausaleVendita) As String
        Try
            Return RecuperaCausaliVenditaPerRifFatture(DBdata, Nothing, TipoCausale)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Picks the set of TIPOCAUSALE letters from TipoCausale: NotaAccredito gives V, A, W, D;
    ''' NotaDebito and FattIntegrativa give V, N, D, I; any other value gives N, D, I. The codes are
    ''' then joined the same way as in RecuperaCausaliVenditaDaTipo.
    ''' </summary>
    Public Function RecuperaCausaliVenditaPerRifFatture(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, TipoCausale As TipoCausaleVendita) As String
        Try
            Dim lista As String = ""
            Dim SelectCommand As String = "SELECT CODICE FROM an_causaliven WHERE (STATO IS NULL OR STATO='') AND (DITTA='' OR DITTA='" & Login.Azienda & "')"
            If TipoCausale = TipoCausaleVendita.NotaAccredito Then
                SelectCommand &= " AND TIPOCAUSALE in ('V','A','W','D')"
            ElseIf TipoCausale = TipoCausaleVendita.NotaDebito OrElse TipoCausale = TipoCausaleVendita.FattIntegrativa Then
                SelectCommand &= " AND TIPOCAUSALE in ('V','N','D','I')"
            Else
                SelectCommand &= " AND TIPOCAUSALE in ('N','D','I')"
            End If

            Dim DbCmdDelete As OdbcCommand = Nothing
            If Not DBdataTran Is Nothing Then
                DbCmdDelete = New OdbcCommand(SelectCommand, DBdata, DBdataTran)
            Else
                DbCmdDelete = New OdbcCommand(SelectCommand, DBdata)
            End If
            Dim dataadapter As New OdbcDataAdapter(DbCmdDelete)
            Dim dataTable As New DataTable
            dataadapter.Fill(dataTable)
            Dim myReader As IDataReader = dataTable.CreateDataReader
            Do While (myReader.Read() = True)
                lista &= myReader("CODICE") & ","
            Loop
            myReader.Close()
            If lista.EndsWith(",") Then lista = lista.Remove(lista.Length - 1, 1)
            Return lista
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
#End Region

#Region "Causale di vendita da Tipo Trasmissione"
    ''' <summary>
    ''' Opens its own connection and goes through the two-argument overload, which adds the Nothing
    ''' transaction.
    ''' </summary>
    Public Function RecuperaCausaleDaTipoTrasmissione(CodiceTrasm As String) As CausaleVendita
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim ris = RecuperaCausaleDaTipoTrasmissione(DBdata, CodiceTrasm)
            DBdata.Close()
            Return ris
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function
    Public Function RecuperaCausaleDaTipoTrasmissione(ByRef DBData As OdbcConnection, CodiceTrasm As String) As CausaleVendita
        Try
            Return RecuperaCausaleDaTipoTrasmissione(DBData, Nothing, CodiceTrasm)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Matches active rows on the trimmed TIPODOCTRASM. The loop stops at the first row whose
    ''' Codice is not blank. If every row has a blank Codice, ris holds the last row. With no rows
    ''' it is an empty CausaleVendita.
    ''' </summary>
    Public Function RecuperaCausaleDaTipoTrasmissione(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, CodiceTrasm As String) As CausaleVendita
        Try
            Dim SelectCmd As String = "SELECT * FROM vl_causaliven" _
                                    & " WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "')" _
                                    & " AND (STATO IS NULL OR STATO = '')" _
                                    & " AND TIPODOCTRASM = '" & Utility.ValidateString(("" & CodiceTrasm).Trim, MatchType.NoPunctuaction) & "'"
            Dim DbCmd As OdbcCommand = Nothing
            If DBDataTran Is Nothing Then
                DbCmd = New OdbcCommand(SelectCmd, DBData)
            Else
                DbCmd = New OdbcCommand(SelectCmd, DBData, DBDataTran)
            End If
            Dim dataadapter As New OdbcDataAdapter(DbCmd)
            Dim dataTable As New DataTable
            dataadapter.Fill(dataTable)
            Dim Enumeratore As IEnumerator = dataTable.Rows.GetEnumerator

            Dim ris As New CausaleVendita
            Do While Enumeratore.MoveNext()
                'prendo solo la prima
                ris = RiempiStrutturaCausaleVendita(Enumeratore)
                If ("" & ris.Codice).Trim <> "" Then
                    Exit Do
                End If
            Loop

            Return ris
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#End Region

#Region "Hash Causali vendita"
    ''' <summary>
    ''' Opens its own connection and returns the dictionary built by the full overload, or Nothing
    ''' on failure.
    ''' </summary>
    Public Function RecuperaHashCausaliVendita(FiltroCausaleFatt As String) As Dictionary(Of String, CausaleVendita)
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim ris = RecuperaHashCausaliVendita(DBdata, Nothing, FiltroCausaleFatt)
            DBdata.Close()
            Return ris
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    Public Function RecuperaHashCausaliVendita(ByRef DBdata As OdbcConnection, ByVal FiltroCausaleFatt As String) As Dictionary(Of String, CausaleVendita)
        Try
            Return RecuperaHashCausaliVendita(DBdata, Nothing, FiltroCausaleFatt)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Builds a dictionary keyed by CODICE over all company rows, or, when FiltroCausaleFatt is not
    ''' empty, only rows whose CODICE or CAUSALEFATT equals it. In VB a Nothing string compares
    ''' equal to "", so Nothing also means no filter.
    ''' </summary>
    Public Function RecuperaHashCausaliVendita(ByRef DBdata As OdbcConnection, ByRef DBTran As OdbcTransaction, ByVal FiltroCausaleFatt As String) As Dictionary(Of String, CausaleVendita)
        Try
            Dim ris As New Dictionary(Of String, CausaleVendita)

            Dim SelectCmd As String = "SELECT * FROM vl_causaliven WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')"
            If Not FiltroCausaleFatt = "" Then
                ' ODBC binds ? markers by position, so the two parameters below must be added in
                ' this order; their "@" names have no effect on binding.
                SelectCmd &= " AND (CODICE=? OR CAUSALEFATT=?)"
            End If
            Dim DbCmd As OdbcCommand = Nothing
            If Not DBTran Is Nothing Then
                DbCmd = New OdbcCommand(SelectCmd, DBdata, DBTran)
            Else
                DbCmd = New OdbcCommand(SelectCmd, DBdata)
            End If
            If Not FiltroCausaleFatt = "" Then
                DbCmd.Parameters.AddWithValue("@CODICE", FiltroCausaleFatt)
                DbCmd.Parameters.AddWithValue("@CAUSALEFATT", FiltroCausaleFatt)
            End If
            Dim dataadapter As New OdbcDataAdapter(DbCmd)
            Dim datatable As New DataTable
            dataadapter.Fill(datatable)
            Dim EnumeratoreCaus As IEnumerator = datatable.Rows.GetEnumerator
            Do While EnumeratoreCaus.MoveNext()
                ' Dictionary.Add throws on a repeated key, for example the same CODICE under both
                ' a blank and the current company; the catch then logs it and the whole call
                ' returns Nothing instead of a partial dictionary.
                ris.Add(EnumeratoreCaus.Current("CODICE"), RiempiStrutturaCausaleVendita(EnumeratoreCaus))
            Loop

            Return ris
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
#End Region

#Region "Lista Causali vendita default"
    ''' <summary>
    ''' Opens its own connection and returns the code chosen by the full overload, "" when nothing
    ''' matches, or Nothing on failure.
    ''' </summary>
    Public Function RecuperaCausaleVenditaDefault(cliente As String, Nazione As String) As String
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim ris = RecuperaCausaleVenditaDefault(DBdata, Nothing, cliente, Nazione)
            DBdata.Close()
            Return ris
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function
    Public Function RecuperaCausaleVenditaDefault(ByRef DBdata As OdbcConnection, cliente As String, Nazione As String) As String
        Try
            Return RecuperaCausaleVenditaDefault(DBdata, Nothing, cliente, Nazione)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Sorts the nation into a LocaEst class: Nessuno when it is "" or "0", Locale when it equals
    ''' Login.NazioneAzienda (checked first), otherwise Cee or ExtraCee by the UE flag of the nation
    ''' read through RecuperaNazione. A non-numeric nation makes CInt throw, and an unknown one
    ''' throws er_RecuperaNazione_, so both end in a Nothing return.
    ''' </summary>
    Public Function RecuperaCausaleVenditaDefault(ByRef DBdata As OdbcConnection, ByRef DBTran As OdbcTransaction, Cliente As String, Nazione As String) As String
        Try
            Dim localeEst As LocaEst = LocaEst.Nessuno
            If Nazione = Login.NazioneAzienda Then
                localeEst = LocaEst.Locale
            ElseIf Not (Nazione = "" OrElse Nazione = "0") Then
                Dim infoNazione As Nazione = RecuperaNazione(DBdata, DBTran, CInt(Nazione))
                If (Not infoNazione.Codice > 0) Then
                    Throw New Exception("er_RecuperaNazione_" & Nazione)
                Else
                    If (infoNazione.UE) Then
                        localeEst = LocaEst.Cee
                    Else
                        localeEst = LocaEst.ExtraCee
                    End If
                End If
            End If

            'dopo l'ultimo and faccio capire che se mancano cliente, nazione e localeest allora sono quelli i valori di default
            'al momento non c'è interfaccia per fare scelta meno ristretta, implementabile eventualmente in seguito
            'va assolutamente lasciato l'ordinamento, nel caso ve ne fosse più d'una
            Dim SelectCmd As String = "SELECT * FROM pw_causven_def WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND (STATO IS NULL OR STATO='')"

            ' Rows with no customer always qualify; a customer-specific row qualifies only when
            ' Cliente is given and equals it.
            SelectCmd &= " AND (CLIENTE IS NULL OR CLIENTE=''"
            If Cliente <> "" Then SelectCmd &= " OR CLIENTE='" & Utility.ValidateString(Cliente, MatchType.NoPunctuaction) & "'"
            SelectCmd &= ")"

            ' Likewise, rows with a NULL, blank or "0" NAZIONE always qualify, and a
            ' nation-specific row only when Nazione is given and matches.
            SelectCmd &= " AND (NAZIONE Is NULL Or NAZIONE ='' OR NAZIONE='0'"
            If Nazione <> "" Then SelectCmd &= " OR NAZIONE='" & Utility.ValidateString(Nazione, MatchType.NoPunctuaction) & "'"
            SelectCmd &= ")"

            ' The LOCAEST filter always allows the computed class and 0, and also 2 when the class
            ' is neither Locale nor 0; for Cee this gives "(LOCAEST=<Cee> OR LOCAEST=2 OR
            ' LOCAEST=0)".
            SelectCmd &= " AND (LOCAEST=" & CInt(localeEst)
            If ((localeEst <> LocaEst.Locale) AndAlso (CInt(localeEst) <> 0)) Then
                SelectCmd &= " OR LOCAEST=" & 2
            End If
            SelectCmd &= " OR LOCAEST=" & 0 & ")"

            ' Descending order puts non-empty values ahead of empty strings. Since only the first
            ' row is used, a row that names the nation wins over one that names only the customer.
            ' Then come the more specific customer, LOCAEST and company.
            SelectCmd &= " ORDER BY NAZIONE DESC, CLIENTE DESC, LOCAEST DESC, DITTA DESC"

            Dim DbCmd As OdbcCommand = Nothing
            If Not DBTran Is Nothing Then
                DbCmd = New OdbcCommand(SelectCmd, DBdata, DBTran)
            Else
                DbCmd = New OdbcCommand(SelectCmd, DBdata)
            End If

            ' Here a live OdbcDataReader is used instead of a filled DataTable, because only the
            ' first row is wanted. The reader must be closed before the connection or transaction
            ' is used again.
            Dim DbRead As OdbcDataReader = DbCmd.ExecuteReader()
            Dim ris As String = ""
            Do While DbRead.Read()
                ris = "" & DbRead("CAUSALE")
                Exit Do
                ''carico solo il primo, che è il più preciso
            Loop
            DbRead.Close()
            Return ris
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection and returns the list built by the full overload.
    ''' </summary>
    Public Function RecuperaListaCausaliVenditaDefault() As ArrayList
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim ris = RecuperaListaCausaliVenditaDefault(DBdata, Nothing)
            DBdata.Close()
            Return ris
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function
    Public Function RecuperaListaCausaliVenditaDefault(ByRef DBdata As OdbcConnection) As ArrayList
        Try
            Return RecuperaListaCausaliVenditaDefault(DBdata, Nothing)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns every default row of the company or of blank/NULL DITTA, whatever its STATO, ordered
    ''' by LOCAEST and then NAZIONE ascending. Each entry is a CausaleVenditaDefault, and the list
    ''' is empty when there are no rows.
    ''' </summary>
    Public Function RecuperaListaCausaliVenditaDefault(ByRef DBdata As OdbcConnection, ByRef DBTran As OdbcTransaction) As ArrayList
        Try
            Dim ris As New ArrayList

            Dim SelectCmd As String = "SELECT * FROM pw_causven_def WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')"
            SelectCmd &= " ORDER BY LOCAEST, NAZIONE"

            Dim DbCmd As OdbcCommand = Nothing
            If Not DBTran Is Nothing Then
                DbCmd = New OdbcCommand(SelectCmd, DBdata, DBTran)
            Else
                DbCmd = New OdbcCommand(SelectCmd, DBdata)
            End If

            Dim dataadapter As New OdbcDataAdapter(DbCmd)
            Dim dataTable As New DataTable
            dataadapter.Fill(dataTable)
            Dim DbRead As IDataReader = dataTable.CreateDataReader
            Do While DbRead.Read()
                ris.Add(RiempiStrutturaCausaleVenditaDefault(DbRead))
            Loop
            DbRead.Close()
            Return ris
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
#End Region

End Class
