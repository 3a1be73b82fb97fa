' Reads the rows of a transport delivery note (DDT) from the dt_ddttra_rows table and inserts new
' rows into it. Both readers fill one OdbcCommand, load the result into a DataTable, and turn each
' DataRow into a row structure with RiempiStrutturaRigaDDT, optionally attaching notes from
' RecuperaNoteRigaDDT. List filters become positional ODBC parameters through
' AggiungiParametriLista, so parameters must be added in the same order as their ? markers. The
' insert overloads that take no connection open their own connection and transaction, delegate to
' an overload that takes connections, and commit only when that overload returns a positive row
' key; otherwise they roll back and return -1.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniDDTTrasporto

    ''' <summary>
    ''' Returns the active rows of one note, ordered by NUMERORIGA, or Nothing if anything fails; a
    ''' note with no rows gives an empty list. The caller owns DBdata and DBdataTran; a Nothing
    ''' transaction runs the command outside any transaction.
    ''' </summary>
    Public Function RecuperaRigheDDTTrasporto(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveDDT As Integer, _
                                              ByVal RecuperaNote As Boolean, ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota, _
                                              Optional ByVal FiltroTipoRiga As String = "") As ArrayList
        Dim ArrayRigheDDT As New ArrayList

        Try

            Dim ODcmd As OdbcCommand = Nothing
            ' The command must be bound to the open transaction when there is one, because ODBC
            ' rejects commands on a connection that has a pending transaction they are not part
            ' of.
            If DBdataTran Is Nothing Then
                ODcmd = New OdbcCommand("", DBdata)
            Else
                ODcmd = New OdbcCommand("", DBdata, DBdataTran)
            End If

            ' ChiaveDDT is an Integer, so it is concatenated into the text. Only the row-type
            ' values become parameters. Unlike the list-based reader, this one matches STATO=''
            ' only, so rows whose STATO is NULL are left out.
            Dim Sql As String = "SELECT * FROM dt_ddttra_rows WHERE STATO='' AND CHIAVEDDT=" & ChiaveDDT
            ' The filter is skipped on an empty string. A value such as "'A','B'" becomes
            ' "TIPORIGA IN (?,?)" with the parameters "A" and "B".
            If Not FiltroTipoRiga = "" Then Sql = Sql & " AND TIPORIGA IN (" & AggiungiParametriLista(ODcmd, FiltroTipoRiga, "TIPORIGA") & ")"
            Sql = Sql & " ORDER BY NUMERORIGA"
            ODcmd.CommandText = Sql

            Dim ODda As New OdbcDataAdapter(ODcmd)
            Dim DTrighe As New DataTable
            ODda.Fill(DTrighe)

            For Each R As DataRow In DTrighe.Rows
                Dim ArrayNote As ArrayList = Nothing
                ' Notes are read row by row on the same connection and transaction, so one extra
                ' query runs for each row when RecuperaNote is True.
                If RecuperaNote Then ArrayNote = RecuperaNoteRigaDDT(DBdata, DBdataTran, R.Item("CHIAVE"), ModalitaRecuperaNote)
                ArrayRigheDDT.Add(RiempiStrutturaRigaDDT(R, ArrayNote))
            Next
            Return ArrayRigheDDT
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection from Login.DBAziendaString, runs the list-based read with no
    ''' transaction, and closes the connection. The Finally block closes it again on the error path.
    ''' Returns Nothing on failure.
    ''' </summary>
    Public Function RecuperaRigheDDTTrasportoDaListaChiavi(ByVal ListaChiavi As String, ByVal RecuperaNote As Boolean, _
                                                           ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota, Optional ByVal FiltroTipoRiga As String = "") As ArrayList
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim Risultato As ArrayList = Me.RecuperaRigheDDTTrasportoDaListaChiavi(DBdata, Nothing, ListaChiavi, RecuperaNote, ModalitaRecuperaNote, FiltroTipoRiga)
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
    ''' Wrapper for a caller that already has an open connection but no transaction. It neither
    ''' opens nor closes DBdata.
    ''' </summary>
    Public Function RecuperaRigheDDTTrasportoDaListaChiavi(ByRef DBdata As OdbcConnection, ByVal ListaChiavi As String, ByVal RecuperaNote As Boolean, _
                                                           ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota, Optional ByVal FiltroTipoRiga As String = "") As ArrayList
        Try

            Return Me.RecuperaRigheDDTTrasportoDaListaChiavi(DBdata, Nothing, ListaChiavi, RecuperaNote, ModalitaRecuperaNote, FiltroTipoRiga)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the active rows whose CHIAVE appears in ListaChiavi, a comma-separated list. Rows
    ''' match when DITTA is empty, NULL or equal to Login.Azienda, and STATO is NULL or empty. No
    ''' ORDER BY is applied, so the row order is whatever the database returns.
    ''' </summary>
    Public Function RecuperaRigheDDTTrasportoDaListaChiavi(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ListaChiavi As String, _
                                                           ByVal RecuperaNote As Boolean, ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota, Optional ByVal FiltroTipoRiga As String = "") As ArrayList
        Dim ArrayRigheDDT As New ArrayList

        Try

            Dim ODcmd As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                ODcmd = New OdbcCommand("", DBdata)
            Else
                ODcmd = New OdbcCommand("", DBdata, DBdataTran)
            End If
            ' ODBC parameters are positional, so @DITTA must be added before the list parameters:
            ' its ? comes first in the WHERE clause, ahead of the TIPORIGA and then CHIAVE markers
            ' added below.
            ODcmd.Parameters.AddWithValue("@DITTA", Login.Azienda)

            Dim Sql As String = "SELECT * FROM dt_ddttra_rows WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='')"
            ' The TIPORIGA parameters are appended before the CHIAVE ones, matching the order
            ' their IN lists appear in the SQL.
            If Not FiltroTipoRiga = "" Then Sql = Sql & " AND TIPORIGA IN (" & AggiungiParametriLista(ODcmd, FiltroTipoRiga, "TIPORIGA") & ")"
            ' ListaChiavi is always expanded, even when empty. An empty string splits into one
            ' blank element, giving "CHIAVE IN (?)" with an empty-string value.
            Sql = Sql & " AND CHIAVE IN (" & AggiungiParametriLista(ODcmd, ListaChiavi, "CHIAVE") & ")"
            ODcmd.CommandText = Sql

            Dim ODda As New OdbcDataAdapter(ODcmd)
            Dim DTrighe As New DataTable
            ODda.Fill(DTrighe)

            For Each R As DataRow In DTrighe.Rows
                Dim ArrayNote As ArrayList = Nothing
                If RecuperaNote Then ArrayNote = RecuperaNoteRigaDDT(DBdata, DBdataTran, R.Item("CHIAVE"), ModalitaRecuperaNote)
                ArrayRigheDDT.Add(RiempiStrutturaRigaDDT(R, ArrayNote))
            Next
            Return ArrayRigheDDT
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Adds one parameter to ODcmd for each comma-separated element of Lista and returns the
    ''' matching "?,?,..." placeholder text. The names (Prefisso plus a running index) only label
    ''' the parameters; binding follows the order they are added. Elements are split on every comma,
    ''' so a quoted value that contains a comma is split apart.
    ''' </summary>
    Private Function AggiungiParametriLista(ByVal ODcmd As OdbcCommand, ByVal Lista As String, ByVal Prefisso As String) As String
        Dim Segnaposti As String = ""
        Dim Indice As Integer = 0
        For Each Elemento As String In Lista.Split(","c)
            Dim Valore As String = Elemento.Trim()
            Dim Nome As String = "@" & Prefisso & Indice
            Dim Numero As Integer
            ' A single-quoted element is unwrapped and doubled quotes are collapsed, so "'O''K'"
            ' binds as the string O'K. The length check keeps a lone "'" from being treated as a
            ' quoted value.
            If Valore.Length >= 2 AndAlso Valore.StartsWith("'") AndAlso Valore.EndsWith("'") Then
                ODcmd.Parameters.AddWithValue(Nome, Valore.Substring(1, Valore.Length - 2).Replace("''", "'"))
            ElseIf Integer.TryParse(Valore, Numero) Then
                ODcmd.Parameters.AddWithValue(Nome, Numero)
            Else
                ODcmd.Parameters.AddWithValue(Nome, Valore)
            End If
            ' The comma goes before every element except the first. Three elements yield "?,?,?".
            If Indice > 0 Then Segnaposti = Segnaposti & ","
            Segnaposti = Segnaposti & "?"
            Indice += 1
        Next
        Return Segnaposti
    End Function

    ''' <summary>
    ''' Inserts one row into an existing note, inside its own transaction. A second connection,
    ''' dbDataRead, is opened outside that transaction and handed to the callee. Returns the new row
    ''' key, or -1 after rolling back.
    ''' </summary>
    Public Function InserisciRigaDDTTrasporto(ByVal ChiaveDDT As Integer, ByVal Prodotto As String, ByVal UnitaMisura As String, _
                                              ByVal Quantita As Double, ByVal ChiaveOrdineContoLavoro As Integer,
                                              ByVal ChiaveRigaOrdineContoLavoro As Integer, ByVal ChiaveDistintaRigaOrdineContoLavoro As Integer, _
                                              ByVal CodiceCommessa As String, ByVal Nota As String, ByVal RiportaNotaSuDDT As Boolean, _
                                              ByVal AggiornaTestata As Boolean, ByVal ArrayPrelieviDaLotto As ArrayList, _
                                              ByVal TipoRiga As TelnoVan.TelnoVan.TipoRigaCicloAttivo, ByVal DescProdotto As String, _
                                              ByVal Temporanea As Boolean, ByVal PrelieviAutomaticiLotti As Boolean, ByVal CalcolaReferenza As Boolean) As Integer
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Dim dbDataRead As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            dbDataRead.ConnectionString = Login.DBAziendaString
            dbDataRead.Open()

            Dim ChiaveRiga As Integer = InserisciRigaDDTTrasporto(DBdata, DBdataTran, dbDataRead, ChiaveDDT, Prodotto, UnitaMisura, Quantita, _
                                        ChiaveOrdineContoLavoro, ChiaveRigaOrdineContoLavoro, ChiaveDistintaRigaOrdineContoLavoro, _
                                        CodiceCommessa, Nota, RiportaNotaSuDDT, AggiornaTestata, ArrayPrelieviDaLotto, TipoRiga, DescProdotto, _
                                        Temporanea, PrelieviAutomaticiLotti, CalcolaReferenza)
            ' A non-positive key is turned into an exception, so the Catch block rolls back
            ' whatever the callee had already written.
            If ChiaveRiga <= 0 Then Throw New Exception("er_InserisciRigaDDTTrasporto")
            DBdataTran.Commit()
            DBdata.Close()
            dbDataRead.Close()
            Return ChiaveRiga
        Catch ex As Exception
            ' DBdataTran is still Nothing when opening the connection failed, so there is nothing
            ' to roll back in that case.
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        Finally
            ' Commit closes both connections on the success path. These checks close them only
            ' when an exception left them open.
            If Not DBdata.State = ConnectionState.Closed Then DBdata.Close()
            If Not dbDataRead.State = ConnectionState.Closed Then dbDataRead.Close()
        End Try
    End Function
    ''' <summary>
    ''' Looks up the note header with the caller's connection and transaction, then inserts the row
    ''' using the header's element, warehouses, number, date and causale. It never commits or rolls
    ''' back; on failure it only logs and returns -1, leaving the transaction decision to the
    ''' caller.
    ''' </summary>
    Public Function InserisciRigaDDTTrasporto(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef dbDataRead As OdbcConnection,
                                               ByVal ChiaveDDT As Integer,
                                               ByVal Prodotto As String,
                                               ByVal UnitaMisura As String,
                                               ByVal Quantita As Double,
                                               ByVal ChiaveOrdineContoLavoro As Integer,
                                               ByVal ChiaveRigaOrdineContoLavoro As Integer, ByVal ChiaveDistintaRigaOrdineContoLavoro As Integer,
                                               ByVal CodiceCommessa As String, ByVal Nota As String, ByVal RiportaNotaSuDDT As Boolean,
                                               ByVal AggiornaTestata As Boolean, ByVal ArrayPrelieviDaLotto As ArrayList,
                                               ByVal TipoRiga As TelnoVan.TelnoVan.TipoRigaCicloAttivo, ByVal DescProdotto As String,
                                               ByVal Temporanea As Boolean, ByVal PrelieviAutomaticiLotti As Boolean, ByVal CalcolaReferenza As Boolean) As Integer
        Try

            Dim DatiTestata As TestataDDTTrasporto = RecuperaTestataDDTTrasporto(DBdata, DBdataTran, ChiaveDDT)
            ' A header key of zero or less means the note was not found. The exception text
            ' carries ChiaveDDT so the log shows which note was missing.
            If DatiTestata.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataDDTTrasporto_" & ChiaveDDT)

            Dim ChiaveRiga As Integer = InserisciRigaDDTTrasporto(DBdata, DBdataTran, dbDataRead, DatiTestata.TipoElemento, DatiTestata.CodiceElemento, DatiTestata.MagazzinoOrigine,
                                          DatiTestata.MagazzinoDestinazione, Prodotto, UnitaMisura, Quantita, ChiaveDDT, DatiTestata.NumeroDDT, DatiTestata.DataDDT,
                                          ChiaveOrdineContoLavoro, ChiaveRigaOrdineContoLavoro, ChiaveDistintaRigaOrdineContoLavoro, CodiceCommessa, DatiTestata.Causale,
                                          Nota, RiportaNotaSuDDT, AggiornaTestata, ArrayPrelieviDaLotto, TipoRiga, DescProdotto, Temporanea, PrelieviAutomaticiLotti, CalcolaReferenza)
            If ChiaveRiga <= 0 Then Throw New Exception("er_InserisciRigaDDTTrasporto")

            Return ChiaveRiga
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Same pattern as the first insert overload, for callers that already know the header fields.
    ''' It opens a transactional connection plus a separate read connection, delegates, and commits
    ''' only on a positive key. Otherwise it rolls back and returns -1.
    ''' </summary>
    Public Function InserisciRigaDDTTrasporto(ByVal TipoElemento As String, ByVal CodiceElemento As String, ByVal MagazzinoOrigine As String, _
                                              ByVal MagazzinoDestinazione As String, ByVal Prodotto As String, ByVal UnitaMisura As String, _
                                              ByVal Quantita As Double, ByVal ChiaveDDT As Integer, ByVal NumeroDDT As String, ByVal DataDDT As Integer, _
                                              ByVal ChiaveOrdineContoLavoro As Integer, ByVal ChiaveRigaOrdineContoLavoro As Integer, _
                                              ByVal ChiaveDistintaRigaOrdineContoLavoro As Integer, ByVal CodiceCommessa As String, _
                                              ByVal Causale As String, ByVal Nota As String, ByVal RiportaNotaSuDDT As Boolean, _
                                              ByVal ControlloCespiteDordavio As Boolean, ByVal AggiornaTestata As Boolean, ByVal ArrayPrelieviDaLotto As ArrayList, _
                                              ByVal TipoRiga As TelnoVan.TelnoVan.TipoRigaCicloAttivo, ByVal DescProdotto As String, _
                                              ByVal Temporanea As Boolean, ByVal PrelieviAutomaticiLotti As Boolean, ByVal CalcolaReferenza As Boolean) As Integer
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Dim dbDataRead As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            dbDataRead.ConnectionString = Login.DBAziendaString
            dbDataRead.Open()

            Dim ChiaveRiga As Integer = InserisciRigaDDTTrasporto(DBdata, DBdataTran, dbDataRead, TipoElemento, CodiceElemento, MagazzinoOrigine, MagazzinoDestinazione, _
                                                                  Prodotto, UnitaMisura, Quantita, ChiaveDDT, NumeroDDT, DataDDT, _
                                                                  ChiaveOrdineContoLavoro, ChiaveRigaOrdineContoLavoro, ChiaveDistintaRigaOrdineContoLavoro, _
                                                                  CodiceCommessa, Causale, Nota, RiportaNotaSuDDT, AggiornaTestata, ArrayPrelieviDaLotto, TipoRiga, _
                                                                  DescProdotto, Temporanea, PrelieviAutomaticiLotti, CalcolaReferenza)
            ' Raising here sends a failed insert through the Catch block, so partial writes are
            ' rolled back before -1 is returned.
            If ChiaveRiga <= 0 Then Throw New Exception("er_InserisciRigaDDTTrasporto")
            DBdataTran.Commit()
            DBdata.Close()
            dbDataRead.Close()
            Return ChiaveRiga
        Catch ex As Exception
            ' The rollback is guarded because BeginTransaction may never have run if opening
            ' DBdata threw.
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        Finally
            ' Both connections are closed here whenever the success path did not already close
            ' them, including after a rollback.
            If Not DBdata.State = ConnectionState.Closed Then DBdata.Close()
            If Not dbDataRead.State = ConnectionState.Closed Then dbDataRead.Close()
        End Try
    End Function

End Class
