' Reads request rows from the dt_rich table over ODBC and turns each into a Richiesta object,
' optionally with its notes attached. Each query comes in three overloads. One opens and closes
' its own connection from the login's company connection string. One takes an already open
' connection and passes no transaction. One takes a connection plus an optional transaction and
' runs the actual SELECT. That last overload fills a DataTable, walks its rows with an enumerator
' and hands each current row to RiempiStrutturaRichiesta, which maps columns and single-letter
' codes onto Richiesta fields. Every public method logs any exception with the login's user
' through the shared TelnoVan helper and returns Nothing instead of throwing.
Imports System.Data.Odbc
Imports TelnoVan

Partial Public Class FunzioniRichieste

    ''' <summary>
    ''' Supplies the connection string for every self-connecting overload and the user recorded with
    ''' each logged error.
    ''' </summary>
    Private Login As TelnoVan.TelnoVan.StrutturaLogin
    ''' <summary>
    ''' Built from the same login in the constructor. It is used here for error logging and for
    ''' ValidateString on text placed into SQL.
    ''' </summary>
    Private Utility As TelnoVan.TelnoVan

    ''' <summary>
    ''' Both fields are set here and nowhere else in this class, so the login passed in fixes the
    ''' database and the log user for the object's whole lifetime.
    ''' </summary>
    Public Sub New(ByVal LoginValue As TelnoVan.TelnoVan.StrutturaLogin)
        Login = LoginValue
        Utility = New TelnoVan.TelnoVan(Login)
    End Sub

#Region "Metodi Privati"


    ''' <summary>
    ''' Builds one Richiesta from the row the enumerator currently points at, so the caller must
    ''' already have called MoveNext and got True. Any exception while reading columns is logged and
    ''' Nothing is returned, and the list queries then add that Nothing to their result.
    ''' </summary>
    Private Function RiempiStrutturaRichiesta(ByVal RigheDati As IEnumerator, ByVal ArrayNote As ArrayList) As Richiesta
        Try
            Dim Dati As New Richiesta

            Dati.Chiave = RigheDati.Current("CHIAVE")
            Dati.Prodotto = RigheDati.Current("PRODOTTO")
            Dati.UnitaMisura = RigheDati.Current("UM")
            Dati.Quantita = RigheDati.Current("QUANTITA")
            ' Set before the code is read, so a blank or unrecognised TIPORICHIESTA leaves the
            ' request as PerCommessa.
            Dati.TipoRichiesta = TipoRichiesta.PerCommessa
            ' Concatenating with "" yields a string that can then be trimmed and uppercased, so a
            ' stored " c " still matches "C".
            Select Case (RigheDati.Current("TIPORICHIESTA") & "").ToString.Trim.ToUpper
                Case "C" : Dati.TipoRichiesta = TipoRichiesta.PerCommessa
                Case "V" : Dati.TipoRichiesta = TipoRichiesta.PerVendita
                Case "T" : Dati.TipoRichiesta = TipoRichiesta.PerContoLavoro
                Case "P" : Dati.TipoRichiesta = TipoRichiesta.PerProduzione
            End Select

            Dati.ChiaveDettaglioRigaCommessa = RigheDati.Current("CHIAVEDETTAGLIORIGACOMMESSA")
            Dati.CodiceCommessa = RigheDati.Current("CODICECOMMESSA")
            Dati.ProdottoInCommessa = RigheDati.Current("PRODOTTOINCOMMESSA")

            Dati.ChiaveOrdine = RigheDati.Current("CHIAVEORDINE")
            Dati.ChiaveRigaOrdine = RigheDati.Current("CHIAVERIGAORDINE")

            Dati.CodiceElemento = RigheDati.Current("CODICEELEMENTO")

            ' There is no Case Else here, so an unrecognised code leaves AvanzamentoOrdine at
            ' whatever value a new Richiesta starts with.
            Select Case (RigheDati.Current("AVANZAMENTOORDINE") & "").ToString.Trim.ToUpper
                Case "C" : Dati.AvanzamentoOrdine = AvanzamentoOrdine.Completata
                Case "P" : Dati.AvanzamentoOrdine = AvanzamentoOrdine.Parziale
                Case "N" : Dati.AvanzamentoOrdine = AvanzamentoOrdine.NonIniziata
                Case "T" : Dati.AvanzamentoOrdine = AvanzamentoOrdine.RigheInTransito
            End Select

            Dati.QuantitaInOrdine = RigheDati.Current("QUANTITAINORDINE")
            Dati.DataArrivoEffettivo = RigheDati.Current("DATAARRIVOEFFETTIVO")

            ' Unlike order progress, billing progress falls back to NonIniziata for blank or
            ' unknown codes; for example "X" becomes NonIniziata.
            Select Case (RigheDati.Current("AVANZAMENTOBOLLETTAZIONE") & "").ToString.Trim.ToUpper
                Case "C" : Dati.AvanzamentoBollettazione = FunzioniDDTFornitore.AvanzamentoDDTFornitore.Completata
                Case "P" : Dati.AvanzamentoBollettazione = FunzioniDDTFornitore.AvanzamentoDDTFornitore.Parziale
                Case "N" : Dati.AvanzamentoBollettazione = FunzioniDDTFornitore.AvanzamentoDDTFornitore.NonIniziata
                Case Else : Dati.AvanzamentoBollettazione = FunzioniDDTFornitore.AvanzamentoDDTFornitore.NonIniziata
            End Select

            Dati.QuantitaRicevuta = RigheDati.Current("QUANTITARICEVUTA")
            Dati.UtenteCreazione = RigheDati.Current("UTENTECREAZIONE")
            Dati.DataCreazione = RigheDati.Current("DATACREAZIONE")
            Dati.QuantitaInOrdineInTransito = RigheDati.Current("QUANTITAINORDINEINTRANSITO")

            ' Same fallback as billing: anything other than C, P or N becomes NonIniziata.
            Select Case (RigheDati.Current("AVANZAMENTOFATTURAZIONE") & "").ToString.Trim.ToUpper
                Case "C" : Dati.AvanzamentoFatturazione = FunzioniFattureFornitore.AvanzamentoFatturaFornitore.Completata
                Case "P" : Dati.AvanzamentoFatturazione = FunzioniFattureFornitore.AvanzamentoFatturaFornitore.Parziale
                Case "N" : Dati.AvanzamentoFatturazione = FunzioniFattureFornitore.AvanzamentoFatturaFornitore.NonIniziata
                Case Else : Dati.AvanzamentoFatturazione = FunzioniFattureFornitore.AvanzamentoFatturaFornitore.NonIniziata
            End Select

            Dati.QuantitaEvasa = RigheDati.Current("QUANTITAEVASA")
            Dati.LineaProduzione = RigheDati.Current("LINEAPRODUZIONE")
            Dati.DataEvasione = RigheDati.Current("DATAEVASIONE")
            Dati.SettimanaEvasione = RigheDati.Current("SETTIMANAEVASIONE")
            Dati.AnnoEvasione = RigheDati.Current("ANNOEVASIONE")

            ' ArrayList.Clone makes a shallow copy, so a later Add or Remove on the caller's list
            ' does not change this request's note list. When notes were not requested, ListaNote
            ' is left as a new Richiesta has it.
            If Not ArrayNote Is Nothing Then Dati.ListaNote = ArrayNote.Clone

            Return Dati

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

#End Region

#Region "Metodi Pubblici"

    ''' <summary>
    ''' Self-contained lookup by key: it opens a connection from Login.DBAziendaString, delegates
    ''' with no transaction, then closes the connection. The Finally block is what closes the
    ''' connection on the error path, because the Close after the call is skipped when an exception
    ''' is thrown.
    ''' </summary>
    Public Function RecuperaRichiesta(ByVal Chiave As Integer, ByVal RecuperaNote As Boolean, ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota) As Richiesta

        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim Risultato As Richiesta
            Risultato = RecuperaRichiesta(DBdata, Nothing, Chiave, RecuperaNote, ModalitaRecuperaNote)
            DBdata.Close()

            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            ' The state check avoids closing a second time a connection already closed on the
            ' normal path.
            If Not DBdata.State = ConnectionState.Closed Then DBdata.Close()
        End Try

    End Function

    ''' <summary>
    ''' Uses a connection the caller has already opened and keeps open, with no transaction. Notes
    ''' default to off, and to Html mode when they are requested.
    ''' </summary>
    Public Function RecuperaRichiesta(ByRef DBdata As OdbcConnection, ByVal Chiave As Integer, Optional ByVal RecuperaNote As Boolean = False, Optional ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html) As Richiesta

        Try

            Return RecuperaRichiesta(DBdata, Nothing, Chiave, RecuperaNote, ModalitaRecuperaNote)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing

        End Try

    End Function

    ''' <summary>
    ''' Core key lookup. If no row matches, it returns the empty Richiesta created at the start, not
    ''' Nothing. If several rows share the key, each is built in turn and only the last one is
    ''' returned.
    ''' </summary>
    Public Function RecuperaRichiesta(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer, Optional ByVal RecuperaNote As Boolean = False, Optional ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html) As Richiesta

        Try
            Dim Dati As New Richiesta
            Dim Statement As String
            Dim Adapter As Odbc.OdbcDataAdapter
            Dim Command As Odbc.OdbcCommand
            Dim Table As DataTable
            Dim Rows As IEnumerator

            ' Chiave is an Integer, so its text is only digits and an optional minus sign; for
            ' example 15 gives "SELECT * FROM dt_rich WHERE CHIAVE=15". Unlike the list queries,
            ' no STATO filter is applied.
            Statement = "SELECT * FROM dt_rich" & _
                        " WHERE CHIAVE=" & Chiave
            Command = Nothing
            ' When the caller supplies a transaction, the command is enlisted in it, so the read
            ' runs inside that transaction on the same connection.
            If DBdataTran Is Nothing Then
                Command = New OdbcCommand(Statement, DBdata)
            Else
                Command = New OdbcCommand(Statement, DBdata, DBdataTran)
            End If
            Adapter = New OdbcDataAdapter(Command)
            Table = New DataTable
            Adapter.Fill(Table)
            Rows = Table.Rows.GetEnumerator()

            While Rows.MoveNext
                Dim ListaNote As ArrayList = Nothing
                If RecuperaNote = True Then
                    ' Notes are read per row, using the same connection and transaction and keyed
                    ' by the row's CHIAVE, before the row is converted.
                    ListaNote = RecuperaNoteRichiesta(DBdata, DBdataTran, Rows.Current("CHIAVE"), ModalitaRecuperaNote)
                End If
                Dati = RiempiStrutturaRichiesta(Rows, ListaNote)
            End While

            Return Dati
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Self-connecting variant of the element search, with the same open, delegate and close
    ''' pattern as the single-key lookup, including the Finally close.
    ''' </summary>
    Public Function RecuperaRichieste(ByVal TipoElemento As String, ByVal CodiceElemento As String, ByVal RecuperaNote As Boolean, ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota) As ArrayList

        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim Risultato As ArrayList
            Risultato = RecuperaRichieste(DBdata, Nothing, TipoElemento, CodiceElemento, RecuperaNote, ModalitaRecuperaNote)
            DBdata.Close()
            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If Not DBdata.State = ConnectionState.Closed Then DBdata.Close()
        End Try

    End Function

    ''' <summary>
    ''' Caller-owned open connection, with no transaction.
    ''' </summary>
    Public Function RecuperaRichieste(ByRef DBdata As OdbcConnection, ByVal TipoElemento As String, ByVal CodiceElemento As String, ByVal RecuperaNote As Boolean, ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota) As ArrayList

        Try

            Return RecuperaRichieste(DBdata, Nothing, TipoElemento, CodiceElemento, RecuperaNote, ModalitaRecuperaNote)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing

        End Try

    End Function

    ''' <summary>
    ''' Returns every request for one element type and code whose STATO is an empty string. An empty
    ''' ArrayList means nothing matched; Nothing means the query or a conversion setup step threw.
    ''' </summary>
    Public Function RecuperaRichieste(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal TipoElemento As String, ByVal CodiceElemento As String, ByVal RecuperaNote As Boolean, ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota) As ArrayList

        Try
            Dim Lista As New ArrayList
            Dim Statement As String
            Dim Adapter As Odbc.OdbcDataAdapter
            Dim Command As Odbc.OdbcCommand
            Dim Table As DataTable
            Dim Rows As IEnumerator

            ' STATO='' does not match rows where STATO is NULL, because an SQL comparison with
            ' NULL is never true; only the order search further down also accepts NULL. Both text
            ' values go through Utility.ValidateString before being placed between quotes.
            Statement = "SELECT * " & _
                        "FROM dt_rich" & _
                        " WHERE STATO=''" & _
                        " AND TIPOELEMENTO='" & Utility.ValidateString(TipoElemento) & "' AND " & _
                                               "CODICEELEMENTO='" & Utility.ValidateString(CodiceElemento) & "'"

            Command = Nothing
            If DBdataTran Is Nothing Then
                Command = New OdbcCommand(Statement, DBdata)
            Else
                Command = New OdbcCommand(Statement, DBdata, DBdataTran)
            End If
            Adapter = New OdbcDataAdapter(Command)
            Table = New DataTable
            Adapter.Fill(Table)
            Rows = Table.Rows.GetEnumerator()

            While Rows.MoveNext
                Dim ListaNote As ArrayList = Nothing
                If RecuperaNote = True Then
                    ListaNote = RecuperaNoteRichiesta(DBdata, DBdataTran, Rows.Current("CHIAVE"), ModalitaRecuperaNote)
                End If
                ' A row that fails conversion is added as Nothing, so code iterating this list can
                ' meet Nothing entries.
                Lista.Add(RiempiStrutturaRichiesta(Rows, ListaNote))
            End While

            Return Lista
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Self-connecting variant of the search by commessa code and detail-row key; it opens,
    ''' delegates with no transaction and closes in Finally.
    ''' </summary>
    Public Function RecuperaRichiesteDaChiaveDettaglioRigaCommessa(ByVal CodiceCommessa As String, ByVal ChiaveDettaglioRigaCommessa As Integer, ByVal RecuperaNote As Boolean, ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota) As ArrayList

        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim Risultato As ArrayList
            Risultato = RecuperaRichiesteDaChiaveDettaglioRigaCommessa(DBdata, Nothing, CodiceCommessa, ChiaveDettaglioRigaCommessa, RecuperaNote, ModalitaRecuperaNote)
            DBdata.Close()
            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If Not DBdata.State = ConnectionState.Closed Then DBdata.Close()
        End Try

    End Function

    ''' <summary>
    ''' Caller-owned open connection, with no transaction.
    ''' </summary>
    Public Function RecuperaRichiesteDaChiaveDettaglioRigaCommessa(ByRef DBdata As OdbcConnection, ByVal CodiceCommessa As String, ByVal ChiaveDettaglioRigaCommessa As Integer, ByVal RecuperaNote As Boolean, ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota) As ArrayList

        Try

            Return RecuperaRichiesteDaChiaveDettaglioRigaCommessa(DBdata, Nothing, CodiceCommessa, ChiaveDettaglioRigaCommessa, RecuperaNote, ModalitaRecuperaNote)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing

        End Try

    End Function

    ''' <summary>
    ''' Lists requests with an empty STATO that match both the commessa code and the detail key. For
    ''' example, ("C01", 7), with a code that ValidateString leaves unchanged, appends " AND
    ''' CODICECOMMESSA='C01' AND CHIAVEDETTAGLIORIGACOMMESSA=7".
    ''' </summary>
    Public Function RecuperaRichiesteDaChiaveDettaglioRigaCommessa(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceCommessa As String, ByVal ChiaveDettaglioRigaCommessa As Integer, ByVal RecuperaNote As Boolean, ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota) As ArrayList

        Try
            Dim Lista As New ArrayList
            Dim Statement As String
            Dim Adapter As Odbc.OdbcDataAdapter
            Dim Command As Odbc.OdbcCommand
            Dim Table As DataTable
            Dim Rows As IEnumerator

            Statement = "SELECT * FROM dt_rich" & _
                        " WHERE STATO=''"
            Statement &= " AND CODICECOMMESSA='" & Utility.ValidateString(CodiceCommessa) & "'"
            Statement &= " AND CHIAVEDETTAGLIORIGACOMMESSA=" & ChiaveDettaglioRigaCommessa

            Command = Nothing
            If DBdataTran Is Nothing Then
                Command = New OdbcCommand(Statement, DBdata)
            Else
                Command = New OdbcCommand(Statement, DBdata, DBdataTran)
            End If
            Adapter = New OdbcDataAdapter(Command)
            Table = New DataTable
            Adapter.Fill(Table)
            Rows = Table.Rows.GetEnumerator()

            While Rows.MoveNext
                Dim ListaNote As ArrayList = Nothing
                If RecuperaNote = True Then
                    ListaNote = RecuperaNoteRichiesta(DBdata, DBdataTran, Rows.Current("CHIAVE"), ModalitaRecuperaNote)
                End If
                Lista.Add(RiempiStrutturaRichiesta(Rows, ListaNote))
            End While

            Return Lista
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Self-contained variant: it opens and closes its own connection around the transactional
    ''' overload.
    ''' </summary>
    Public Function RecuperaRichiesteDaChiaveRigaOrdineRichiesta(ByVal TipoOrdine As TelnoVan.TelnoVan.TipoOrdine, ByVal ChiaveRigaOrdine As Integer, ByVal RecuperaNote As Boolean, ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota) As ArrayList

        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim Risultato As ArrayList
            Risultato = RecuperaRichiesteDaChiaveRigaOrdineRichiesta(DBdata, Nothing, TipoOrdine, ChiaveRigaOrdine, RecuperaNote, ModalitaRecuperaNote)
            DBdata.Close()
            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If Not DBdata.State = ConnectionState.Closed Then DBdata.Close()
        End Try

    End Function

    ''' <summary>
    ''' Caller-owned connection, with no transaction. RecuperaNote and the note mode must be passed
    ''' explicitly here, although the core overload makes them optional.
    ''' </summary>
    Public Function RecuperaRichiesteDaChiaveRigaOrdineRichiesta(ByRef DBdata As OdbcConnection, ByVal TipoOrdine As TelnoVan.TelnoVan.TipoOrdine, ByVal ChiaveRigaOrdine As Integer, ByVal RecuperaNote As Boolean, ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota) As ArrayList

        Try

            Return RecuperaRichiesteDaChiaveRigaOrdineRichiesta(DBdata, Nothing, TipoOrdine, ChiaveRigaOrdine, RecuperaNote, ModalitaRecuperaNote)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing

        End Try

    End Function

    ''' <summary>
    ''' Finds the requests linked to an order, with the filter chosen by TipoOrdine. Unlike the
    ''' other list queries, STATO may be NULL or empty. Notes default to off, with mode Nessuna.
    ''' </summary>
    Public Function RecuperaRichiesteDaChiaveRigaOrdineRichiesta(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal TipoOrdine As TelnoVan.TelnoVan.TipoOrdine, ByVal ChiaveRigaOrdine As Integer, Optional ByVal RecuperaNote As Boolean = False, Optional ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Nessuna) As ArrayList

        Try
            Dim Lista As New ArrayList
            Dim Statement As String
            Dim Adapter As Odbc.OdbcDataAdapter
            Dim Command As Odbc.OdbcCommand
            Dim Table As DataTable
            Dim Rows As IEnumerator

            '/ Converto i parametri in funzione del tipo di ordine richiesto
            Statement = "SELECT * FROM dt_rich" & _
                        " WHERE (STATO IS NULL OR STATO='')"
            ' The request-type letters match those decoded in RiempiStrutturaRichiesta: T is
            ' PerContoLavoro, P is PerProduzione and V is PerVendita. A TipoOrdine not listed here
            ' adds no condition, so every request with an empty or NULL STATO is returned.
            Select Case TipoOrdine
                Case TelnoVan.TelnoVan.TipoOrdine.OrdineInTransito
                    Statement &= " AND TIPORICHIESTA='T'"
                    Statement &= " AND CHIAVERIGAORDINE=" & ChiaveRigaOrdine
                ' For this order type the value is compared with CHIAVEORDINE, the order key,
                ' rather than the order-row key; for example 42 appends " AND TIPORICHIESTA='P'
                ' AND CHIAVEORDINE=42".
                Case TelnoVan.TelnoVan.TipoOrdine.OrdineLavorazione
                    Statement &= " AND TIPORICHIESTA='P'"
                    Statement &= " AND CHIAVEORDINE=" & ChiaveRigaOrdine
                Case TelnoVan.TelnoVan.TipoOrdine.OrdineVendita
                    Statement &= " AND TIPORICHIESTA='V'"
                    Statement &= " AND CHIAVERIGAORDINE=" & ChiaveRigaOrdine
                ' No type letter is added, so requests of any TIPORICHIESTA tied to that order row
                ' are returned.
                Case TelnoVan.TelnoVan.TipoOrdine.EvasioneFornitore
                    Statement &= " AND CHIAVERIGAORDINE=" & ChiaveRigaOrdine
            End Select

            Command = Nothing
            ' Same transaction enlistment as the other core queries, so the read can see work done
            ' earlier in the caller's transaction.
            If DBdataTran Is Nothing Then
                Command = New OdbcCommand(Statement, DBdata)
            Else
                Command = New OdbcCommand(Statement, DBdata, DBdataTran)
            End If
            Adapter = New OdbcDataAdapter(Command)
            Table = New DataTable
            Adapter.Fill(Table)
            Rows = Table.Rows.GetEnumerator()

            While Rows.MoveNext
                Dim ListaNote As ArrayList = Nothing
                If RecuperaNote = True Then
                    ListaNote = RecuperaNoteRichiesta(DBdata, DBdataTran, Rows.Current("CHIAVE"), ModalitaRecuperaNote)
                End If
                Lista.Add(RiempiStrutturaRichiesta(Rows, ListaNote))
            End While

            ' An empty list means nothing matched; Nothing is returned only after a logged
            ' exception.
            Return Lista
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

#End Region

End Class
