' Reads rows of the dt_scad_eff table into Effetto objects or lists of them, and reads the dt_scad
' rows tied to an effect, either as a comma-separated key string or as a list. Most operations
' come as three overloads. The first opens its own connection from Login.DBAziendaString and
' closes it in Finally. The second takes an open connection and passes Nothing as the transaction.
' The third builds the query and runs it, enlisted in the given transaction when there is one.
' Every query keeps rows whose DITTA matches Login.Azienda or is null or empty, and any failure is
' logged and turned into Nothing or False.
Imports TelnoVan
Imports System.Data.Odbc

Partial Public Class FunzioniScadenziari

#Region "Effetti"
    ''' <summary>
    ''' Maps the row the enumerator currently points at onto a new Effetto, so the caller must
    ''' already have called MoveNext and got True. The .Current(...) lookups are late-bound calls on
    ''' the DataRow indexer. A missing column, or a DBNull in a column converted to Integer or
    ''' Decimal, throws. That is logged and gives Nothing, so list callers can end up holding
    ''' Nothing entries.
    ''' </summary>
    Private Function RiempiStrutturaEffetto(ByVal RigheDati As System.Collections.IEnumerator) As Effetto
        Try
            With RigheDati
                Dim RigaDati As Effetto

                RigaDati = New Effetto
                RigaDati.Stato = CType(.Current("STATO"), String)
                RigaDati.Chiave = CType(.Current("CHIAVE"), Integer)
                RigaDati.DataRegistrazione = CType(.Current("DATAREGISTRAZIONE"), Integer)
                RigaDati.DataDoc = CType(.Current("DATADOC"), Integer)
                RigaDati.NumeroDoc = CType(.Current("NUMERODOC"), String)
                RigaDati.Cliente = CType(.Current("CLIENTE"), String)
                RigaDati.Valuta = CType(.Current("VALUTA"), String)
                RigaDati.Importo = CType(.Current("IMPORTO"), Decimal)
                RigaDati.BancaAppoggio = CType(.Current("BANCAAPPOGGIO"), String)
                RigaDati.BancaCliente = CType(.Current("BANCACLIENTE"), String)
                RigaDati.DataScadenza = CType(.Current("DATASCADENZA"), Integer)
                RigaDati.ChiaveTestataPagamento = CType(.Current("CHIAVETESTATAPAGAMENTO"), Integer)
                RigaDati.Nota = CType(.Current("NOTA"), String)
                ' The stored column value is cast straight to the StatoInvioContabilita enum, so
                ' it must be a value that enum accepts.
                RigaDati.Inviato = CType(.Current("INVIATO"), StatoInvioContabilita)
                RigaDati.PortafoglioRiba = CType(.Current("PORTAFOGLIORIBA"), String)
                RigaDati.KRegCont = CType(.Current("KREGCONT"), Integer)

                Return RigaDati
            End With
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Owns its connection: it opens it here, and the Finally block closes it again if the explicit
    ''' Close is skipped by an exception.
    ''' </summary>
    Public Function PrelevaEffetto(ByVal ChiaveEffetto As Integer) As Effetto
        Dim DBdata As New OdbcConnection

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim Tornare As Effetto
            Tornare = PrelevaEffetto(DBdata, Nothing, ChiaveEffetto)
            DBdata.Close()
            Return Tornare
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Convenience overload for callers that already hold an open connection but no transaction.
    ''' </summary>
    Public Function PrelevaEffetto(ByRef DBdata As OdbcConnection, ByVal ChiaveEffetto As Integer) As Effetto
        Try
            Return PrelevaEffetto(DBdata, Nothing, ChiaveEffetto)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the effect whose CHIAVE equals ChiaveEffetto, or Nothing when no row matches or an
    ''' error occurs. A caller cannot tell those two cases apart.
    ''' </summary>
    Public Function PrelevaEffetto(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveEffetto As Integer) As Effetto
        Try
            Dim Tornare As Effetto
            Dim StringaSelect As String
            Dim CommandRead As OdbcCommand
            Dim AdapterRead As OdbcDataAdapter
            Dim DTread As DataTable
            Dim RigaPiano As System.Collections.IEnumerator

            Tornare = Nothing
            ' The key is an Integer, so CStr yields only digits and sign and can be concatenated
            ' safely. The company goes through the positional ? placeholder instead.
            StringaSelect = "SELECT * FROM dt_scad_eff " & _
                            "WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND " & _
                            "CHIAVE=" & CStr(ChiaveEffetto)
            CommandRead = Nothing
            ' With a transaction the command must be enlisted in it; on a connection that has an
            ' open transaction, ODBC rejects a command that is not enlisted.
            If DBdataTran Is Nothing Then
                CommandRead = New Odbc.OdbcCommand(StringaSelect, DBdata)
            Else
                CommandRead = New Odbc.OdbcCommand(StringaSelect, DBdata, DBdataTran)
            End If
            ' ODBC binds parameters by position, so the name "@DITTA" is only a label. When
            ' Login.Azienda is Nothing the empty string is bound, and then only rows with null or
            ' empty DITTA match.
            CommandRead.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))
            AdapterRead = New Odbc.OdbcDataAdapter(CommandRead)
            DTread = New DataTable
            AdapterRead.Fill(DTread)
            RigaPiano = DTread.Rows.GetEnumerator
            ' Each matching row overwrites Tornare, so if several rows share the key, the last one
            ' read is returned.
            Do While RigaPiano.MoveNext
                Tornare = RiempiStrutturaEffetto(RigaPiano)
            Loop

            Return Tornare
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Same connection handling as the single-key overload. ChiaviEffetti is a comma-separated list
    ''' of integer keys.
    ''' </summary>
    Public Function PrelevaListaEffetti(ByVal ChiaviEffetti As String) As ArrayList
        Dim DBdata As New OdbcConnection

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim Tornare As ArrayList
            Tornare = PrelevaListaEffetti(DBdata, Nothing, ChiaviEffetti)
            DBdata.Close()
            Return Tornare
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    Public Function PrelevaListaEffetti(ByRef DBdata As OdbcConnection, ByVal ChiaviEffetti As String) As ArrayList
        Try
            Return PrelevaListaEffetti(DBdata, Nothing, ChiaviEffetti)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns one Effetto per matching row, in the order the database returns them. It returns
    ''' Nothing if any key fails to parse or the query fails.
    ''' </summary>
    Public Function PrelevaListaEffetti(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaviEffetti As String) As ArrayList
        Try
            Dim Tornare As ArrayList
            Dim StringaSelect As String
            Dim CommandRead As OdbcCommand
            Dim AdapterRead As OdbcDataAdapter
            Dim DTread As DataTable
            Dim RigaPiano As System.Collections.IEnumerator
            Dim ChiaviVerificate As New List(Of String)

            ' Every piece must convert with CInt, which keeps non-numeric text out of the IN list.
            ' For example, "3, 7,12" becomes 3,7,12, because CInt accepts the leading space. An
            ' empty input or a doubled comma gives an empty piece, which throws.
            For Each Chiave As String In ChiaviEffetti.Split(","c)
                ChiaviVerificate.Add(CStr(CInt(Chiave)))
            Next

            Tornare = New ArrayList
            ' For the keys 3,7,12 the filter becomes CHIAVE IN (3,7,12). Keys with no matching row
            ' are simply absent from the result.
            StringaSelect = "SELECT * FROM dt_scad_eff " & _
                            "WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND " & _
                            "CHIAVE IN (" & String.Join(",", ChiaviVerificate) & ")"
            CommandRead = Nothing
            If DBdataTran Is Nothing Then
                CommandRead = New Odbc.OdbcCommand(StringaSelect, DBdata)
            Else
                CommandRead = New Odbc.OdbcCommand(StringaSelect, DBdata, DBdataTran)
            End If
            CommandRead.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))
            AdapterRead = New Odbc.OdbcDataAdapter(CommandRead)
            DTread = New DataTable
            AdapterRead.Fill(DTread)
            RigaPiano = DTread.Rows.GetEnumerator
            Do While RigaPiano.MoveNext
                Tornare.Add(RiempiStrutturaEffetto(RigaPiano))
            Loop

            Return Tornare
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Looks up the effect linked to a payment header key, opening and closing its own connection.
    ''' </summary>
    Public Function PrelevaEffettoDaTestataPagamento(ByVal ChiaveTestataPagamento As Integer) As Effetto
        Dim DBdata As New OdbcConnection

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim Tornare As Effetto
            Tornare = PrelevaEffettoDaTestataPagamento(DBdata, Nothing, ChiaveTestataPagamento)
            DBdata.Close()
            Return Tornare
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    Public Function PrelevaEffettoDaTestataPagamento(ByRef DBdata As OdbcConnection, ByVal ChiaveTestataPagamento As Integer) As Effetto
        Try
            Return PrelevaEffettoDaTestataPagamento(DBdata, Nothing, ChiaveTestataPagamento)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same query pattern as PrelevaEffetto, but filtered on CHIAVETESTATAPAGAMENTO. Again, the
    ''' last matching row wins and no match yields Nothing.
    ''' </summary>
    Public Function PrelevaEffettoDaTestataPagamento(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveTestataPagamento As Integer) As Effetto
        Try
            Dim Tornare As Effetto
            Dim StringaSelect As String
            Dim CommandRead As OdbcCommand
            Dim AdapterRead As OdbcDataAdapter
            Dim DTread As DataTable
            Dim RigaPiano As System.Collections.IEnumerator

            Tornare = Nothing
            StringaSelect = "SELECT * FROM dt_scad_eff " & _
                            "WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND " & _
                            "CHIAVETESTATAPAGAMENTO=" & CStr(ChiaveTestataPagamento)
            CommandRead = Nothing
            If DBdataTran Is Nothing Then
                CommandRead = New Odbc.OdbcCommand(StringaSelect, DBdata)
            Else
                CommandRead = New Odbc.OdbcCommand(StringaSelect, DBdata, DBdataTran)
            End If
            CommandRead.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))
            AdapterRead = New Odbc.OdbcDataAdapter(CommandRead)
            DTread = New DataTable
            AdapterRead.Fill(DTread)
            RigaPiano = DTread.Rows.GetEnumerator
            ' If several effects point to the same payment header, only the last one read survives
            ' this loop.
            Do While RigaPiano.MoveNext
                Tornare = RiempiStrutturaEffetto(RigaPiano)
            Loop

            Return Tornare
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Looks up the effect by its KREGCONT value, opening and closing its own connection.
    ''' </summary>
    Public Function PrelevaEffettoDaKRegContabile(ByVal KRegCont As Integer) As Effetto
        Dim DBdata As New OdbcConnection

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim Tornare As Effetto
            Tornare = PrelevaEffettoDaKRegContabile(DBdata, Nothing, KRegCont)
            DBdata.Close()
            Return Tornare
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    Public Function PrelevaEffettoDaKRegContabile(ByRef DBdata As OdbcConnection, ByVal KRegCont As Integer) As Effetto
        Try
            Return PrelevaEffettoDaKRegContabile(DBdata, Nothing, KRegCont)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function PrelevaEffettoDaKRegContabile(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal KRegCont As Integer) As Effetto
        Try
            Dim Tornare As Effetto
            Dim StringaSelect As String
            Dim CommandRead As OdbcCommand
            Dim AdapterRead As OdbcDataAdapter
            Dim DTread As DataTable
            Dim RigaPiano As System.Collections.IEnumerator

            Tornare = Nothing
            ' KRegCont is an Integer joined with &, so the implicit conversion yields digits only.
            ' For example, 58 gives KREGCONT=58.
            StringaSelect = "SELECT * FROM dt_scad_eff " & _
                            "WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND " & _
                            "KREGCONT=" & KRegCont
            CommandRead = Nothing
            If DBdataTran Is Nothing Then
                CommandRead = New Odbc.OdbcCommand(StringaSelect, DBdata)
            Else
                CommandRead = New Odbc.OdbcCommand(StringaSelect, DBdata, DBdataTran)
            End If
            CommandRead.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))
            AdapterRead = New Odbc.OdbcDataAdapter(CommandRead)
            DTread = New DataTable
            AdapterRead.Fill(DTread)
            RigaPiano = DTread.Rows.GetEnumerator
            ' As in the other single-result lookups, the last matching row is the one returned.
            Do While RigaPiano.MoveNext
                Tornare = RiempiStrutturaEffetto(RigaPiano)
            Loop

            Return Tornare
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#End Region

#Region "Calcolo effetti da scadenze"

    ''' <summary>
    ''' Returns directly from inside Try; the Finally block still runs and closes the connection
    ''' afterwards.
    ''' </summary>
    Public Function PrelevaListaChiaviScadDaEffetto(ByVal ChiaveEffetto As Integer) As String
        Dim DBdata As New OdbcConnection

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Return PrelevaListaChiaviScadDaEffetto(DBdata, Nothing, ChiaveEffetto)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    Public Function PrelevaListaChiaviScadDaEffetto(ByRef DBdata As OdbcConnection, ByVal ChiaveEffetto As Integer) As String
        Try
            Return PrelevaListaChiaviScadDaEffetto(DBdata, Nothing, ChiaveEffetto)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Builds a comma-separated string of the CHIAVE values in dt_scad whose CHIAVEEFFETTO equals
    ''' the given key. It returns "" when nothing matches and Nothing on error.
    ''' </summary>
    Public Function PrelevaListaChiaviScadDaEffetto(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveEffetto As Integer) As String
        Try
            Dim Tornare As String
            Dim StringaSelect As String
            Dim CommandRead As OdbcCommand
            Dim AdapterRead As OdbcDataAdapter
            Dim DTread As DataTable
            Dim RigaPiano As System.Collections.IEnumerator

            Tornare = ""
            StringaSelect = "SELECT CHIAVE FROM dt_scad " & _
                            "WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND " & _
                            "CHIAVEEFFETTO=" & CStr(ChiaveEffetto)
            CommandRead = Nothing
            If DBdataTran Is Nothing Then
                CommandRead = New Odbc.OdbcCommand(StringaSelect, DBdata)
            Else
                CommandRead = New Odbc.OdbcCommand(StringaSelect, DBdata, DBdataTran)
            End If
            CommandRead.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))
            AdapterRead = New Odbc.OdbcDataAdapter(CommandRead)
            DTread = New DataTable
            AdapterRead.Fill(DTread)
            RigaPiano = DTread.Rows.GetEnumerator
            Do While RigaPiano.MoveNext
                ' Appends a comma after every key, so for rows 4 and 9 the text becomes "4,9,".
                ' The trailing comma is removed below.
                Tornare &= RigaPiano.Current("CHIAVE") & ","
            Loop
            ' Trim followed by TrimEnd turns "4,9," into "4,9". When there are no rows the string
            ' stays "" and this branch is skipped.
            If Tornare.Trim.EndsWith(",") Then
                Tornare = Tornare.Trim.TrimEnd(","c)
            End If

            Return Tornare
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Owns its connection like the other parameterless overloads and returns the rows linked to
    ''' the effect as a list.
    ''' </summary>
    Public Function PrelevaListaScadenzeDaEffetto(ByVal ChiaveEffetto As Integer) As ArrayList
        Dim DBdata As New OdbcConnection

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim Tornare As ArrayList
            Tornare = PrelevaListaScadenzeDaEffetto(DBdata, Nothing, ChiaveEffetto)
            DBdata.Close()
            Return Tornare
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    Public Function PrelevaListaScadenzeDaEffetto(ByRef DBdata As OdbcConnection, ByVal ChiaveEffetto As Integer) As ArrayList
        Try
            Return PrelevaListaScadenzeDaEffetto(DBdata, Nothing, ChiaveEffetto)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Same query as PrelevaListaChiaviScadDaEffetto, but it selects every column, and each row is
    ''' turned into an entry by RiempiStrutturaScadenza. An empty ArrayList means no dt_scad row
    ''' references the effect.
    ''' </summary>
    Public Function PrelevaListaScadenzeDaEffetto(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveEffetto As Integer) As ArrayList
        Try
            Dim Tornare As ArrayList
            Dim StringaSelect As String
            Dim CommandRead As OdbcCommand
            Dim AdapterRead As OdbcDataAdapter
            Dim DTread As DataTable
            Dim RigaPiano As System.Collections.IEnumerator

            Tornare = New ArrayList
            StringaSelect = "SELECT * FROM dt_scad " & _
                            "WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND " & _
                            "CHIAVEEFFETTO=" & CStr(ChiaveEffetto)
            CommandRead = Nothing
            If DBdataTran Is Nothing Then
                CommandRead = New Odbc.OdbcCommand(StringaSelect, DBdata)
            Else
                CommandRead = New Odbc.OdbcCommand(StringaSelect, DBdata, DBdataTran)
            End If
            CommandRead.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))
            AdapterRead = New Odbc.OdbcDataAdapter(CommandRead)
            DTread = New DataTable
            AdapterRead.Fill(DTread)
            RigaPiano = DTread.Rows.GetEnumerator
            ' The enumerator is passed positioned on the current row, the same way
            ' RiempiStrutturaEffetto receives it.
            Do While RigaPiano.MoveNext
                Tornare.Add(RiempiStrutturaScadenza(RigaPiano))
            Loop

            Return Tornare
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection and hands the work, with ListaEffetti passed by reference, to the
    ''' overload that also takes a transaction. That overload's False result is converted into an
    ''' exception, so it is logged before False is returned here.
    ''' </summary>
    Public Function CalcolaEffettiDaScadenze(ByRef ListaEffetti As ArrayList, ByVal ChiaviScadenze As String, ByVal DataEffetti As Integer, ByVal PortafoglioRIBA As String, ByVal RaggruppaEffetti As ModalitaRaggruppamentoScad) As Boolean
        Dim DBdata As New OdbcConnection

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            If Not CalcolaEffettiDaScadenze(DBdata, Nothing, ListaEffetti, ChiaviScadenze, DataEffetti, PortafoglioRIBA, RaggruppaEffetti) Then
                ' The scadenze keys are put into the exception message so that the logged record
                ' shows which input failed.
                Throw New Exception("er_CalcolaEffettiDaScadenze_" & ChiaviScadenze)
            End If
            DBdata.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Same contract as the overload above, but it runs on the caller's open connection with no
    ''' transaction and leaves the connection open.
    ''' </summary>
    Public Function CalcolaEffettiDaScadenze(ByRef DBdata As OdbcConnection, ByRef ListaEffetti As ArrayList, ByVal ChiaviScadenze As String, ByVal DataEffetti As Integer, ByVal PortafoglioRIBA As String, ByVal RaggruppaEffetti As ModalitaRaggruppamentoScad) As Boolean
        Try
            If Not CalcolaEffettiDaScadenze(DBdata, Nothing, ListaEffetti, ChiaviScadenze, DataEffetti, PortafoglioRIBA, RaggruppaEffetti) Then
                Throw New Exception("er_CalcolaEffettiDaScadenze_" & ChiaviScadenze)
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region

End Class
