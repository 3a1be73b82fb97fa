' Reads and deletes sales-offer rows in the dt_offven_tran transit table for the current company
' (Login.Azienda), along with their notes, kit links and order references. Most operations come in
' three layers. An outer overload opens its own connection from Login.DBAziendaString; a middle
' one takes an open connection and passes Nothing as the transaction; an inner one does the work
' on the caller's connection and optional transaction. Multi-row reads either map rows straight
' through RiempiStrutturaRigaOffertaInTransito, or collect keys and reread each one through
' RecuperaRigaOffertaVenditaInTransito. Deletions started from an outer overload run in a
' transaction that is committed only when the inner chain returns True, and every method here logs
' exceptions and returns Nothing or False instead of throwing.
Imports TelnoVan

Partial Public Class FunzioniOfferteVendita

#Region "OFFERTE IN TRANSITO"
    ''---------------------------------------------------------------------------------
    '' Recupera la rige dell'offerta dal transito che rimangono dentro all'offerta 
    ''---------------------------------------------------------------------------------
    Public Function RecuperaRigheOffertaVenditeInTransito() As System.Collections.ArrayList
        ' Created before the Try so that the Finally block can still reach it and close it when
        ' Open or the read throws.
        Dim dbLocal As New Odbc.OdbcConnection
        Try
            dbLocal.ConnectionString = Login.DBAziendaString
            dbLocal.Open()

            ' Passes Nothing as the transaction, so the inner overload builds its command without
            ' one.
            Dim ListaRighe As System.Collections.ArrayList = RecuperaRigheOffertaVenditeInTransito(dbLocal, Nothing)

            ' Closed here on success; the Finally check then sees the Closed state and does
            ' nothing more.
            dbLocal.Close()

            Return ListaRighe

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            ' Only reached with an open connection when an exception skipped the explicit Close
            ' above, so the connection is not left open after a failure.
            If dbLocal.State <> ConnectionState.Closed Then dbLocal.Close()
        End Try
    End Function
    Public Function RecuperaRigheOffertaVenditeInTransito(ByRef DBdata As System.Data.Odbc.OdbcConnection) As System.Collections.ArrayList
        Try
            ' Its own Try only guards the forwarding call, because the inner overload already
            ' catches, logs and returns Nothing.
            Return RecuperaRigheOffertaVenditeInTransito(DBdata, Nothing)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    Public Function RecuperaRigheOffertaVenditeInTransito(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction) As System.Collections.ArrayList
        Try
            ' Dichiaro e popolo l'arraylist di ritorno
            Dim ListaRighe As New System.Collections.ArrayList

            ' This FunzioniCommenti instance is built from Login but is not used again in this
            ' method.
            Dim ObjFunzioniCommenti As New FunzioniCommenti(Login)

            ' Query
            Dim Sql As String = "SELECT *,'true' as ESENTEIVA,'' as CODICEIVA FROM dt_offven_tran WHERE DITTA=?"
            ' The list comes back grouped by promotion, then by customer reference, then by
            ' article code, and callers receive it in that order.
            Sql = Sql & " ORDER BY PROMOZIONE,RIFERIMENTICLIENTE,CODICEARTICOLO "
            Dim cmd As Odbc.OdbcCommand
            ' In ADO.NET a command on a connection with a pending local transaction must carry
            ' that transaction, so the transaction is attached whenever the caller supplied one.
            If DBdataTran IsNot Nothing Then
                cmd = New Odbc.OdbcCommand(Sql, DBdata, DBdataTran)
            Else
                cmd = New Odbc.OdbcCommand(Sql, DBdata)
            End If
            ' Concatenating with an empty string turns a Nothing company into "", so the parameter
            ' is never bound as null.
            cmd.Parameters.AddWithValue("DITTA", Login.Azienda & "")
            'Adapter DataReder
            Dim da As New Odbc.OdbcDataAdapter(cmd)
            Dim dt As New DataTable
            ' The connection is already open, so the adapter uses it as it is and does not close
            ' it.
            da.Fill(dt)
            Dim Riga As Object
            For Each Riga In dt.Rows
                ' Nothing is passed for the notes, so rows in this list are built without loading
                ' their notes; use the single-row read when notes are needed.
                ListaRighe.Add(RiempiStrutturaRigaOffertaInTransito(Riga, Nothing))
            Next
            Return ListaRighe
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    Public Function RecuperaRigaOffertaVenditaInTransito(ByVal Chiave As Integer, ByVal RecuperaNote As Boolean, ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota) As RigaOffertaInTransito
        Dim dbLocal As New Odbc.OdbcConnection
        Try
            dbLocal.ConnectionString = Login.DBAziendaString
            dbLocal.Open()

            Dim RigaOrigine As RigaOffertaInTransito = RecuperaRigaOffertaVenditaInTransito(dbLocal, Nothing, Chiave, RecuperaNote, ModalitaRecuperaNote)
            dbLocal.Close()

            Return RigaOrigine
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If dbLocal.State <> ConnectionState.Closed Then dbLocal.Close()
        End Try
    End Function
    Public Function RecuperaRigaOffertaVenditaInTransito(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByVal Chiave As Integer, ByVal RecuperaNote As Boolean, ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota) As RigaOffertaInTransito
        Try
            Return RecuperaRigaOffertaVenditaInTransito(DBdata, Nothing, Chiave, RecuperaNote, ModalitaRecuperaNote)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    Public Function RecuperaRigaOffertaVenditaInTransito(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Chiave As Integer, ByVal RecuperaNote As Boolean, ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota) As RigaOffertaInTransito
        Try
            ' Dichiaro e popolo la struttura di ritorno
            Dim RigaOrigine As New RigaOffertaInTransito
            ' The structure built on the line above is discarded, so when no row matches it is
            ' this Nothing value that gets returned.
            RigaOrigine = Nothing

            ' Selezione
            Dim sql As String = "SELECT * FROM dt_offven_tran WHERE DITTA=? AND CHIAVE=" & Chiave
            Dim cmd As Odbc.OdbcCommand
            If DBdataTran Is Nothing Then
                cmd = New Odbc.OdbcCommand(sql, DBdata)
            Else
                cmd = New Odbc.OdbcCommand(sql, DBdata, DBdataTran)
            End If
            cmd.Parameters.AddWithValue("DITTA", Login.Azienda & "")
            Dim da As New Odbc.OdbcDataAdapter(cmd)
            Dim dt As New DataTable
            da.Fill(dt)

            Dim Row As Object
            ' If more than one row matched, each one is built and the last overwrites the earlier
            ' ones, so a single result is returned.
            For Each Row In dt.Rows
                Dim ArrNote As ArrayList = Nothing
                If RecuperaNote = True Then
                    ' Notes are fetched with the same connection and transaction, so notes written
                    ' earlier in an open transaction are visible here.
                    ArrNote = PrelevaNoteRigaInTransito(DBdata, DBdataTran, Row("CHIAVE"), ModalitaRecuperaNote)
                End If
                RigaOrigine = RiempiStrutturaRigaOffertaInTransito(Row, ArrNote)
            Next

            Return RigaOrigine

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' recupera una collecton di righe da transito da array di chiavi singola
    ''' </summary>
    ''' <param name="ListaChiavi">array di chiavi righe transito separate da virgola</param>
    Public Function RecuperaRigheOffertaVenditaInTransitoDaChiaviRighe(ByVal ListaChiavi As String, ByVal RecuperaNote As Boolean, ByVal ModalitaRestituzioneNote As FunzioniCommenti.ModalitaRestituzioneNota) As ArrayList
        Dim dbLocal As New Odbc.OdbcConnection
        Try
            dbLocal.ConnectionString = Login.DBAziendaString
            dbLocal.Open()

            Dim ListaRighe As ArrayList = RecuperaRigheOffertaVenditaInTransitoDaChiaviRighe(dbLocal, Nothing, ListaChiavi, RecuperaNote, ModalitaRestituzioneNote)

            dbLocal.Close()

            Return ListaRighe
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If dbLocal.State <> ConnectionState.Closed Then dbLocal.Close()
        End Try
    End Function
    ''' <summary>
    ''' recupera una collecton di righe da transito da array di chiave singola
    ''' </summary>
    Public Function RecuperaRigheOffertaVenditaInTransitoDaChiaviRighe(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByVal ListaChiavi As String, ByVal RecuperaNote As Boolean, ByVal ModalitaRestituzioneNote As FunzioniCommenti.ModalitaRestituzioneNota) As ArrayList
        Try
            Return RecuperaRigheOffertaVenditaInTransitoDaChiaviRighe(DBdata, Nothing, ListaChiavi, RecuperaNote, ModalitaRestituzioneNote)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    Public Function RecuperaRigheOffertaVenditaInTransitoDaChiaviRighe(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ListaChiavi As String, ByVal RecuperaNote As Boolean, ByVal ModalitaRestituzioneNote As FunzioniCommenti.ModalitaRestituzioneNota) As ArrayList
        Try
            Dim ListaRighe As New ArrayList
            Dim Chiavi() As String

            ' With input "12,,null,15" the split gives "12", "", "null" and "15", and only 12 and
            ' 15 are read.
            Chiavi = ListaChiavi.Split(",")
            Dim ChiaveRiga As String
            For Each ChiaveRiga In Chiavi
                If ChiaveRiga <> "" AndAlso ChiaveRiga <> "null" Then
                    ' The string key is implicitly converted to Integer, so a non-numeric token
                    ' throws and the whole call logs and returns Nothing. A key with no row adds a
                    ' Nothing entry. Keys are read one query each, in input order, and a repeated
                    ' key appears twice in the result.
                    ListaRighe.Add(RecuperaRigaOffertaVenditaInTransito(DBdata, DBdataTran, ChiaveRiga, RecuperaNote, ModalitaRestituzioneNote))
                End If
            Next
            Return ListaRighe
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    Public Function RecuperaRigheOffertaVenditaInTransitoDaChiaviDistintaBase(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ListaChiavi As String, ByVal RecuperaNote As Boolean, ByVal ModalitaRestituzioneNote As FunzioniCommenti.ModalitaRestituzioneNota) As ArrayList
        Try
            Dim ListaRighe As New ArrayList
            'recupera la lista di chiavi distintabase interessate
            Dim Chiavi() As String
            Dim KeyDistBase As String = ""

            ' The tokens are filtered and rejoined before the query: input "3,,null,7," becomes
            ' "3,7,", then "3,7" once the trailing comma is trimmed.
            Chiavi = ListaChiavi.Split(",")
            Dim ChiaveDistinta As String
            For Each ChiaveDistinta In Chiavi
                If ChiaveDistinta <> "" AndAlso ChiaveDistinta <> "null" Then
                    KeyDistBase = KeyDistBase & ChiaveDistinta & ","
                End If
            Next

            If KeyDistBase.EndsWith(",") Then KeyDistBase = KeyDistBase.Remove(KeyDistBase.Length - 1, 1)

            ' Returning early when nothing survives the filter avoids building an "IN ()" clause
            ' with no placeholders.
            If (KeyDistBase Is Nothing OrElse KeyDistBase.Trim = "") Then Return ListaRighe


            'Carica tutte le righe che hanno la chiave distinta base indicata
            Dim Valori() As String = KeyDistBase.Split(","c)
            ' One "?" per value, so "3,7" gives "IN (?,?)". DISTINCT returns each matching row key
            ' once. There is no DITTA filter here, but the single-row reread does filter on DITTA,
            ' so a key from another company comes back as Nothing and is still added.
            Dim sql As String = "SELECT DISTINCT CHIAVE FROM dt_offven_tran where DISTINTABASE IN (" & String.Join(",", Enumerable.Repeat("?", Valori.Length)) & ")"
            ' The transaction is passed straight to the constructor here, whether or not it is
            ' Nothing.
            Dim cmd As New Odbc.OdbcCommand(sql, DBdata, DBdataTran)
            For Each Valore As String In Valori
                ' ODBC binds "?" markers by position, so the repeated parameter name does not
                ' matter; the order of the Add calls must follow the order of Valori.
                cmd.Parameters.AddWithValue("DISTINTABASE", Valore)
            Next
            Dim da As New Odbc.OdbcDataAdapter(cmd)
            Dim dt As New DataTable
            da.Fill(dt)

            Dim Riga As Object
            For Each Riga In dt.Rows

                ' Each key is read again through the single-row read, which loads its notes when asked.
                ListaRighe.Add(RecuperaRigaOffertaVenditaInTransito(DBdata, DBdataTran, Riga("CHIAVE"), RecuperaNote, ModalitaRestituzioneNote))

            Next

            Return ListaRighe

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    Public Function RecuperaRigheOffertaVenditaInTransitoDaChiaviPromozioni(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ListaChiavi As String, ByVal RecuperaNote As Boolean, ByVal ModalitaRestituzioneNote As FunzioniCommenti.ModalitaRestituzioneNota) As ArrayList
        Try
            Dim ListaRighe As New ArrayList
            'recupera la lista di chiavi promozione interessate
            Dim Chiavi() As String
            Dim KeyPromozioni As String = ""

            ' Same filtering as for distinta base keys: empty and "null" tokens are dropped and
            ' the trailing comma is trimmed before the IN list is built.
            Chiavi = ListaChiavi.Split(",")
            Dim ChiaviPromozione As String
            For Each ChiaviPromozione In Chiavi
                If ChiaviPromozione <> "" AndAlso ChiaviPromozione <> "null" Then
                    KeyPromozioni = KeyPromozioni & ChiaviPromozione & ","
                End If
            Next

            If KeyPromozioni.EndsWith(",") Then KeyPromozioni = KeyPromozioni.Remove(KeyPromozioni.Length - 1, 1)

            If (KeyPromozioni Is Nothing OrElse KeyPromozioni.Trim = "") Then Return ListaRighe


            'Carica tutte le righe che hanno la chiave promozione indicata
            Dim Valori() As String = KeyPromozioni.Split(","c)
            ' DISTINCT keeps each row key once even if it matches several promotions. As with
            ' distinta base, the company filter is applied only by the per-key reread.
            Dim sql As String = "SELECT DISTINCT CHIAVE FROM dt_offven_tran where PROMOZIONE IN (" & String.Join(",", Enumerable.Repeat("?", Valori.Length)) & ")"
            Dim cmd As New Odbc.OdbcCommand(sql, DBdata, DBdataTran)
            For Each Valore As String In Valori
                cmd.Parameters.AddWithValue("PROMOZIONE", Valore)
            Next
            Dim da As New Odbc.OdbcDataAdapter(cmd)
            Dim dt As New DataTable
            da.Fill(dt)

            Dim Riga As Object
            For Each Riga In dt.Rows

                ' Each key costs one more query, plus one for its notes when RecuperaNote is True,
                ' so long promotion lists make many round trips.
                ListaRighe.Add(RecuperaRigaOffertaVenditaInTransito(DBdata, DBdataTran, Riga("CHIAVE"), RecuperaNote, ModalitaRestituzioneNote))

            Next

            Return ListaRighe

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Recupera l'elenco delle righe che provengono da KIT indicato
    ''' </summary>
    Public Function RecuperaRigheDaKKit(ByVal KKit As Integer) As ArrayList

        Dim dbLocal As New Odbc.OdbcConnection
        Try
            dbLocal.ConnectionString = Login.DBAziendaString
            dbLocal.Open()

            ' Forwards the open connection and the kit key; the Finally block below still closes
            ' the connection if this call throws.
            Dim ListaRighe As ArrayList = RecuperaRigheDaKKit(dbLocal, KKit)

            dbLocal.Close()

            Return ListaRighe
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If dbLocal.State <> ConnectionState.Closed Then dbLocal.Close()
        End Try

    End Function
    Public Function RecuperaRigheDaKKit(ByRef DBData As Odbc.OdbcConnection, ByVal KKit As Integer) As ArrayList
        Try
            ' Passes Nothing as the transaction, as the other middle-layer overloads do.
            Return RecuperaRigheDaKKit(DBData, Nothing, KKit)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    Public Function RecuperaRigheInTransitoDaKKit(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal KKit As Integer) As ArrayList
        Try
            Dim sql As String = "SELECT * FROM dt_offven_tran"
            ' Rows whose DITTA is null or empty match as well as rows of the current company, and
            ' only rows with a null or empty STATO are returned.
            sql += " WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND (STATO IS NULL OR STATO = '')"
            ' KKit is an Integer concatenated into the SQL; ordering by CHIAVE returns the rows in
            ' key order.
            sql += " AND KKIT = " & KKit
            sql += " ORDER BY CHIAVE"

            Dim cmd As Odbc.OdbcCommand
            If DBDataTran Is Nothing Then
                cmd = New Odbc.OdbcCommand(sql, DBData)
            Else
                cmd = New Odbc.OdbcCommand(sql, DBData, DBDataTran)
            End If
            cmd.Parameters.AddWithValue("DITTA", Login.Azienda & "")

            Dim ListaRighe As New ArrayList

            Dim da As New Odbc.OdbcDataAdapter(cmd)
            Dim dt As New DataTable
            da.Fill(dt)

            Dim Row As Object
            For Each Row In dt.Rows
                'precarica le note della riga
                Dim ArrNote = PrelevaNoteRigaInTransito(DBData, DBDataTran, Row("CHIAVE"), FunzioniCommenti.ModalitaRestituzioneNota.TextBox)
                'carica le righe
                ListaRighe.Add(RiempiStrutturaRigaOffertaInTransito(Row, ArrNote))
            Next

            Return ListaRighe

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Recupera l'elenco delle righe in transito collegate ad un kit di riferimento
    ''' </summary>
    Public Function RecuperaRigheInTransitoCollegateDaKKit(ByVal KKit As Integer) As ArrayList

        Dim dbLocal As New Odbc.OdbcConnection
        Try
            dbLocal.ConnectionString = Login.DBAziendaString
            dbLocal.Open()

            Dim ListaRighe As ArrayList = RecuperaRigheInTransitoCollegateDaKKit(dbLocal, KKit)

            dbLocal.Close()

            Return ListaRighe
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If dbLocal.State <> ConnectionState.Closed Then dbLocal.Close()
        End Try

    End Function
    Public Function RecuperaRigheInTransitoCollegateDaKKit(ByRef DBData As Odbc.OdbcConnection, ByVal KKit As Integer) As ArrayList
        Try
            Return RecuperaRigheInTransitoCollegateDaKKit(DBData, Nothing, KKit)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    Public Function RecuperaRigheInTransitoCollegateDaKKit(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal KKit As Integer) As ArrayList
        Try
            Dim sql As String = "SELECT * FROM dt_offven_tran"
            sql += " WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND (STATO IS NULL OR STATO = '')"
            ' Excludes the row whose own key equals KKit. For KKit 50, rows 51 and 52 with KKIT =
            ' 50 are returned, but row 50 is not, even if it also has KKIT = 50; the query above
            ' would include it.
            sql += " AND CHIAVE <> " & KKit
            sql += " AND KKIT = " & KKit
            sql += " ORDER BY CHIAVE"

            Dim cmd As Odbc.OdbcCommand
            If DBDataTran Is Nothing Then
                cmd = New Odbc.OdbcCommand(sql, DBData)
            Else
                cmd = New Odbc.OdbcCommand(sql, DBData, DBDataTran)
            End If
            cmd.Parameters.AddWithValue("DITTA", Login.Azienda & "")

            Dim ListaRighe As New ArrayList

            Dim da As New Odbc.OdbcDataAdapter(cmd)
            Dim dt As New DataTable
            da.Fill(dt)

            Dim Row As Object
            For Each Row In dt.Rows
                'precarica le note della riga
                Dim ArrNote = PrelevaNoteRigaInTransito(DBData, DBDataTran, Row("CHIAVE"), FunzioniCommenti.ModalitaRestituzioneNota.TextBox)
                'carica le righe
                ListaRighe.Add(RiempiStrutturaRigaOffertaInTransito(Row, ArrNote))
            Next

            Return ListaRighe

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function
    Public Function EliminaRigaOffertaVenditaInTransito(ByVal Chiave As Integer) As Boolean
        Dim dbLocal As New Odbc.OdbcConnection
        Dim tran As Odbc.OdbcTransaction = Nothing
        Try

            dbLocal.ConnectionString = Login.DBAziendaString
            dbLocal.Open()
            ' All deletions done by the inner overloads share this transaction, so notes,
            ' reference, row and linked kit rows are committed or rolled back together.
            tran = dbLocal.BeginTransaction

            If Not EliminaRigaOffertaVenditaInTransito(dbLocal, tran, Chiave) Then
                ' The inner overload reports failure as False, so it is turned into an exception
                ' here to reach the rollback in the Catch block.
                Throw New Exception("er_EliminaRigaOffertaVenditaInTransito")
            End If

            tran.Commit()
            dbLocal.Close()

            Return True

        Catch ex As Exception
            ' tran is still Nothing if Open or BeginTransaction failed, and in that case there is
            ' nothing to roll back.
            If Not tran Is Nothing Then tran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If dbLocal.State <> ConnectionState.Closed Then dbLocal.Close()
        End Try
    End Function
    Public Function EliminaRigaOffertaVenditaInTransito(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveRiga As Integer) As Boolean
        Try
            ' Recupera della riga di origine
            Dim RigaOrigine As RigaOffertaInTransito = RecuperaRigaOffertaVenditaInTransito(DBdata, DBdataTran, ChiaveRiga, True, FunzioniCommenti.ModalitaRestituzioneNota.Html)
            ' A missing row fails here either way: either Chiave is not positive or reading it
            ' throws, and both paths log and return False without deleting anything.
            If RigaOrigine.Chiave <= 0 Then
                Throw New Exception("er_RigaOrigine")
            End If


            If Not EliminaRigaOffertaVenditaInTransito(DBdata, DBdataTran, RigaOrigine) Then
                Throw New Exception("er_EliminaRigaOffertaVenditaInTransito")
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Deletes in a fixed order: notes, then the order reference, then the row itself, then rows
    ''' linked to it by KKIT. It uses only the caller's transaction, so on False the caller must
    ''' roll back to undo any steps that already ran.
    ''' </summary>
    Public Function EliminaRigaOffertaVenditaInTransito(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal RigaOrigine As RigaOffertaInTransito) As Boolean
        Try
            ' CANCELLAZIONE NOTE DELLE RIGHE E REFERENZE RIGHE

            If RigaOrigine.ListaNote IsNot Nothing Then
                For Each objNota As FunzioniCommenti.Nota In RigaOrigine.ListaNote
                    ' A note that fails to delete stops the whole removal. The note key in the
                    ' message tells which note failed.
                    If Not EliminaNotaRigaInTransito(DBdata, DBdataTran, objNota.Chiave) Then
                        Throw New Exception("er_EliminaNotaRigaInTransito_" & objNota.Chiave)
                    End If
                Next
            End If


            ' eliminazione della referenza che mappa puntamento agli ordini
            Dim referenzaRiga As ReferenzaRigaTransito = RecuperaReferenzaRigaTransito(DBdata, DBdataTran, RigaOrigine.Chiave)
            ' A Chiave that is not positive is taken to mean that no reference exists for this
            ' row, and that step is skipped.
            If referenzaRiga.Chiave > 0 Then
                If Not EliminaReferenzaRigaTransito(DBdata, DBdataTran, referenzaRiga.Chiave) Then
                    Throw New Exception("er_EliminaReferenzaRigaTransito_" & RigaOrigine.Chiave)
                End If

            End If

            ' CANCELLAZIONE DELLA RIGA VERA E PROPRIA (riga origine)
            Dim where As New Specialized.StringCollection
            where.Add("CHIAVE=" & RigaOrigine.Chiave)
            ' Tento la cancellazione
            If Utility.DeleteRecord(DBdata, DBdataTran, "dt_offven_tran", where, True) <> 1 Then
                Throw New Exception("er_EliminaRigaOffertaVenditaInTransito")
            End If


            'cancella eventuale righe collegate a KKIT se il caso
            If Not EliminaRigheInTransitoCollegateKKit(DBdata, DBdataTran, RigaOrigine.Chiave) Then
                Throw New Exception("er_EliminaRigheInTransitoCollegateKKit_" & RigaOrigine.Chiave)
            End If


            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' elimina le righe in transito legate al kit ritornato via parametro
    ''' </summary>
    Public Function EliminaRigheInTransitoCollegateKKit(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal ChiaveRiga As Integer) As Boolean
        Try
            'cancella eventuale righe collegate a KKIT
            Dim where As New Specialized.StringCollection
            ' Deletes every transit row whose KKIT equals the given key, with no DITTA or STATO
            ' filter, unlike the KKIT reads above.
            where.Add("KKIT=" & ChiaveRiga)
            ' Zero deleted rows still counts as success, because a row need not have linked kit
            ' rows; only a negative result is treated as an error.
            If Utility.DeleteRecord(DBData, DBDataTran, "dt_offven_tran", where, True) <= -1 Then
                Throw New Exception("er_Utility.DeleteRecord KKIT = " & ChiaveRiga)
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Transaction wrapper for deleting by promotion: it opens its own connection and transaction
    ''' and forwards the customer, sales reason, promotion detail key and price list key unchanged.
    ''' </summary>
    Public Function EliminaRigheOffertaInTransitoDaPromozione(ByVal Cliente As String, ByVal CausaleVendita As String, ByVal ChiaveDettaglioPromozione As Integer, ByVal ChiaveListino As Integer) As Boolean
        Dim dbLocal As New Odbc.OdbcConnection
        Dim tran As Odbc.OdbcTransaction = Nothing
        Try

            dbLocal.ConnectionString = Login.DBAziendaString
            dbLocal.Open()
            tran = dbLocal.BeginTransaction

            ' The same connection and transaction are passed on, so the inner deletions are
            ' committed together below or rolled back together in the Catch block.
            If Not EliminaRigheOffertaInTransitoDaPromozione(dbLocal, tran, Cliente, CausaleVendita, ChiaveDettaglioPromozione, ChiaveListino) Then
                Throw New Exception("er_EliminaRigheOffertaInTransitoDaPromozione")
            End If

            tran.Commit()
            dbLocal.Close()

            Return True

        Catch ex As Exception
            ' Rolls back when the inner call returned False or threw. tran is Nothing only when
            ' the failure happened before the transaction began.
            If Not tran Is Nothing Then tran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If dbLocal.State <> ConnectionState.Closed Then dbLocal.Close()
        End Try
    End Function
#End Region
End Class
