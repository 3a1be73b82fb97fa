' Data-access routines for purchase requests. One routine updates the supply line and due date of
' the request tied to an order row. The others read, insert, change and delete a request's notes
' in dt_rich_note, and read the links in dt_rich_leg between requests and order, DDT or invoice
' rows. Most operations come as nested overloads: the shortest opens its own connection from
' Login.DBAziendaString (and, for writes, its own transaction), then calls the overload that takes
' a connection and transaction, which does the work. Failures are logged with Utility.LogRecord
' and returned as False or Nothing rather than thrown. The outer write overloads therefore turn a
' False back into an exception to reach their rollback. Note work goes through a new
' FunzioniCommenti built from the shared Login on each call.
Imports System.Data.Odbc
Imports System.Collections.Specialized
Imports TelnoVan.TelnoVan
Imports PWKernel.FunzioniCommenti

Partial Public Class FunzioniRichieste

#Region " Procedure per la gestione delle richieste "

#Region " Ex-AVOR_CreaMomentoApprovvigionamento.frm "

    ''' <summary>
    ''' Ex-AVOR_CreaMomentoApprovvigionamento.frm
    ''' </summary>
    Public Function ModificaLineaApprovvigionamentoSuRichiestaDaOrd(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRgaOrd As Integer, ByVal TipoRichiesta As TipoRichiesta, ByVal LineaProduzione As String, ByVal DataEvasione As Integer) As Boolean

        ' Success requires exactly one affected row. Zero rows (no request of that type for the
        ' order row) and several rows both raise an error, which the Catch logs and turns into
        ' False. The update runs inside the caller's connection and transaction and is never
        ' committed here.
        Try

            Dim Sql As String
            Sql = "UPDATE dt_rich"
            Sql += " SET PWDATA=CURRENT_TIMESTAMP,"
            Sql += " PWUTENTE=?,"
            Sql += " PWPROGRAMMA=?,"
            Sql += " LINEAPRODUZIONE=?,"
            ' DataEvasione is written as a bare number, and its first four characters become the
            ' year, so 20240315 sets ANNOEVASIONE=2024. A value with fewer than four digits makes
            ' Substring throw, and the method returns False. The week comes from
            ' Utility.WeekOfYear on the same value.
            Sql += " DATAEVASIONE=" & DataEvasione & ","
            Sql += " ANNOEVASIONE=" & DataEvasione.ToString.Substring(0, 4) & ","
            Sql += " SETTIMANAEVASIONE=" & Utility.WeekOfYear(DataEvasione)
            Sql += " WHERE"
            ' Each request type maps to a one-letter code in TIPORICHIESTA: PerCommessa 'C',
            ' PerVendita 'V', PerProduzione 'P' and PerContoLavoro 'T'.
            Select Case TipoRichiesta
                Case FunzioniRichieste.TipoRichiesta.PerCommessa
                    Sql += " TIPORICHIESTA='C'"
                Case FunzioniRichieste.TipoRichiesta.PerVendita
                    Sql += " TIPORICHIESTA='V'"
                Case FunzioniRichieste.TipoRichiesta.PerProduzione
                    Sql += " TIPORICHIESTA='P'"
                Case FunzioniRichieste.TipoRichiesta.PerContoLavoro
                    Sql += " TIPORICHIESTA='T'"
            End Select
            ' The order-row key is written into the SQL as a number, so with ChiaveRgaOrd 55 and
            ' PerVendita the filter reads TIPORICHIESTA='V' AND CHIAVERIGAORDINE=55.
            Sql += " AND CHIAVERIGAORDINE=" & ChiaveRgaOrd

            ' ODBC binds the ? markers by position, not by name. The three parameters must be
            ' added in the order PWUTENTE, PWPROGRAMMA, LINEAPRODUZIONE appear in the SQL; the
            ' names passed to AddWithValue play no part in binding.
            Dim aCMD As New OdbcCommand(Sql, DBdata, DBdataTran)
            ' Concatenating with an empty string turns a Nothing value into an empty string before
            ' it is bound.
            aCMD.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
            aCMD.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            aCMD.Parameters.AddWithValue("@LINEAPRODUZIONE", LineaProduzione & "")

            Dim NumeroRigheScritte As Integer = aCMD.ExecuteNonQuery()

            If NumeroRigheScritte = 1 Then
                ModificaLineaApprovvigionamentoSuRichiestaDaOrd = True
            Else
                Throw New Exception("er_ModificaLineaApprovvigionamentoSuRichiestaDaOrd-" & ChiaveRgaOrd)
            End If

        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            ModificaLineaApprovvigionamentoSuRichiestaDaOrd = False
        End Try
        Return ModificaLineaApprovvigionamentoSuRichiestaDaOrd
    End Function

#End Region

#Region " Ex-CREAM_RichDtStr.frm "

#Region " Ex-CREAM_RichDtStr.frm - Gestione Note "

    ''' <summary>
    ''' Uses its own connection, opened from Login.DBAziendaString and closed on every path by the
    ''' Finally, and reads without a transaction. Returns Nothing on any error; otherwise returns
    ''' whatever the connection-and-transaction overload returns.
    ''' </summary>
    Public Function RecuperaNoteRichiesta(ByVal ChiaveRichiesta As Integer, ByVal ModalitaRestituzione As ModalitaRestituzioneNota) As ArrayList

        Dim DBData As New OdbcConnection

        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            RecuperaNoteRichiesta = RecuperaNoteRichiesta(DBData, Nothing, ChiaveRichiesta, ModalitaRestituzione)
            DBData.Close()

        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            RecuperaNoteRichiesta = Nothing
            ' GoTo Uscita only jumps to the end of the function. The Finally still runs on the way
            ' out, and the caller gets the value last assigned to the function name.
            GoTo Uscita
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try

Uscita:

    End Function

    ''' <summary>
    ''' Reads on a connection the caller has already opened, passing no transaction, and leaves that
    ''' connection open.
    ''' </summary>
    Public Function RecuperaNoteRichiesta(ByRef DBdata As OdbcConnection, ByVal ChiaveRichiesta As Integer, ByVal ModalitaRestituzione As ModalitaRestituzioneNota) As ArrayList

        Try

            RecuperaNoteRichiesta = RecuperaNoteRichiesta(DBdata, Nothing, ChiaveRichiesta, ModalitaRestituzione)

        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            RecuperaNoteRichiesta = Nothing
            GoTo Uscita
        End Try

Uscita:

    End Function

    ''' <summary>
    ''' Selects the notes of one request by filtering dt_rich_note on CHIAVERICHIESTA. Reading the
    ''' rows and shaping them according to ModalitaRestituzione is left to
    ''' FunzioniCommenti.PrelevaNote. Any exception yields Nothing, so callers must tell Nothing,
    ''' meaning an error, apart from what PrelevaNote returns for a request with no notes.
    ''' </summary>
    Public Function RecuperaNoteRichiesta(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRichiesta As Integer, ByVal ModalitaRestituzione As ModalitaRestituzioneNota) As ArrayList

        Try

            Dim aFunzioniCommenti As New FunzioniCommenti(Login)

            Dim ArrayNote As New ArrayList

            Dim Filtri As New StringCollection
            ' The filter is a raw SQL condition: with ChiaveRichiesta 42 it reads
            ' CHIAVERICHIESTA=42.
            Filtri.Add("CHIAVERICHIESTA=" & ChiaveRichiesta)

            ArrayNote = aFunzioniCommenti.PrelevaNote(DBdata, DBdataTran, "dt_rich_note", ModalitaRestituzione, Filtri, Nothing, True, "", "")

            RecuperaNoteRichiesta = ArrayNote

        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            RecuperaNoteRichiesta = Nothing
            GoTo Uscita
        End Try

Uscita:

    End Function

    ''' <summary>
    ''' Reads a single note by its own key on a private connection that the Finally closes, and
    ''' returns Nothing on error.
    ''' </summary>
    Public Function RecuperaNotaRichiesta(ByVal ChiaveNota As Integer, ByVal ModalitaRestituzione As ModalitaRestituzioneNota) As Nota

        Dim DBData As New OdbcConnection

        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            RecuperaNotaRichiesta = RecuperaNotaRichiesta(DBData, Nothing, ChiaveNota, ModalitaRestituzione)
            DBData.Close()

        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            RecuperaNotaRichiesta = Nothing
            GoTo Uscita
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try

Uscita:

    End Function

    ''' <summary>
    ''' Same single-note read on the caller's open connection, with no transaction.
    ''' </summary>
    Public Function RecuperaNotaRichiesta(ByRef DBdata As OdbcConnection, ByVal ChiaveNota As Integer, ByVal ModalitaRestituzione As ModalitaRestituzioneNota) As Nota

        Try

            RecuperaNotaRichiesta = RecuperaNotaRichiesta(DBdata, Nothing, ChiaveNota, ModalitaRestituzione)

        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            RecuperaNotaRichiesta = Nothing
            GoTo Uscita
        End Try

Uscita:

    End Function

    ''' <summary>
    ''' Unlike RecuperaNoteRichiesta, this filters on the note's own CHIAVE column, so the result is
    ''' one Nota taken from dt_rich_note by FunzioniCommenti.PrelevaNota.
    ''' </summary>
    Public Function RecuperaNotaRichiesta(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveNota As Integer, ByVal ModalitaRestituzione As ModalitaRestituzioneNota) As Nota

        Try

            Dim Filtri As New StringCollection
            Filtri.Add("CHIAVE=" & ChiaveNota)

            Dim aFunzioniCommenti As New FunzioniCommenti(Login)

            RecuperaNotaRichiesta = aFunzioniCommenti.PrelevaNota(DBdata, DBdataTran, "dt_rich_note", ModalitaRestituzione, Filtri, Nothing, True, Nothing)

        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            RecuperaNotaRichiesta = Nothing
            GoTo Uscita
        End Try

Uscita:

    End Function

    ''' <summary>
    ''' Owns the whole unit of work: it opens a connection, starts a transaction, inserts through
    ''' the transactional overload, and commits only when that overload returns True. Returns False
    ''' after logging when anything fails.
    ''' </summary>
    Public Function InserisciNotaRichiesta(ByVal ChiaveRichiesta As Integer, ByVal Nota As String) As Boolean

        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction
            InserisciNotaRichiesta = InserisciNotaRichiesta(DBdata, DBdataTran, ChiaveRichiesta, Nota)
            ' The inner overload swallows its own exceptions and returns False. This throw is what
            ' sends a failed insert to the Catch and its rollback; without it, the transaction
            ' would be committed even when the insert failed.
            If InserisciNotaRichiesta = False Then
                Throw New Exception("er_InserisciNotaRichiesta")
            End If
            DBdataTran.Commit()
            DBdata.Close()

        Catch Err As Exception
            ' DBdataTran is still Nothing when Open or BeginTransaction fails, and in that case
            ' there is nothing to roll back.
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(Err, Login.Utente)
            InserisciNotaRichiesta = False
            GoTo Uscita
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try

Uscita:

    End Function

    ''' <summary>
    ''' Works inside the caller's transaction and neither commits nor rolls back; that decision
    ''' belongs to the caller. The note is tied to its request through the CHIAVERICHIESTA value
    ''' passed in Chiavi.
    ''' </summary>
    Public Function InserisciNotaRichiesta(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRichiesta As Integer, ByVal Nota As String) As Boolean

        Try

            Dim aFunzioniNote As New FunzioniCommenti(Login)

            Dim Chiavi As New Hashtable
            Chiavi.Add("CHIAVERICHIESTA", ChiaveRichiesta)

            ' InserisciNuovoCommento returns a number, and zero or a negative value counts as a
            ' failed insert.
            If aFunzioniNote.InserisciNuovoCommento(DBdata, DBdataTran, "dt_rich_note", Chiavi, Nota, True, "", False, "", False) <= 0 Then
                Throw New Exception("er_InserisciNuovoCommento")
            End If
            InserisciNotaRichiesta = True

        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            InserisciNotaRichiesta = False
            GoTo Uscita
        End Try

Uscita:

    End Function

    ''' <summary>
    ''' Same pattern as InserisciNotaRichiesta: private connection and transaction, commit only when
    ''' the transactional overload returns True, otherwise rollback and False.
    ''' </summary>
    Public Function ModificaNotaRichiesta(ByVal ChiaveNota As Integer, ByVal Nota As String) As Boolean

        Dim DBData As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBdataTran = DBData.BeginTransaction
            ModificaNotaRichiesta = ModificaNotaRichiesta(DBData, DBdataTran, ChiaveNota, Nota)
            If ModificaNotaRichiesta = False Then
                Throw New Exception("er_ModificaNotaRichiesta")
            End If
            DBdataTran.Commit()
            DBData.Close()

        Catch Err As Exception
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(Err, Login.Utente)
            ModificaNotaRichiesta = False
            GoTo Uscita
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try

Uscita:

    End Function

    ''' <summary>
    ''' Changes the text of the dt_rich_note row keyed by ChiaveNota through
    ''' FunzioniCommenti.ModificaCommento, inside the caller's transaction. A False from
    ''' ModificaCommento is raised as an error so that it is logged and the method returns False.
    ''' </summary>
    Public Function ModificaNotaRichiesta(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveNota As Integer, ByVal Nota As String) As Boolean

        Try

            Dim aFunzioniNote As New FunzioniCommenti(Login)

            If aFunzioniNote.ModificaCommento(DBdata, DBdataTran, _
                                          "dt_rich_note", _
                                          ChiaveNota, _
                                          Nota, _
                                          Nothing, _
                                          False, _
                                          True) = False Then
                Throw New Exception("er_ModificaCommento")
            End If
            ModificaNotaRichiesta = True

        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            ModificaNotaRichiesta = False
            GoTo Uscita
        End Try

Uscita:

    End Function

    ''' <summary>
    ''' Deletes one note in its own transaction, committed only when the transactional overload
    ''' returns True and rolled back otherwise.
    ''' </summary>
    Public Function EliminaNotaRichiesta(ByVal ChiaveNota As Integer) As Boolean

        Dim DBData As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBdataTran = DBData.BeginTransaction
            EliminaNotaRichiesta = EliminaNotaRichiesta(DBData, DBdataTran, ChiaveNota)
            If EliminaNotaRichiesta = False Then
                Throw New Exception("er_EliminaNotaRichiesta")
            End If
            DBdataTran.Commit()
            DBData.Close()

        Catch Err As Exception
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(Err, Login.Utente)
            EliminaNotaRichiesta = False
            GoTo Uscita
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try

Uscita:

    End Function

    ''' <summary>
    ''' Removes the dt_rich_note rows matching CHIAVE=ChiaveNota through
    ''' FunzioniCommenti.EliminaCommento, inside the caller's transaction and without committing.
    ''' </summary>
    Public Function EliminaNotaRichiesta(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveNota As Integer) As Boolean

        Try

            Dim aFunzioniCommenti As New FunzioniCommenti(Login)

            ' prepara il filtro per eliminare il commento
            Dim Filtri As New StringCollection
            Filtri.Add("CHIAVE=" & ChiaveNota)

            If aFunzioniCommenti.EliminaCommento(DBdata, DBdataTran, "dt_rich_note", Filtri) = False Then
                Throw New Exception("er_EliminaCommento")
            End If
            EliminaNotaRichiesta = True

        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            EliminaNotaRichiesta = False
            GoTo Uscita
        End Try

Uscita:

    End Function

#End Region

#Region " Ex-CREAM_RichDtStr.frm - Legame Richieste-Ordini / Richieste-DDT / Richieste-Fatture "

    ''' <summary>
    ''' Reads the row at the enumerator's current position. The caller must already have called
    ''' MoveNext and got True. Any failed conversion is logged and thrown on to the caller.
    ''' </summary>
    Private Function RiempiStrutturaRichiestaRigaOrdineLegame(ByVal RigheDati As IEnumerator) As RichiestaRigaOrdineLegame

        Try

            Dim aLegame As RichiestaRigaOrdineLegame
            aLegame = Nothing

            ' CInt and CDbl throw on a null column, so a row with a null key, type or COMPETENZA
            ' makes the whole read fail.
            aLegame.ChiaveRichiesta = CInt(RigheDati.Current("CHIAVERICHIESTA"))
            aLegame.ChiaveOrdine = CStr(RigheDati.Current("CHIAVEORDINE"))
            ' TIPOORDINE is trimmed and compared with its one-letter codes: 'A' gives Acquisto,
            ' 'C' Cliente, 'P' Produzione, and an empty value gives Nessuno. Any other code
            ' matches no case, and TipoOrdine is not assigned.
            Select Case True
                Case (RigheDati.Current("TIPOORDINE") & "").ToString.Trim.Equals("A")
                    aLegame.TipoOrdine = TipoOrdine.Acquisto
                Case (RigheDati.Current("TIPOORDINE") & "").ToString.Trim.Equals("C")
                    aLegame.TipoOrdine = TipoOrdine.Cliente
                Case (RigheDati.Current("TIPOORDINE") & "").ToString.Trim.Equals("P")
                    aLegame.TipoOrdine = TipoOrdine.Produzione
                Case (RigheDati.Current("TIPOORDINE") & "").ToString.Trim.Equals("")
                    aLegame.TipoOrdine = TipoOrdine.Nessuno
            End Select
            aLegame.ChiaveRigaOrdine = CInt(RigheDati.Current("CHIAVERIGAORDINE"))
            aLegame.ChiaveDDT = CStr(RigheDati.Current("CHIAVEDDT"))
            aLegame.TipoDDT = CInt(RigheDati.Current("TIPODDT"))
            aLegame.ChiaveRigaDDT = CInt(RigheDati.Current("CHIAVERIGADDT"))
            aLegame.ChiaveFattura = CStr(RigheDati.Current("CHIAVEFATTURA"))
            aLegame.TipoFattura = CInt(RigheDati.Current("TIPOFATTURA"))
            aLegame.ChiaveRigaFattura = CInt(RigheDati.Current("CHIAVERIGAFATTURA"))
            aLegame.Competenza = CDbl(RigheDati.Current("COMPETENZA"))
            ' QUANTITASPOSTAM is read only when the row's table has that column; otherwise
            ' QuantitaSpostam is not assigned here. Val parses the leading number of the text, so
            ' an empty or null value gives 0 and '12.5' gives 12.5.
            If CType(RigheDati.Current, DataRow).Table.Columns.Contains("QUANTITASPOSTAM") Then aLegame.QuantitaSpostam = CDbl(Val(RigheDati.Current("QUANTITASPOSTAM") & ""))

            RiempiStrutturaRichiestaRigaOrdineLegame = aLegame

        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Throw
        End Try

Uscita:


    End Function

    ''' <summary>
    ''' Opens a private connection, reads the links for one order row without a transaction, and
    ''' closes the connection in the Finally. Nothing means an error; an empty list means the row
    ''' has no links.
    ''' </summary>
    Public Function RecuperaRichiestaRigaOrdineLegameDaChiaveRigaOrdine(ByVal ChiaveRigaOrdine As Integer, ByVal ChiaveOrdine As Integer, ByVal TipoOrdine As TipoOrdine) As ArrayList

        Dim DBData As New OdbcConnection

        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            RecuperaRichiestaRigaOrdineLegameDaChiaveRigaOrdine = RecuperaRichiestaRigaOrdineLegameDaChiaveRigaOrdine(DBData, Nothing, ChiaveRigaOrdine, ChiaveOrdine, TipoOrdine)
            DBData.Close()

        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            RecuperaRichiestaRigaOrdineLegameDaChiaveRigaOrdine = Nothing
            GoTo Uscita
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try

Uscita:

    End Function

    ''' <summary>
    ''' Reads on the caller's open connection, without a transaction.
    ''' </summary>
    Public Function RecuperaRichiestaRigaOrdineLegameDaChiaveRigaOrdine(ByRef DBdata As OdbcConnection, ByVal ChiaveRigaOrdine As Integer, ByVal ChiaveOrdine As Integer, ByVal TipoOrdine As TipoOrdine) As ArrayList

        Try

            RecuperaRichiestaRigaOrdineLegameDaChiaveRigaOrdine = RecuperaRichiestaRigaOrdineLegameDaChiaveRigaOrdine(DBdata, Nothing, ChiaveRigaOrdine, ChiaveOrdine, TipoOrdine)

        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            RecuperaRichiestaRigaOrdineLegameDaChiaveRigaOrdine = Nothing
            GoTo Uscita
        End Try

Uscita:

    End Function

    ''' <summary>
    ''' ChiaveRigaOrdine and ChiaveOrdine are always part of the filter, so leaving ChiaveOrdine at
    ''' its default matches only rows with CHIAVEORDINE=0. TipoOrdine narrows TIPOORDINE to its
    ''' letter, while NonDefinito, the default, adds no condition and matches every order type.
    ''' </summary>
    Public Function RecuperaRichiestaRigaOrdineLegameDaChiaveRigaOrdine(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRigaOrdine As Integer, Optional ByVal ChiaveOrdine As Integer = 0, Optional ByVal TipoOrdine As TipoOrdine = TipoOrdine.NonDefinito) As ArrayList

        Try

            Dim Sql As String
            ' With ChiaveRigaOrdine 7, ChiaveOrdine 120 and TipoOrdine Acquisto, the query becomes
            ' SELECT * FROM dt_rich_leg WHERE CHIAVERIGAORDINE=7 AND CHIAVEORDINE=120 AND
            ' TIPOORDINE='A'.
            Sql = "SELECT * FROM dt_rich_leg WHERE CHIAVERIGAORDINE=" & ChiaveRigaOrdine
            Sql += " AND CHIAVEORDINE=" & ChiaveOrdine
            Select Case TipoOrdine
                Case TipoOrdine.Nessuno
                    Sql += " AND TIPOORDINE=''"
                Case TipoOrdine.Acquisto
                    Sql += " AND TIPOORDINE='A'"
                Case TipoOrdine.Cliente
                    Sql += " AND TIPOORDINE='C'"
                Case TipoOrdine.Produzione
                    Sql += " AND TIPOORDINE='P'"
            End Select

            Dim aCMD As OdbcCommand = Nothing
            ' The transaction is attached only when one is supplied, and the read then runs as
            ' part of it.
            If DBdataTran Is Nothing Then
                aCMD = New OdbcCommand(Sql, DBdata)
            Else
                aCMD = New OdbcCommand(Sql, DBdata, DBdataTran)
            End If

            Dim aDA As New OdbcDataAdapter(aCMD)
            Dim aDT As New DataTable
            aDA.Fill(aDT)

            ' Each row becomes a RichiestaRigaOrdineLegame. An error on any single row propagates
            ' out of the loop, so the method returns Nothing rather than a partial list.
            Dim RigheDati As IEnumerator = aDT.Rows.GetEnumerator
            Dim ArrayLegami As New ArrayList
            Do While RigheDati.MoveNext
                ArrayLegami.Add(RiempiStrutturaRichiestaRigaOrdineLegame(RigheDati))
            Loop

            RecuperaRichiestaRigaOrdineLegameDaChiaveRigaOrdine = ArrayLegami

        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            RecuperaRichiestaRigaOrdineLegameDaChiaveRigaOrdine = Nothing
            GoTo Uscita
        End Try

Uscita:

    End Function

    ''' <summary>
    ''' Reads the links for one DDT row on a private connection that the Finally closes, and returns
    ''' Nothing on error.
    ''' </summary>
    Public Function RecuperaRichiestaRigaOrdineLegameDaChiaveRigaDDT(ByVal ChiaveRigaDDT As Integer, ByVal ChiaveDDT As Integer, ByVal TipoDDT As TipoDDT) As ArrayList

        Dim DBData As New OdbcConnection

        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            RecuperaRichiestaRigaOrdineLegameDaChiaveRigaDDT = RecuperaRichiestaRigaOrdineLegameDaChiaveRigaDDT(DBData, Nothing, ChiaveRigaDDT, ChiaveDDT, TipoDDT)
            DBData.Close()

        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            RecuperaRichiestaRigaOrdineLegameDaChiaveRigaDDT = Nothing
            GoTo Uscita
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try

Uscita:


    End Function

    ''' <summary>
    ''' Same DDT read on the caller's open connection, with no transaction.
    ''' </summary>
    Public Function RecuperaRichiestaRigaOrdineLegameDaChiaveRigaDDT(ByRef DBdata As OdbcConnection, ByVal ChiaveRigaDDT As Integer, ByVal ChiaveDDT As Integer, ByVal TipoDDT As TipoDDT) As ArrayList

        Try

            RecuperaRichiestaRigaOrdineLegameDaChiaveRigaDDT = RecuperaRichiestaRigaOrdineLegameDaChiaveRigaDDT(DBdata, Nothing, ChiaveRigaDDT, ChiaveDDT, TipoDDT)

        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            RecuperaRichiestaRigaOrdineLegameDaChiaveRigaDDT = Nothing
            GoTo Uscita
        End Try

Uscita:

    End Function

    ''' <summary>
    ''' Unlike the order-row read, all three conditions are always applied, and no TipoDDT value
    ''' widens the search.
    ''' </summary>
    Public Function RecuperaRichiestaRigaOrdineLegameDaChiaveRigaDDT(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRigaDDT As Integer, ByVal ChiaveDDT As Integer, ByVal TipoDDT As TipoDDT) As ArrayList

        Try

            Dim Sql As String
            Sql = "SELECT * FROM dt_rich_leg WHERE CHIAVERIGADDT=" & ChiaveRigaDDT
            Sql += " AND CHIAVEDDT=" & ChiaveDDT
            ' Concatenating the enum writes its numeric value, which matches the TIPODDT column
            ' that RiempiStrutturaRichiestaRigaOrdineLegame reads with CInt.
            Sql += " AND TIPODDT=" & TipoDDT


            Dim aCMD As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                aCMD = New OdbcCommand(Sql, DBdata)
            Else
                aCMD = New OdbcCommand(Sql, DBdata, DBdataTran)
            End If

            Dim aDA As New OdbcDataAdapter(aCMD)
            Dim aDT As New DataTable
            aDA.Fill(aDT)

            ' An empty result gives an empty list, not Nothing, so Nothing still signals only an
            ' error.
            Dim RigheDati As IEnumerator = aDT.Rows.GetEnumerator
            Dim ArrayLegami As New ArrayList
            Do While RigheDati.MoveNext
                ArrayLegami.Add(RiempiStrutturaRichiestaRigaOrdineLegame(RigheDati))
            Loop

            RecuperaRichiestaRigaOrdineLegameDaChiaveRigaDDT = ArrayLegami

        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            RecuperaRichiestaRigaOrdineLegameDaChiaveRigaDDT = Nothing
            GoTo Uscita
        End Try

Uscita:

    End Function

    ''' <summary>
    ''' Reads the links for one invoice row on a private connection, passing a Nothing transaction
    ''' to the overload that takes one. The Finally closes the connection, and Nothing means an
    ''' error.
    ''' </summary>
    Public Function RecuperaRichiestaRigaOrdineLegameDaChiaveRigaFattura(ByVal ChiaveRigaFattura As Integer, ByVal ChiaveFattura As Integer, ByVal TipoFattura As TipoFattura) As ArrayList

        Dim DBData As New OdbcConnection

        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            RecuperaRichiestaRigaOrdineLegameDaChiaveRigaFattura = RecuperaRichiestaRigaOrdineLegameDaChiaveRigaFattura(DBData, Nothing, ChiaveRigaFattura, ChiaveFattura, TipoFattura)
            DBData.Close()

        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            RecuperaRichiestaRigaOrdineLegameDaChiaveRigaFattura = Nothing
            GoTo Uscita
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try

Uscita:


    End Function

    ''' <summary>
    ''' Invoice-row read on the caller's open connection, delegating with a Nothing transaction and
    ''' returning Nothing on error.
    ''' </summary>
    Public Function RecuperaRichiestaRigaOrdineLegameDaChiaveRigaFattura(ByRef DBdata As OdbcConnection, ByVal ChiaveRigaFattura As Integer, ByVal ChiaveFattura As Integer, ByVal TipoFattura As TipoFattura) As ArrayList

        Try

            RecuperaRichiestaRigaOrdineLegameDaChiaveRigaFattura = RecuperaRichiestaRigaOrdineLegameDaChiaveRigaFattura(DBdata, Nothing, ChiaveRigaFattura, ChiaveFattura, TipoFattura)

        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            RecuperaRichiestaRigaOrdineLegameDaChiaveRigaFattura = Nothing
            GoTo Uscita
        End Try

Uscita:

    End Function

#End Region

#End Region

#End Region

End Class
