' Handles lot header records in dt_lotti_head and the stock rows tied to them in dt_lotti_giac,
' over ODBC. Most operations come as overloads: the one without a connection opens its own from
' Login.DBAziendaString (plus a transaction when it writes) and hands off to the overload that
' takes the caller's connection and transaction, so several steps can share one unit of work. Each
' shown method catches its own exceptions, logs them with Utility.LogRecord and Login.Utente, and
' returns False or Nothing. Deleting a header removes its stock rows one by one before the header
' row. Stock rows are read into a DataTable, and each row is mapped to GiacenzaLotto by one shared
' filler.
Imports System.Data.Odbc
Imports System.Collections.Specialized
Imports TelnoVan

Partial Public Class FunzioniControlloQualita

#Region " Funzioni controllo qualità relative al lotto produzione "

    ''' <summary>
    ''' Opens its own connection and transaction and runs the transactional overload. It commits
    ''' only when that overload returns True. Any failure rolls back, so neither the deleted stock
    ''' rows nor the header deletion persist on their own.
    ''' </summary>
    Public Function EliminaTestataLotto(ByVal ChiaveTestataLotto As Integer) As Boolean

        Dim DBdata As New OdbcConnection
        ' Stays Nothing until BeginTransaction succeeds, so the Catch rolls back only when a
        ' transaction really exists. For example, if Open fails, there is nothing to roll back.
        Dim DBdataTran As OdbcTransaction = Nothing

        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            'Apro la transazione
            DBdataTran = DBdata.BeginTransaction

            Dim rc As Boolean = EliminaTestataLotto(DBdata, DBdataTran, ChiaveTestataLotto)

            ' The inner overload signals failure by returning False, not by throwing. Raising here
            ' sends that case through the same Catch, so it is rolled back too.
            If rc = False Then Throw New Exception("er_EliminaTestataLotto")

            DBdataTran.Commit()
            DBdata.Close()

            EliminaTestataLotto = True

        Catch ex As Exception

            'Ripristina la transazione iniziale
            If Not (DBdataTran Is Nothing) Then DBdataTran.Rollback()

            Utility.LogRecord(ex, Login.Utente)

            EliminaTestataLotto = False

        Finally
            ' Reached after both paths. It closes only a connection that an exception left open,
            ' because the success path has already closed it.
            If Not (DBdata.State = ConnectionState.Closed) Then DBdata.Close()
        End Try

    End Function

    ''' <summary>
    ''' Works inside the caller's transaction and never commits or rolls back. On False the caller
    ''' must roll back, because some stock rows may already be deleted. If
    ''' ControllaPossibilitaEliminazioneTestataLotto refuses, it returns False without deleting
    ''' anything.
    ''' </summary>
    Public Function EliminaTestataLotto(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveTestataLotto As Integer) As Boolean

        Try

            If Me.ControllaPossibilitaEliminazioneTestataLotto(DBdata, DBdataTran, ChiaveTestataLotto) = True Then

                'Elimino prima le giacenze dal lotto
                Dim lstGiacenzeLotto As ArrayList = RecuperaGiacenzeLottoDaChiaveTestataLotto(DBdata, DBdataTran, ChiaveTestataLotto)

                ' A header with no stock rows gives an empty list, so the loop is skipped and only
                ' the header is deleted. If the lookup failed and returned Nothing, enumerating it
                ' throws, which is caught and returns False.
                For Each oGiacLotto As FunzioniControlloQualita.GiacenzaLotto In lstGiacenzeLotto
                    Dim rc As Boolean = Me.EliminaGiacenzaLotto(DBdata, DBdataTran, oGiacLotto.Chiave)
                    ' Stops at the first stock row that cannot be deleted. The rows deleted before
                    ' it stay deleted until the caller rolls back.
                    If rc = False Then Throw New Exception("er_EliminaGiacenzaLotto")
                Next

                'Elimino infine la riga dalla tabella
                Dim SLDatiWhere As New Collections.Specialized.StringCollection
                ' The integer key is concatenated into the condition, e.g. 42 gives "CHIAVE=42".
                SLDatiWhere.Add("CHIAVE=" & ChiaveTestataLotto)

                ' The result must equal 1. A header that is already gone, or a condition that
                ' matches more than one row, counts as a failure.
                Dim Rc2 As Integer = Utility.DeleteRecord(DBdata, DBdataTran, "dt_lotti_head", SLDatiWhere, True)
                If Rc2 <> 1 Then Throw New Exception("er_dt_lotti_testata")

                EliminaTestataLotto = True

            Else

                EliminaTestataLotto = False

            End If

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

            EliminaTestataLotto = False

        End Try

    End Function

    ''' <summary>
    ''' Returns True when no matching header exists, meaning the combination is still free. It
    ''' returns False both for a duplicate and for an error, so a caller cannot tell the two apart.
    ''' </summary>
    Public Function ControllaUnivocitaTestataLotto(ByVal LottoFittizio As Boolean, ByVal LottoEsterno As String, ByVal CodiceProdotto As String, ByVal CodiceElemento As String) As Boolean

        Dim DBdata As New OdbcConnection

        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            ' Passes Nothing as the transaction, so the command runs on the bare connection.
            Dim rc As Boolean = ControllaUnivocitaTestataLotto(DBdata, Nothing, LottoFittizio, LottoEsterno, CodiceProdotto, CodiceElemento)
            DBdata.Close()

            Return rc

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

            Return False

        Finally
            If Not (DBdata.State = ConnectionState.Closed) Then DBdata.Close()
        End Try

    End Function

    ''' <summary>
    ''' For a caller that already holds an open connection but no transaction. It forwards Nothing
    ''' as the transaction.
    ''' </summary>
    Public Function ControllaUnivocitaTestataLotto(ByRef DBdata As OdbcConnection, ByVal LottoFittizio As Boolean, ByVal LottoEsterno As String, ByVal CodiceProdotto As String, ByVal CodiceElemento As String) As Boolean

        Try

            Dim rc As Boolean = ControllaUnivocitaTestataLotto(DBdata, Nothing, LottoFittizio, LottoEsterno, CodiceProdotto, CodiceElemento)
            Return rc

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

            Return False

        End Try

    End Function

    ''' <summary>
    ''' Builds a COUNT query whose filters depend on the lot kind. Fictitious lots (TIPOLOTTO 'X')
    ''' are unique per product alone. Other lots are unique per product, external lot and element
    ''' among non-'X' headers. Example: with LottoFittizio False, product "P1", external lot "L7"
    ''' and element "E", an existing non-'X' header with those three values makes the count 1, and
    ''' the method returns False.
    ''' </summary>
    Public Function ControllaUnivocitaTestataLotto(ByRef DBdata As OdbcConnection, ByVal DBdataTran As OdbcTransaction, ByVal LottoFittizio As Boolean, ByVal LottoEsterno As String, ByVal CodiceProdotto As String, ByVal CodiceElemento As String) As Boolean

        Try
            Dim sSQL As String

            sSQL = "SELECT COUNT(*) FROM dt_lotti_head"
            sSQL &= " WHERE CODICEPRODOTTO=?"
            If LottoFittizio = True Then
                sSQL &= " AND TIPOLOTTO='X'"
            Else
                sSQL &= " AND TIPOLOTTO<>'X'"
                sSQL &= " AND LOTTOESTERNO=?"
                sSQL &= " AND CODICEELEMENTO=? "
            End If

            Dim DBcmd As OdbcCommand
            ' A command on a connection with a pending transaction must be enlisted in it. When
            ' the transaction is given, the count also sees rows written earlier in that same
            ' transaction.
            If DBdataTran Is Nothing Then
                DBcmd = New OdbcCommand(sSQL, DBdata)
            Else
                DBcmd = New OdbcCommand(sSQL, DBdata, DBdataTran)
            End If

            ' ODBC parameters are positional, so the AddWithValue order must match the order of
            ' the ? placeholders; the names are ignored. Appending "" turns a Nothing argument
            ' into an empty string, so it binds as "" rather than null.
            DBcmd.Parameters.AddWithValue("@CODICEPRODOTTO", CodiceProdotto & "")
            ' The two extra values are added only when the SQL contains their placeholders;
            ' otherwise the parameter count would not match.
            If LottoFittizio = False Then
                DBcmd.Parameters.AddWithValue("@LOTTOESTERNO", LottoEsterno & "")
                DBcmd.Parameters.AddWithValue("@CODICEELEMENTO", CodiceElemento & "")
            End If

            ' ExecuteScalar returns an Object, which is compared to 0 through late binding. Any
            ' positive count means the code is taken.
            If DBcmd.ExecuteScalar > 0 Then
                Return False
            Else
                Return True
            End If

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

            Return False

        End Try

    End Function

    ''' <summary>
    ''' Checks that an internal lot code is unused across every header, whatever the product or lot
    ''' kind. True means free; False means taken or an error occurred.
    ''' </summary>
    Public Function ControllaUnivocitaTestataLottoInterno(ByVal LottoInterno As String) As Boolean

        Dim DBdata As New OdbcConnection

        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim rc As Boolean = ControllaUnivocitaTestataLottoInterno(DBdata, Nothing, LottoInterno)
            DBdata.Close()
            Return rc

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

            Return False

        Finally
            If Not (DBdata.State = ConnectionState.Closed) Then DBdata.Close()
        End Try

    End Function

    Public Function ControllaUnivocitaTestataLottoInterno(ByRef DBdata As OdbcConnection, ByVal LottoInterno As String) As Boolean

        Try
            Dim rc As Boolean = ControllaUnivocitaTestataLottoInterno(DBdata, Nothing, LottoInterno)
            Return rc

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    Public Function ControllaUnivocitaTestataLottoInterno(ByRef DBdata As OdbcConnection, ByVal DBdataTran As OdbcTransaction, ByVal LottoInterno As String) As Boolean

        Try

            Dim sSQL As String

            sSQL = "SELECT COUNT(*) FROM dt_lotti_head"
            sSQL &= " WHERE LOTTOINTERNO=?"

            Dim DBcmd As OdbcCommand
            ' Enlists the command in the caller's transaction when one is given, for the same
            ' reason as in the external-lot check.
            If DBdataTran Is Nothing Then DBcmd = New OdbcCommand(sSQL, DBdata) Else DBcmd = New OdbcCommand(sSQL, DBdata, DBdataTran)
            DBcmd.Parameters.AddWithValue("@LOTTOINTERNO", LottoInterno & "")

            If DBcmd.ExecuteScalar > 0 Then
                Return False
            Else
                Return True
            End If

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Clears the origin reference on headers that point to one source document row, inside its own
    ''' transaction. It commits only when the transactional overload returns True.
    ''' </summary>
    Public Function RimuoviRiferimentiOrigineLotto(ByVal TipoRif As FunzioniControlloQualita.TipoRiferimentoOrigineLotto, ByVal ChiaveRif As Integer, ByVal ChiaveRigaRif As Integer) As Boolean

        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            'Apro la transazione
            DBdataTran = DBdata.BeginTransaction

            Dim rc As Boolean = RimuoviRiferimentiOrigineLotto(DBdata, DBdataTran, TipoRif, ChiaveRif, ChiaveRigaRif)
            ' The logged message carries the reference type, header key and row key, e.g. header
            ' 10 and row 3 end in "_10_3", so the failing reference can be identified from the
            ' log.
            If rc = False Then Throw New Exception("er_RimuoviRiferimentiOrigineLotto" & "_" & TipoRif & "_" & ChiaveRif & "_" & ChiaveRigaRif)

            DBdataTran.Commit()
            DBdata.Close()

            RimuoviRiferimentiOrigineLotto = True

        Catch ex As Exception

            'Ripristina la transazione iniziale
            If Not (DBdataTran Is Nothing) Then DBdataTran.Rollback()

            Utility.LogRecord(ex, Login.Utente)

            RimuoviRiferimentiOrigineLotto = False

        Finally
            If Not (DBdata.State = ConnectionState.Closed) Then DBdata.Close()
        End Try

    End Function

    ''' <summary>
    ''' Resets the header's origin type to '' and both origin keys to 0, and stamps the audit
    ''' columns with the current time, user and program. Only rows matching the row key, header key
    ''' and the type code for TipoRif are touched. It never commits; the caller owns the
    ''' transaction.
    ''' </summary>
    Public Function RimuoviRiferimentiOrigineLotto(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, _
                                                   ByVal TipoRif As FunzioniControlloQualita.TipoRiferimentoOrigineLotto, _
                                                   ByVal ChiaveRif As Integer, ByVal ChiaveRigaRif As Integer) As Boolean

        Try
            Dim sSQL As String

            sSQL = "UPDATE dt_lotti_head"
            sSQL &= " SET PWDATA=CURRENT_TIMESTAMP,"
            sSQL &= " PWUTENTE=?,"
            sSQL &= " PWPROGRAMMA=?,"
            sSQL &= " TIPORIFERIMENTOORIGINE='',"
            sSQL &= " CHIAVERIGARIFERIMENTOORIGINE=0,"
            sSQL &= " CHIAVETESTATARIFERIMENTOORIGINE=0"
            ' Both integer keys are concatenated, e.g. row 3 and header 10 give "WHERE
            ' CHIAVERIGARIFERIMENTOORIGINE=3 AND CHIAVETESTATARIFERIMENTOORIGINE=10".
            sSQL &= " WHERE CHIAVERIGARIFERIMENTOORIGINE=" & ChiaveRigaRif
            sSQL &= " AND CHIAVETESTATARIFERIMENTOORIGINE=" & ChiaveRif

            ' Maps the enum to the two-letter code stored in the table; Nessuno matches headers
            ' with an empty type. A value not listed adds no type filter, so headers of any type
            ' with those keys would be cleared.
            Select Case TipoRif
                Case FunzioniControlloQualita.TipoRiferimentoOrigineLotto.DDTFornitore
                    sSQL &= " AND TIPORIFERIMENTOORIGINE='DF'"
                Case FunzioniControlloQualita.TipoRiferimentoOrigineLotto.MovimentoMagazzino
                    sSQL &= " AND TIPORIFERIMENTOORIGINE='MM'"
                Case FunzioniControlloQualita.TipoRiferimentoOrigineLotto.ProduzioneInterna
                    sSQL &= " AND TIPORIFERIMENTOORIGINE='PI'"
                Case FunzioniControlloQualita.TipoRiferimentoOrigineLotto.Inventario
                    sSQL &= " AND TIPORIFERIMENTOORIGINE='IN'"
                Case FunzioniControlloQualita.TipoRiferimentoOrigineLotto.OrdineTerzista
                    sSQL &= " AND TIPORIFERIMENTOORIGINE='OT'"
                Case FunzioniControlloQualita.TipoRiferimentoOrigineLotto.OrdineAcquisto
                    sSQL &= " AND TIPORIFERIMENTOORIGINE='OA'"
                Case FunzioniControlloQualita.TipoRiferimentoOrigineLotto.Nessuno
                    sSQL &= " AND TIPORIFERIMENTOORIGINE=''"
            End Select

            Dim DBcmd As New OdbcCommand(sSQL, DBdata, DBdataTran)
            ' The order follows the placeholders: user first, then program, as they appear in the
            ' SET clause.
            DBcmd.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
            DBcmd.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")

            Dim IRows As Integer = DBcmd.ExecuteNonQuery
            ' Zero rows is accepted, meaning no header referenced that origin. More than one
            ' throws, and the outer rollback undoes the update.
            If IRows > 1 Then Throw New Exception("er_update_rif_dt_lotti_head" & "_" & TipoRif & "_" & ChiaveRif & "_" & ChiaveRigaRif)

            RimuoviRiferimentiOrigineLotto = True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RimuoviRiferimentiOrigineLotto = False
        End Try

    End Function

#End Region

#Region " Funzioni di lettura delle giacenze lotto associate alla testata lotto "

    ''' <summary>
    ''' Maps the row the enumerator currently points at to a GiacenzaLotto, so the caller must
    ''' already have called MoveNext. A TIPOLOTTO code not listed leaves TipoLotto at its default.
    ''' Any failing column conversion is logged and gives Nothing.
    ''' </summary>
    Private Function RiempiStrutturaGiacenzaLotto(ByVal RigheDati As IEnumerator) As GiacenzaLotto

        Try

            Dim oRM As New GiacenzaLotto

            oRM.Chiave = RigheDati.Current("CHIAVE")
            oRM.ChiaveTestataLotto = RigheDati.Current("CHIAVETESTATALOTTO")

            Select Case RigheDati.Current("TIPOLOTTO")

                Case "P"
                    oRM.TipoLotto = FunzioniControlloQualita.TipoLotto.Produzione

                Case "A"
                    oRM.TipoLotto = FunzioniControlloQualita.TipoLotto.Acquisto

                Case "T"
                    oRM.TipoLotto = FunzioniControlloQualita.TipoLotto.ContoLavoro

                Case "N"
                    oRM.TipoLotto = FunzioniControlloQualita.TipoLotto.NessunOrdine

                Case "X"
                    oRM.TipoLotto = FunzioniControlloQualita.TipoLotto.Fittizio

                Case "C"
                    oRM.TipoLotto = FunzioniControlloQualita.TipoLotto.RicevutoDaCliente

            End Select

            oRM.LottoInterno = RigheDati.Current("LOTTOINTERNO")
            oRM.LottoEsterno = RigheDati.Current("LOTTOESTERNO")
            oRM.CodiceProdotto = RigheDati.Current("CODICEPRODOTTO")
            oRM.Magazzino = RigheDati.Current("MAGAZZINO")
            oRM.Descrizione = RigheDati.Current("DESCRIZIONE")
            oRM.QuantitaCollaudata = RigheDati.Current("QUANTITACOLLAUDATA")
            oRM.QuantitaDisponibile = RigheDati.Current("QUANTITADISPONIBILE")
            oRM.QuantitaImpegnata = RigheDati.Current("QUANTITAIMPEGNATA")
            oRM.QuantitaUtilizzata = RigheDati.Current("QUANTITAUTILIZZATA")

            Return oRM

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Recupera la singola giacenza lotto, senza limitazioni a lotto, oppure a magazzino
    ''' </summary>
    Public Function RecuperaGiacenzaLotto(ByVal ChiaveGiacenzaLotto As Integer) As GiacenzaLotto

        Dim DBdata As New OdbcConnection

        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim oGiacLotto As GiacenzaLotto = RecuperaGiacenzaLotto(DBdata, ChiaveGiacenzaLotto)

            Return oGiacLotto

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If Not (DBdata.State = ConnectionState.Closed) Then DBdata.Close()

        End Try

    End Function

    ''' <summary>
    ''' For a caller that already holds an open connection. It leaves that connection open and uses
    ''' no transaction.
    ''' </summary>
    Public Function RecuperaGiacenzaLotto(ByRef DBdata As OdbcConnection, ByVal ChiaveGiacenzaLotto As Integer) As GiacenzaLotto

        Try
            Dim oGiacLotto As GiacenzaLotto = RecuperaGiacenzaLotto(DBdata, Nothing, ChiaveGiacenzaLotto)
            Return oGiacLotto
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Looks up one stock row by its key, with no filter on lot or warehouse. If nothing matches,
    ''' it returns Nothing.
    ''' </summary>
    Public Function RecuperaGiacenzaLotto(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveGiacenzaLotto As Integer) As GiacenzaLotto

        Try
            Dim sSQL As String

            sSQL = "SELECT * FROM dt_lotti_giac WHERE CHIAVE=" & ChiaveGiacenzaLotto

            Dim DBcmd As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then DBcmd = New OdbcCommand(sSQL, DBdata) Else DBcmd = New OdbcCommand(sSQL, DBdata, DBdataTran)
            Dim DBdar As New OdbcDataAdapter(DBcmd)

            ' Popolo il DataTable
            Dim DBdt As New DataTable
            DBdar.Fill(DBdt)

            ' Leggo le righe restituite dalla query
            Dim oRigaGiaz As GiacenzaLotto = Nothing
            Dim RigheDati As IEnumerator = DBdt.Rows.GetEnumerator()
            ' If the query returned several rows, each one overwrites the previous, so only the
            ' last is returned.
            While RigheDati.MoveNext

                oRigaGiaz = RiempiStrutturaGiacenzaLotto(RigheDati)

            End While

            Return oRigaGiaz

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Opens a connection, reads every stock row of the header, and closes the connection before
    ''' returning the list.
    ''' </summary>
    Public Function RecuperaGiacenzeLottoDaChiaveTestataLotto(ByVal ChiaveTestataLotto As Integer) As ArrayList

        Dim DBdata As New OdbcConnection

        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim lstGiacenzeLotto As ArrayList = RecuperaGiacenzeLottoDaChiaveTestataLotto(DBdata, Nothing, ChiaveTestataLotto)
            DBdata.Close()

            Return lstGiacenzeLotto

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    Public Function RecuperaGiacenzeLottoDaChiaveTestataLotto(ByRef DBdata As OdbcConnection, ByVal ChiaveTestataLotto As Integer) As ArrayList

        Try

            Dim lstGiacenzeLotto As ArrayList = RecuperaGiacenzeLottoDaChiaveTestataLotto(DBdata, Nothing, ChiaveTestataLotto)
            Return lstGiacenzeLotto

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Returns an empty list when the header has no stock rows, and Nothing on error. An entry can
    ''' be Nothing if that row failed to map.
    ''' </summary>
    Public Function RecuperaGiacenzeLottoDaChiaveTestataLotto(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveTestataLotto As Integer) As ArrayList

        Try

            Dim lstGiacenzeLotto As New ArrayList
            Dim sSQL As String

            sSQL = "SELECT * FROM dt_lotti_giac WHERE CHIAVETESTATALOTTO=" & ChiaveTestataLotto

            Dim DBcmd As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then DBcmd = New OdbcCommand(sSQL, DBdata) Else DBcmd = New OdbcCommand(sSQL, DBdata, DBdataTran)
            Dim DBdar As New OdbcDataAdapter(DBcmd)

            ' Popolo il DataTable
            Dim DBdt As New DataTable
            DBdar.Fill(DBdt)

            ' Leggo le righe restituite dalla query
            Dim RigheDati As IEnumerator = DBdt.Rows.GetEnumerator()
            ' Rows are added in the order the DataTable holds them. EliminaTestataLotto deletes
            ' them in that same order.
            While RigheDati.MoveNext

                lstGiacenzeLotto.Add(RiempiStrutturaGiacenzaLotto(RigheDati))

            End While

            Return lstGiacenzeLotto

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Recupera le giacenze di un lotto, legate a un magazzino richiesto
    ''' </summary>
    Public Function RecuperaGiacenzeLottoDaChiaveTestataLottoMagazzino(ByVal ChiaveTestataLotto As Integer, ByVal Magazzino As String) As GiacenzaLotto

        Dim DBdata As New OdbcConnection

        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim oRigaGiaz As GiacenzaLotto = RecuperaGiacenzeLottoDaChiaveTestataLottoMagazzino(DBdata, Nothing, ChiaveTestataLotto, Magazzino)
            DBdata.Close()

            Return oRigaGiaz

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    Public Function RecuperaGiacenzeLottoDaChiaveTestataLottoMagazzino(ByRef DBdata As OdbcConnection, ByVal ChiaveTestataLotto As Integer, ByVal Magazzino As String) As GiacenzaLotto

        Try

            Dim oRigaGiaz As GiacenzaLotto = RecuperaGiacenzeLottoDaChiaveTestataLottoMagazzino(DBdata, Nothing, ChiaveTestataLotto, Magazzino)
            Return oRigaGiaz

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Returns a single GiacenzaLotto despite the plural name. If several rows match the header and
    ''' warehouse, the last one wins; if none match, it returns Nothing.
    ''' </summary>
    Public Function RecuperaGiacenzeLottoDaChiaveTestataLottoMagazzino(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveTestataLotto As Integer, ByVal Magazzino As String) As GiacenzaLotto

        Try

            Dim sSQL As String

            sSQL = "SELECT * FROM dt_lotti_giac WHERE CHIAVETESTATALOTTO=" & ChiaveTestataLotto
            ' The warehouse is bound as a positional parameter, while the header key is
            ' concatenated into the SQL as an integer.
            sSQL &= " AND MAGAZZINO=?"

            Dim DBcmd As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then DBcmd = New OdbcCommand(sSQL, DBdata) Else DBcmd = New OdbcCommand(sSQL, DBdata, DBdataTran)
            DBcmd.Parameters.AddWithValue("@MAGAZZINO", Magazzino & "")
            Dim DBdar As New OdbcDataAdapter(DBcmd)

            ' Popolo il DataTable
            Dim DBdt As New DataTable
            DBdar.Fill(DBdt)

            ' Leggo le righe restituite dalla query
            Dim oRigaGiaz As GiacenzaLotto = Nothing
            Dim RigheDati As IEnumerator = DBdt.Rows.GetEnumerator()
            While RigheDati.MoveNext

                ' Each match overwrites the previous result, as in RecuperaGiacenzaLotto.
                oRigaGiaz = RiempiStrutturaGiacenzaLotto(RigheDati)

            End While

            Return oRigaGiaz

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

#End Region

End Class
