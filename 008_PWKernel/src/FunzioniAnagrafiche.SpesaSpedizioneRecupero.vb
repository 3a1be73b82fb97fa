' Reads rows from an_paraSpeseSped and maps each one to a SpesaSpedizione, fetching a single
' record by its integer key. The lookups are layered: the outer overload opens its own connection
' from Login.DBAziendaString, the next reuses a connection from the caller, and the innermost also
' takes a transaction and runs the query. Rows are walked with a DataRow enumerator and read by
' column name. The per-customer overloads pass billing customer, shipping customer, nation and
' category on with a Nothing transaction. Errors are logged with Login.Utente and returned as
' Nothing.
Imports System.Data.Odbc

Partial Public Class FunzioniAnagrafiche

    ''' <summary>
    ''' Reads the row at the enumerator's current position, so the caller must already have advanced
    ''' it with MoveNext. Item is resolved late-bound on Current.
    ''' </summary>
    Private Function RiempiStrutturaSpesaSpedizione(ByVal RigheDati As IEnumerator) As SpesaSpedizione
        Try
            Dim SpesaSpedizione As New SpesaSpedizione
            With SpesaSpedizione
                ' A record counts as active only when STATO is null or blank. STATO "A" gives
                ' False, while NULL becomes "" and gives True.
                .RecordAttivo = ((RigheDati.Current.Item("STATO") & "").trim = "")
                ' The remaining columns are copied as read. If any assignment throws, the
                ' exception is logged and Nothing is returned.
                .Chiave = RigheDati.Current.Item("CHIAVE")
                .ChiavePadre = RigheDati.Current.Item("CHIAVEPADRE")
                .Nazione = RigheDati.Current.Item("NAZIONE")
                .CategoriaAppartenenza = RigheDati.Current.Item("CATEGORIAAPPARTENENZA")
                .Cliente = RigheDati.Current.Item("CLIENTE")
                .ClienteSpedizione = RigheDati.Current.Item("CLIENTESPEDIZIONE")
                .CausaleVendita = RigheDati.Current.Item("CAUSALEVENDITA")
                .ModPag = RigheDati.Current.Item("MODALITAPAGAMENTO")
                .ModConsegna = RigheDati.Current.Item("MODCONSEGNA")
                .ValoreOrdine = RigheDati.Current.Item("VALOREORDINE")
                .ValSpeseFisso = RigheDati.Current.Item("VALSPESEFISSO")
                .ValSpesePerc = RigheDati.Current.Item("VALSPESEPERC")
                .VoceSpesa = RigheDati.Current.Item("VOCESPESA")
                .EscLivSup = RigheDati.Current.Item("ESCLUDILIVELLISUP")
                .ProporzionaValoreSuFatt = RigheDati.Current.Item("PROPORZIONAVALORESUFATT")
            End With
            Return SpesaSpedizione
        Catch Exc As Exception
            Utility.LogRecord(Exc, Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function RecuperaSpesaSpedizione(ByVal Chiave As Integer) As SpesaSpedizione
        ' This overload owns its connection and closes it in Finally if an exception left it open.
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim Valore As SpesaSpedizione = RecuperaSpesaSpedizione(DBdata, Chiave)
            DBdata.Close()
            Return Valore
        Catch Exc As Exception
            Utility.LogRecord(Exc, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    Public Function RecuperaSpesaSpedizione(ByRef DBdata As OdbcConnection, ByVal Chiave As Integer) As SpesaSpedizione
        Try

            Return RecuperaSpesaSpedizione(DBdata, Nothing, Chiave)
        Catch Exc As Exception
            Utility.LogRecord(Exc, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''<summary>
    ''recupera la singola spesa di spedizione
    ''</summary>
    Public Function RecuperaSpesaSpedizione(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer) As SpesaSpedizione
        Try
            Dim strSQL As String
            ' The Integer key is written into the SQL text as digits, so no parameter is bound.
            ' For example, Chiave 42 gives WHERE CHIAVE=42.
            strSQL = "SELECT * FROM an_paraSpeseSped WHERE CHIAVE=" & Chiave

            Dim Comando As OdbcCommand
            ' When a transaction is supplied, it is attached so the query runs inside it.
            If DBdataTran Is Nothing Then
                Comando = New OdbcCommand(strSQL, DBdata)
            Else
                Comando = New OdbcCommand(strSQL, DBdata, DBdataTran)
            End If
            Dim adapter As New Odbc.OdbcDataAdapter(Comando)
            Dim Tabella As New DataTable
            adapter.Fill(Tabella)

            Dim RigheDati As System.Collections.IEnumerator = Tabella.Rows.GetEnumerator
            ' This object is returned empty when no row has this key, so an empty result means no
            ' match and Nothing means an error.
            Dim Valore As New SpesaSpedizione
            ' Each MoveNext moves to the next row. If more than one row matches, the last one read
            ' is returned.
            While RigheDati.MoveNext
                Valore = RiempiStrutturaSpesaSpedizione(RigheDati)
            End While

            Return Valore
        Catch Exc As Exception
            Utility.LogRecord(Exc, Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function RecuperaSpeseDiSpedizionePerCliente(ByVal ClienteFatt As String, ByVal ClienteSpedizione As String, ByVal Nazione As String, ByVal CategApp As String) As ArrayList
        ' Same connection ownership as the single lookup. The four filter strings are passed
        ' through unchanged.
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim Valore As ArrayList = RecuperaSpeseDiSpedizionePerCliente(DBdata, ClienteFatt, ClienteSpedizione, Nazione, CategApp)
            DBdata.Close()
            Return Valore
        Catch Exc As Exception
            Utility.LogRecord(Exc, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    Public Function RecuperaSpeseDiSpedizionePerCliente(ByRef DBdata As OdbcConnection, ByVal ClienteFatt As String, ByVal ClienteSpedizione As String, ByVal Nazione As String, ByVal CategApp As String) As ArrayList
        Try
            ' Forwards to the overload that takes a transaction, passing Nothing as the
            ' transaction.
            Return RecuperaSpeseDiSpedizionePerCliente(DBdata, Nothing, ClienteFatt, ClienteSpedizione, Nazione, CategApp)
        Catch Exc As Exception
            Utility.LogRecord(Exc, Login.Utente)
            Return Nothing
        End Try
    End Function

End Class
