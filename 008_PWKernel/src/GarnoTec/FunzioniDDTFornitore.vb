' Manages supplier delivery-note (DDT) rows held in transit in dt_ddtfor_tran and their notes in
' dt_ddtfor_tran_note. It deletes rows together with their notes and linked quality-control
' withdrawals, sets the order-row closing flag, inserts, edits, deletes and reads notes, and turns
' in-transit rows into a real DDT with its header. Most operations come in pairs. An outer
' overload opens a connection from Login.DBAziendaString, starts a transaction, calls the inner
' overload, then commits or rolls back and closes. The inner overload takes the caller's
' connection and transaction, so several steps share one unit of work. Errors are logged with
' Login.Utente and turned into False, Nothing or -1.
Imports PWKernel
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Imports Ionic.Zip
Imports System.Web
Imports Siberix.ReportWriter
Imports OfficeOpenXml
Imports OfficeOpenXml.Style
Imports System.Drawing

Namespace Global.PWKernel
Partial Public Class FunzioniDDTFornitore


#Region " DDT In Transito "

    ''' <summary>
    ''' Deletes one in-transit row inside the caller's transaction: first its notes, then the row,
    ''' then the quality-control withdrawals tied to it. Which withdrawals go depends on the row.
    ''' For a subcontract customer-order row with both order keys positive, it removes the component
    ''' withdrawals of every bill of that order row. Otherwise, for a supplier-return receipt
    ''' causale of either kind, it removes the withdrawals keyed on the row itself. Any failure
    ''' throws internally and returns False, leaving the rollback to the caller.
    ''' </summary>
    Public Function EliminaRigaDDTFornitoreInTransito(ByRef dbDataRead As OdbcConnection, ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal RigaOrigine As RigaDDTInTransito, objCausale As FunzioniAnagrafiche.CausaleAcquisto) As Boolean

        ' Each step below throws an "er_" code on failure, so the catch block is the single exit
        ' for errors and nothing is committed or rolled back here.
        Try
            'Elimino le note associate alla riga
            If RigaOrigine.ListaNote IsNot Nothing Then
                ' ListaNote is filled only when the rows were read with their notes; when it is
                ' Nothing, no note is touched and only the row and withdrawals are deleted.
                For Each objNota As FunzioniCommenti.Nota In RigaOrigine.ListaNote
                    ' Notes go before the row that owns them; the note key is appended to the
                    ' error code so the log shows which note failed.
                    If Not EliminaNotaRigaInTransito(DBdata, DBdataTran, objNota.Chiave) Then Throw New Exception("er_EliminaNotaRigaInTransito_" & objNota.Chiave)
                Next
            End If

            Dim where As New Collections.Specialized.StringCollection
            ' The row is addressed only by its key CHIAVE.
            where.Add("CHIAVE=" & RigaOrigine.Chiave)
            ' Utility.DeleteRecord must report exactly 1; any other count, for example 0 when the
            ' row is already gone, aborts the whole deletion.
            If Utility.DeleteRecord(DBdata, DBdataTran, "dt_ddtfor_tran", where) <> 1 Then Throw New Exception("er_EliminaRigaDDTFornitoreInTransito")

            ' All three conditions must hold, so an order row with ChiaveOrdine = 0 skips this
            ' branch and falls through to the causale test below. objCausale is read only in that
            ' ElseIf.
            If RigaOrigine.TipoOrdine = TipoOrdine.ClienteContoLavoro AndAlso RigaOrigine.ChiaveOrdine > 0 AndAlso RigaOrigine.ChiaveRigaOrdine > 0 Then

                Dim FunzioniControlloQualita As New PWKernel.FunzioniControlloQualita(Login)

                Dim FunzioniOrdiniContoLavoro As New PWKernel.FunzioniOrdiniContoLavoro(Login)
                ' Walks each bill of the subcontract order row, because the component withdrawals
                ' are stored per bill rather than per DDT row.
                For Each Distinta As FunzioniOrdiniContoLavoro.DistintaRigaOrdineContoLavoro In FunzioniOrdiniContoLavoro.RecuperaDistinteRigaOrdineContoLavoro(DBdata, DBdataTran, RigaOrigine.ChiaveRigaOrdine)

                    ' Withdrawals are selected by bill key, the row's origin warehouse and the
                    ' in-transit row key, so only those made for this row are removed.
                    For Each objPrelievo As FunzioniControlloQualita.Prelievo In FunzioniControlloQualita.RecuperaPrelievi(DBdata, DBdataTran, FunzioniControlloQualita.TipoDestinazionePrelievo.ScaricoComponentiImpiegatiDaTerzistaInTransito, Distinta.Chiave, RigaOrigine.MagazzinoOrigine, RigaOrigine.Chiave)
                        ' The read connection is passed alongside the transactional one; the first
                        ' withdrawal that cannot be deleted stops the loop.
                        If Not FunzioniControlloQualita.EliminaPrelievo(dbDataRead, DBdata, DBdataTran, objPrelievo.Chiave, True) Then Throw New Exception("er_EliminaPrelievo")
                    Next

                Next

            ElseIf objCausale.TipoCausale = FunzioniAnagrafiche.TipoCausaleAcquisto.RicezioneResoFornitore OrElse objCausale.TipoCausale = FunzioniAnagrafiche.TipoCausaleAcquisto.RicezioneResoForFatt Then

                Dim FunzioniControlloQualita As New PWKernel.FunzioniControlloQualita(Login)

                ' For returns, the in-transit row key is used both as the withdrawal source key
                ' and as the row key.
                For Each objPrelievo As FunzioniControlloQualita.Prelievo In FunzioniControlloQualita.RecuperaPrelievi(DBdata, DBdataTran, FunzioniControlloQualita.TipoDestinazionePrelievo.PrelievoDaTerzistaInTransito, RigaOrigine.Chiave, RigaOrigine.MagazzinoOrigine, RigaOrigine.Chiave)
                    If Not FunzioniControlloQualita.EliminaPrelievo(dbDataRead, DBdata, DBdataTran, objPrelievo.Chiave, True) Then Throw New Exception("er_EliminaPrelievo")
                Next

            End If

            Return True
        Catch ex As Exception
            ' Only logs and reports False; the transaction stays open for the caller to roll back.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Standalone entry point that deletes every in-transit row of a DDT number and supplier in one
    ''' transaction. The write connection and a separate read-only connection both point at the
    ''' company database.
    ''' </summary>
    Public Function EliminaRigheDDTFornitoreInTransito(ByVal NumeroDDT As String, ByVal Fornitore As String) As Boolean

        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing
        Dim dbDataRead As New Odbc.OdbcConnection

        Try

            'Apro il DB
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            ' The transaction exists only on DBdata; every write in the inner call must go through
            ' DBdata and DBdataTran to be undone together.
            DBdataTran = DBdata.BeginTransaction

            ' DB read only
            dbDataRead.ConnectionString = Login.DBAziendaString
            ' This connection carries no transaction; it is handed on for lookups such as the
            ' causale and the withdrawal deletion.
            dbDataRead.Open()

            ' A False from the inner overload becomes an exception here, so the rollback in the
            ' catch block runs.
            If Not EliminaRigheDDTFornitoreInTransito(dbDataRead, DBdata, DBdataTran, NumeroDDT, Fornitore) Then Throw New Exception("er_EliminaRigheDDTFornitoreInTransito")

            'Committo
            DBdataTran.Commit()

            'Apro il DB
            DBdata.Close()
            ' Both connections are closed on success; the Finally block repeats this for the error
            ' path.
            dbDataRead.Close()

            'esco con valore positivo
            Return True
        Catch ex As Exception
            'faccio il rollback, chiudo ed esco con valore negativo
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' Closes whatever is still open after any exit, including the failure paths.
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
            If dbDataRead.State <> ConnectionState.Closed Then dbDataRead.Close()
        End Try

    End Function

    ''' <summary>
    ''' Deletes all in-transit rows of a DDT number and supplier within the caller's transaction.
    ''' Rows are read with their notes, in TextBox form, so that each row's ListaNote is filled for
    ''' the per-row deletion. With no matching rows, nothing is deleted and True is returned.
    ''' </summary>
    Public Function EliminaRigheDDTFornitoreInTransito(ByRef dbDataRead As OdbcConnection, ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal NumeroDDT As String, ByVal Fornitore As String) As Boolean

        Try

            Dim FunzioniAnagrafiche As New FunzioniAnagrafiche(Login)

            ' Starts with an empty causale; its code serves as the "not yet loaded" marker for the
            ' loop.
            Dim Causale As New FunzioniAnagrafiche.CausaleAcquisto

            For Each RigaOrigine As RigaDDTInTransito In RecuperaRigheDDTFornitoreInTransito(DBdata, DBdataTran, NumeroDDT, Fornitore, True, FunzioniCommenti.ModalitaRestituzioneNota.TextBox)

                ' The causale is fetched only for the first row and reused for every later row of
                ' the same DDT.
                If Trim(Causale.Codice) = "" Then
                    Causale = FunzioniAnagrafiche.RecuperaCausaleAcquisto(dbDataRead, RigaOrigine.Causale)
                    ' An empty code after lookup means the causale was not found; the error code
                    ' carries the causale code being looked up.
                    If Causale.Codice = "" Then Throw New Exception("ER_RecuperaCausaleAcquisto_" & RigaOrigine.Causale)
                End If

                ' The first row that fails stops the loop; rows already deleted are undone only if
                ' the caller rolls back.
                If Not EliminaRigaDDTFornitoreInTransito(dbDataRead, DBdata, DBdataTran, RigaOrigine, Causale) Then Throw New Exception("er_EliminaRigaDDTFornitoreInTransito")

            Next

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Standalone entry point that sets or clears the order-row closing flag of one in-transit row
    ''' in its own transaction.
    ''' </summary>
    Public Function SettaFlagSaldaRigaOrdineSuRigaDDTFornitoreInTransito(ByVal Chiave As Integer, SaldaRigaOridne As Boolean) As Boolean

        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing

        Try

            'Apro il DB
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            ' The transaction wraps a single flag update, so a failed update is rolled back rather
            ' than left half-applied.
            DBdataTran = DBdata.BeginTransaction()

            If Not SettaFlagSaldaRigaOrdineSuRigaDDTFornitoreInTransito(DBdata, DBdataTran, Chiave, SaldaRigaOridne) Then Throw New Exception("er_SettaFlagSaldaRigaOrdineSuRigaDDTFornitoreInTransito")

            'Committo
            DBdataTran.Commit()

            'Apro il DB
            DBdata.Close()

            'esco con valore positivo
            Return True

        Catch ex As Exception
            'faccio il rollback
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()

            Utility.LogRecord(ex, Login.Utente)
            Return False

        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try

    End Function

    ''' <summary>
    ''' Writes the flag through Utility.SetFlag on the row with key Chiave, inside the caller's
    ''' transaction.
    ''' </summary>
    Public Function SettaFlagSaldaRigaOrdineSuRigaDDTFornitoreInTransito(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer, SaldaRigaOridne As Boolean) As Boolean

        Try

            Dim Where As New Collections.Specialized.StringCollection
            Where.Add("CHIAVE=" & Chiave)
            ' The Boolean is stored as lowercase text: True becomes "True" and then "true" in
            ' SALDARIGAORDINE. Any count other than 1 is treated as failure, for example a missing
            ' key.
            If Utility.SetFlag(DBdata, DBdataTran, "dt_ddtfor_tran", SaldaRigaOridne.ToString.ToLower, "SALDARIGAORDINE", Where) <> 1 Then Throw New Exception("er_SettaFlagSaldaRigaOrdineSuRigaDDTFornitoreInTransito")

            'esco con valore positivo
            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Standalone entry point that adds one note to an in-transit row in its own transaction.
    ''' </summary>
    Public Function InserisciNotaRigaInTransito(ByVal ChiaveRiga As Integer, ByVal Nota As String) As Boolean

        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing

        Try

            'Apro il DB
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()

            ' The commit happens only in the success branch; a False result throws so the catch
            ' block rolls back.
            Dim retvalue As Boolean = InserisciNotaRigaInTransito(DBdata, DBdataTran, ChiaveRiga, Nota)
            If retvalue = False Then
                Throw New Exception("er_InserisciNotaRigaInTransito")
            Else
                'Committo
                DBdataTran.Commit()
            End If

            'Apro il DB
            DBdata.Close()

            'esco con valore positivo
            Return True

        Catch ex As Exception
            'faccio il rollback
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()

            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try

    End Function

    ''' <summary>
    ''' Adds a note to dt_ddtfor_tran_note inside the caller's transaction, linked to its row
    ''' through the CHIAVERIGA value in the hashtable.
    ''' </summary>
    Public Function InserisciNotaRigaInTransito(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRiga As Integer, ByVal Nota As String) As Boolean

        Try
            Dim FunzioniCommenti As New FunzioniCommenti(Login)

            'costruzione dell'hashtable
            Dim ht As New Hashtable
            ' This is the only column given besides the note text, so the new note is tied to its
            ' row by ChiaveRiga alone.
            ht.Add("CHIAVERIGA", ChiaveRiga)

            ' aggiungo la nota
            Dim result As Integer = FunzioniCommenti.InserisciNuovoCommento(DBdata, DBdataTran, "dt_ddtfor_tran_note", ht, Nota, True)
            ' A result of zero or below from InserisciNuovoCommento counts as failure.
            If result <= 0 Then
                Throw New Exception("er_InserisciNuovoCommento")
            End If

            'esco con valore positivo
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Standalone entry point that changes the text of one note in its own transaction.
    ''' </summary>
    Public Function ModificaNotaRigaInTransito(ByVal ChiaveNota As Integer, ByVal Nota As String) As Boolean

        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing

        Try

            'Apro il DB
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()

            Dim retvalue As Boolean = ModificaNotaRigaInTransito(DBdata, DBdataTran, ChiaveNota, Nota)
            If retvalue = False Then
                Throw New Exception("er_ModificaNotaRigaInTransito")
            Else
                'Committo
                DBdataTran.Commit()
            End If

            'Apro il DB
            DBdata.Close()

            'esco con valore positivo
            Return True

        Catch ex As Exception
            'faccio il rollback
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()

            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try

    End Function

    ''' <summary>
    ''' Changes a note's text inside the caller's transaction. The note is addressed by ChiaveNota
    ''' alone, since the collection handed to ModificaCommento stays empty.
    ''' </summary>
    Public Function ModificaNotaRigaInTransito(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveNota As Integer, ByVal Nota As String) As Boolean

        Try

            Dim FunzioniCommenti As New FunzioniCommenti(Login)

            Dim ht As New Specialized.StringCollection

            Dim bRet As Boolean = FunzioniCommenti.ModificaCommento(DBdata, DBdataTran, "dt_ddtfor_tran_note", ChiaveNota, Nota, ht, False, True)
            If bRet = False Then
                Throw New Exception("er_ModificaCommento")
            End If

            'esco con valore positivo
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Standalone entry point that deletes one note by key in its own transaction.
    ''' </summary>
    Public Function EliminaNotaRigaInTransito(ByVal ChiaveNota As Integer) As Boolean

        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing

        Try

            'Apro il DB
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            Dim retvalue As Boolean = EliminaNotaRigaInTransito(DBdata, DBdataTran, ChiaveNota)
            If retvalue = False Then
                Throw New Exception("er_EliminaNotaRigaInTransito")
            Else
                'Committo
                DBdataTran.Commit()
            End If

            'Apro il DB
            DBdata.Close()

            'esco con valore positivo
            Return True

        Catch ex As Exception
            'faccio il rollback
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()

            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try

    End Function

    ''' <summary>
    ''' Deletes the note whose CHIAVE equals ChiaveNota; this is the same routine
    ''' EliminaRigaDDTFornitoreInTransito calls for each note of a row.
    ''' </summary>
    Public Function EliminaNotaRigaInTransito(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveNota As Integer) As Boolean

        Try
            Dim FunzioniCommenti As New FunzioniCommenti(Login)

            Dim where As New Collections.Specialized.StringCollection
            where.Add("CHIAVE=" & ChiaveNota)
            If Not FunzioniCommenti.EliminaCommento(DBdata, DBdataTran, "dt_ddtfor_tran_note", where) Then
                Throw New Exception("er_EliminaCommento")
            End If

            'esco con valore positivo
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Reads all notes of an in-transit row on its own connection, without a transaction. It
    ''' returns Nothing when an error is logged.
    ''' </summary>
    Public Function PrelevaNoteRigaInTransito(ByVal ChiaveRiga As Integer) As ArrayList

        Dim DBdata As New Odbc.OdbcConnection

        Try

            'Apro il DB
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim lista As ArrayList = PrelevaNoteRigaInTransito(DBdata, Nothing, ChiaveRiga)

            'Apro il DB
            DBdata.Close()

            'esco con valore positivo
            Return lista
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try

    End Function

    ''' <summary>
    ''' Convenience overload for callers holding an open connection but no transaction; it passes
    ''' Nothing as the transaction.
    ''' </summary>
    Public Function PrelevaNoteRigaInTransito(ByRef DBdata As OdbcConnection, ByVal ChiaveRiga As Integer) As ArrayList

        Try

            Dim lista As ArrayList = PrelevaNoteRigaInTransito(DBdata, Nothing, ChiaveRiga)

            'esco con valore positivo
            Return lista

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Lists the notes of one row, selected by CHIAVERIGA, always in TextBox form whatever the
    ''' caller wants.
    ''' </summary>
    Public Function PrelevaNoteRigaInTransito(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRiga As Integer) As ArrayList

        Try

            ' The empty list created here is replaced by the result of PrelevaNote.
            Dim lista As New ArrayList
            Dim FunzioniCommenti As New FunzioniCommenti(Login)

            'Preparo un'altra where
            Dim where As New Collections.Specialized.StringCollection
            where.Add("CHIAVERIGA=" & ChiaveRiga)

            'Prelevo la nota
            lista = FunzioniCommenti.PrelevaNote(DBdata, DBdataTran, "dt_ddtfor_tran_note", FunzioniCommenti.ModalitaRestituzioneNota.TextBox, where)

            'esco con valore positivo
            Return lista

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Reads a single note by key on its own connection. It defaults to Html form, unlike the row
    ''' note list, which always uses TextBox.
    ''' </summary>
    Public Function RecuperaNotaRigaInTransito(ByVal ChiaveNota As Integer, Optional ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html) As FunzioniCommenti.Nota

        Dim DBdata As New Odbc.OdbcConnection

        Try

            'Apro il DB
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim Nota As FunzioniCommenti.Nota = RecuperaNotaRigaInTransito(DBdata, ChiaveNota, ModalitaRestituzione)

            'Apro il DB
            DBdata.Close()

            'esco con valore positivo
            Return Nota
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try

    End Function

    ''' <summary>
    ''' Fetches one note by CHIAVE; this overload takes no transaction, so none is passed to
    ''' PrelevaNota.
    ''' </summary>
    Public Function RecuperaNotaRigaInTransito(ByRef DBdata As OdbcConnection, ByVal ChiaveNota As Integer, Optional ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html) As FunzioniCommenti.Nota

        Try
            Dim FunzioniCommenti As New FunzioniCommenti(Login)

            'costruisco la where
            Dim where As New Specialized.StringCollection
            where.Add("CHIAVE=" & ChiaveNota)

            'eseguo
            Dim objNota As FunzioniCommenti.Nota = FunzioniCommenti.PrelevaNota(DBdata, "dt_ddtfor_tran_note", ModalitaRestituzione, where)

            Return objNota

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Standalone entry point that builds a real DDT from the in-transit rows and returns the new
    ''' header id, or -1 on failure. It opens three connections: a transactional one and a plain one
    ''' on the company database, plus one on Login.DBString.
    ''' </summary>
    Public Function CreaNuovaDDTDaRigheInTransito(ByVal NumeroDDT As String, ByVal DataDDT As Integer, ByVal Fornitore As String, ByVal Causale As String, ByVal MagazzinoOrigine As String, ByVal MagazzinoDestinazione As String _
                                                  , ByVal Triangolazione As FunzioniDDTFornitore.Triangolazione, ByVal CodiceFornitoreTriangolazione As String, ByVal DataMovimenti As Integer, ByVal DataConsegnaRichiestaTriangolazione As Integer, ByVal ValutaTriangolazione As String, ByVal RifermentiTriangolazione As String, ByVal DataRiferimentiTriangolazione As Integer, ByVal ModalitaPagamento As String _
                                                  , ByVal DataArrivo As Integer, ByVal DataArrivoEffettiva As Integer, ByVal NotaSpedizione As String, ByVal MaterialeInEntrata As FunzioniDDTFornitore.MaterialeInEntrata _
                                                  , ByVal modCons As String, ByVal modSped As String, ByVal magaArrivoMerce As String, ByVal dataAccettazione As String, ByVal magaAccettazione As String, ByVal numSpedizione As String, ByVal idTrasporto As String, ByVal Colli As Decimal, ByVal Pallet As Decimal, ByVal ColliSfusi As Decimal) As Integer

        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing
        Dim DBapplicativo As New Odbc.OdbcConnection
        ' DBapplicativo and DBsicurezza are passed on as DBdataRead and dbSys; neither takes part
        ' in the transaction.
        Dim DBsicurezza As New Odbc.OdbcConnection

        Try

            'Apro il DB
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()

            DBapplicativo.ConnectionString = Login.DBAziendaString
            DBapplicativo.Open()

            DBsicurezza.ConnectionString = Login.DBString
            DBsicurezza.Open()

            Dim IdDDT As Integer = CreaNuovaDDTDaRigheInTransito(DBsicurezza, DBapplicativo, DBdata, DBdataTran, NumeroDDT, DataDDT, Fornitore, Causale, MagazzinoOrigine, MagazzinoDestinazione _
                                , Triangolazione, CodiceFornitoreTriangolazione, DataMovimenti, DataConsegnaRichiestaTriangolazione, ValutaTriangolazione, RifermentiTriangolazione, DataRiferimentiTriangolazione, ModalitaPagamento _
                                , DataArrivo, DataArrivoEffettiva, NotaSpedizione, MaterialeInEntrata, modCons, modSped, magaArrivoMerce, dataAccettazione, magaAccettazione, numSpedizione, idTrasporto, Colli, Pallet, ColliSfusi)

            ' A header id of zero or below means the inner call failed; throwing here rolls back
            ' the header and any rows already written.
            If IdDDT <= 0 Then Throw New Exception("er_CreaNuovaDDTDaRigheInTransito")

            'Committo
            DBdataTran.Commit()

            'Apro il DB
            DBdata.Close()
            DBapplicativo.Close()
            DBsicurezza.Close()

            'esco con valore positivo
            Return IdDDT

        Catch ex As Exception
            'faccio il rollback
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()

            Utility.LogRecord(ex, Login.Utente)
            Return -1
        Finally
            ' Each connection is closed in Finally if still open, so a failure part way through
            ' the opens leaves nothing behind.
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
            If DBapplicativo.State <> ConnectionState.Closed Then DBapplicativo.Close()
            If DBsicurezza.State <> ConnectionState.Closed Then DBsicurezza.Close()
        End Try

    End Function

    ''' <summary>
    ''' Creates the DDT header first, then converts the in-transit rows into DDT rows under that
    ''' header, all within the caller's transaction. The triangulation delivery date, currency,
    ''' references and reference date go only to the row conversion, not to the header. The header
    ''' id is returned, or -1 on failure.
    ''' </summary>
    Public Function CreaNuovaDDTDaRigheInTransito(ByRef dbSys As OdbcConnection, ByRef DBdataRead As OdbcConnection, ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal NumeroDDT As String, ByVal DataDDT As Integer, ByVal Fornitore As String, ByVal Causale As String, ByVal MagazzinoOrigine As String, ByVal MagazzinoDestinazione As String _
                                                  , ByVal Triangolazione As FunzioniDDTFornitore.Triangolazione, ByVal CodiceFornitoreTriangolazione As String, ByVal DataMovimenti As Integer, ByVal DataConsegnaRichiestaTriangolazione As Integer, ByVal ValutaTriangolazione As String, ByVal RifermentiTriangolazione As String, ByVal DataRiferimentiTriangolazione As Integer, ByVal ModalitaPagamento As String _
                                                 , ByVal DataArrivo As Integer, ByVal DataArrivoEffettiva As Integer, ByVal NotaSpedizione As String, ByVal MaterialeInEntrata As FunzioniDDTFornitore.MaterialeInEntrata _
                                                  , ByVal modCons As String, ByVal modSped As String, ByVal magaArrivoMerce As String, ByVal dataAccettazione As String, ByVal magaAccettazione As String, ByVal numSpedizione As String, ByVal idTrasporto As String, ByVal Colli As Decimal, ByVal Pallet As Decimal, ByVal ColliSfusi As Decimal) As Integer

        Try
            ' The header must exist first because its id is the key the converted rows are
            ' attached to. Two string arguments are passed as "" and one argument as Nothing.
            Dim IDDDT As Integer = CreaTestataDDTFornitore(DBdata, DBdataTran, NumeroDDT, DataDDT, Fornitore, Causale, MagazzinoOrigine, MagazzinoDestinazione _
                                                           , Triangolazione, CodiceFornitoreTriangolazione, DataMovimenti _
                                                           , ModalitaPagamento, "", "", DataArrivo, DataArrivoEffettiva, NotaSpedizione, MaterialeInEntrata _
                                                           , modCons, modSped, magaArrivoMerce, Nothing, dataAccettazione, magaAccettazione, numSpedizione, idTrasporto, Colli, Pallet, ColliSfusi)

            If IDDDT <= 0 Then
                ' The error code carries the DDT number so the log shows which document failed.
                Throw New Exception("er_CreaTestataDDTFornitore_" & NumeroDDT)
            End If

            ' Starts empty and is handed to the row conversion.
            Dim RigheDDT As New ArrayList

            ' If the conversion fails, the exception returns -1 while the header insert stays in
            ' the open transaction, to be undone by the caller's rollback.
            If Not DaRigheInTransitoARigheDDT(dbSys, DBdataRead, DBdata, DBdataTran, IDDDT, Triangolazione, DataConsegnaRichiestaTriangolazione, ValutaTriangolazione, RifermentiTriangolazione, DataRiferimentiTriangolazione, RigheDDT) Then
                Throw New Exception("er_DaRigheInTransitoARigheDDT_" & NumeroDDT)
            End If

            'ritorno OK = id della testata ddt
            Return IDDDT

        Catch ex As Exception
            ' Logs and returns -1, the failure value the outer overload checks with its "<= 0"
            ' test.
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try

    End Function

#End Region

End Class
End Namespace
