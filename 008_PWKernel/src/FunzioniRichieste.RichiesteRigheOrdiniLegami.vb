' Reads, inserts and deletes rows of dt_rich_leg, each of which links a request key to an order
' row, a DDT row or an invoice row and carries a quantity in COMPETENZA. Most operations come in
' pairs. The outer overload builds a connection from Login.DBAziendaString, begins a transaction,
' calls the overload that takes DBdata and DBdataTran, and then commits or rolls back. The inner
' overload works only inside the caller's connection and transaction, so several changes can be
' committed together. Inserts and deletes also adjust order progress by adding or subtracting the
' link's Competenza. Errors are logged through Utility.LogRecord and returned as Nothing or False
' instead of being thrown.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Imports System.Collections.Specialized

Partial Public Class FunzioniRichieste

#Region "Generale"

#Region "Producao"

#Region "Legami con ordine"

    ''' <summary>
    ''' Returns the links that match all three of invoice row, invoice and invoice type. Each row
    ''' read is turned into a structure by RiempiStrutturaRichiestaRigaOrdineLegame, in the order
    ''' the database returns them. The result is an empty list when nothing matches and Nothing on
    ''' any error, so callers must tell these two cases apart.
    ''' </summary>
    Public Function RecuperaRichiestaRigaOrdineLegameDaChiaveRigaFattura(ByRef DBdata As OdbcConnection,
                                                                          ByRef DBdataTran As OdbcTransaction,
                                                                          ByVal ChiaveRigaFattura As Integer,
                                                                          ByVal ChiaveFattura As Integer,
                                                                          ByVal TipoFattura As TelnoVan.TelnoVan.TipoFattura) As ArrayList
        Try
            ' The keys are concatenated straight into the statement. TipoFattura is an enum, so it
            ' is written as its numeric value, which is the same form the insert below uses for
            ' the TIPOFATTURA column.
            Dim strSQL As String = "SELECT * FROM dt_rich_leg WHERE CHIAVERIGAFATTURA=" & ChiaveRigaFattura
            strSQL &= " AND CHIAVEFATTURA=" & ChiaveFattura
            strSQL &= " AND TIPOFATTURA=" & TipoFattura

            Dim DataCmd As OdbcCommand = Nothing
            ' While a transaction is open on a connection, ODBC requires every command on that
            ' connection to be enlisted in it. Passing Nothing lets the same code also run on a
            ' connection with no open transaction.
            If DBdataTran Is Nothing Then
                DataCmd = New OdbcCommand(strSQL, DBdata)
            Else
                DataCmd = New OdbcCommand(strSQL, DBdata, DBdataTran)
            End If

            Dim DataCmdRead As OdbcDataAdapter = New OdbcDataAdapter(DataCmd)
            Dim DataTab As DataTable = New DataTable

            Call DataCmdRead.Fill(DataTab)
            Dim Righe As IEnumerator = DataTab.Rows.GetEnumerator()
            Dim Ritorno As New ArrayList
            ' The filler is given the enumerator itself, positioned on the current row, rather
            ' than the row.
            Do While Righe.MoveNext()
                Ritorno.Add(RiempiStrutturaRichiestaRigaOrdineLegame(Righe))
            Loop
            Return Ritorno
        Catch ex As Exception
            Call Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' This overload owns its connection: it opens it, reads without a transaction, and closes it
    ''' in the Finally block even when Open or the read fails. The inner overload already catches
    ''' its own errors, so a failed query comes back from it as Nothing and is returned here
    ''' unchanged.
    ''' </summary>
    Public Function RecuperaRichiestaRigaOrdineLegameDaChiaveRichiesta(ByVal ChiaveRichiesta As Integer) As ArrayList
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim Ritorno As ArrayList = RecuperaRichiestaRigaOrdineLegameDaChiaveRichiesta(DBdata, Nothing, ChiaveRichiesta)
            DBdata.Close()
            Return Ritorno
        Catch ex As Exception
            Call Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function


    ''' <summary>
    ''' For callers that hold an open connection but no transaction. It passes Nothing as the
    ''' transaction, so the command is not enlisted in one.
    ''' </summary>
    Public Function RecuperaRichiestaRigaOrdineLegameDaChiaveRichiesta(ByRef DBdata As OdbcConnection, _
                                                                        ByVal ChiaveRichiesta As Integer) As ArrayList
        Try

            Return RecuperaRichiestaRigaOrdineLegameDaChiaveRichiesta(DBdata, Nothing, ChiaveRichiesta)

        Catch ex As Exception
            Call Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Core read by request key. It returns every link of one request, whether to an order, a DDT
    ''' or an invoice, as a list of structures. The list is empty when there are none, and the
    ''' result is Nothing on error.
    ''' </summary>
    Public Function RecuperaRichiestaRigaOrdineLegameDaChiaveRichiesta(ByRef DBdata As OdbcConnection, _
                                                                        ByRef DBdataTran As OdbcTransaction, _
                                                                        ByVal ChiaveRichiesta As Integer) As ArrayList
        Try
            Dim strSQL As String = "SELECT * FROM dt_rich_leg WHERE CHIAVERICHIESTA=" & ChiaveRichiesta

            Dim DataCmd As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                DataCmd = New OdbcCommand(strSQL, DBdata)
            Else
                DataCmd = New OdbcCommand(strSQL, DBdata, DBdataTran)
            End If

            Dim DataCmdRead As OdbcDataAdapter = New OdbcDataAdapter(DataCmd)
            Dim DataTab As DataTable = New DataTable

            Call DataCmdRead.Fill(DataTab)
            Dim Righe As IEnumerator = DataTab.Rows.GetEnumerator()
            Dim Ritorno As New ArrayList
            Do While Righe.MoveNext()
                Ritorno.Add(RiempiStrutturaRichiestaRigaOrdineLegame(Righe))
            Loop
            Return Ritorno
        Catch ex As Exception
            Call Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Deletes one DDT link in a transaction of its own. The row deletion and the progress update
    ''' done by the inner overload either commit together or roll back together. VecchiaCompetenza
    ''' is the quantity that the link carried.
    ''' </summary>
    Public Function EliminaRichiestaRigaDDTLegame(ByVal ChiaveRichiesta As Integer, _
                                                   ByVal ChiaveRigaDDT As Integer, _
                                                   ByVal ChiaveDDT As Integer, _
                                                   ByVal TipoDDT As TelnoVan.TelnoVan.TipoDDT, _
                                                   ByVal VecchiaCompetenza As Double, _
                                                   Optional ByVal AggiornaQtaCommesse As Boolean = True) As Boolean


        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            ' The transaction is assigned before the inner call so that the Catch block can roll
            ' it back. If Open fails, DBdataTran is still Nothing and the rollback is skipped.
            DBdataTran = DBdata.BeginTransaction
            ' The inner overload reports failure by returning False rather than throwing. It is
            ' turned into an exception here so that the rollback path runs.
            If Not EliminaRichiestaRigaDDTLegame(DBdata, DBdataTran, ChiaveRichiesta, ChiaveRigaDDT, ChiaveDDT, TipoDDT, VecchiaCompetenza, AggiornaQtaCommesse) Then Throw New Exception("er_EliminaRichiestaRigaDDTLegame")
            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Call Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Deletes the link identified by request, DDT row, DDT and DDT type inside the caller's
    ''' transaction. Unless AggiornaQtaCommesse is False, it also removes the link's quantity from
    ''' order progress. It never commits or rolls back, so when it returns False the caller must
    ''' roll back, because the delete may already have run.
    ''' </summary>
    Public Function EliminaRichiestaRigaDDTLegame(ByRef DBdata As OdbcConnection, _
                                                   ByRef DBdataTran As OdbcTransaction, _
                                                   ByVal ChiaveRichiesta As Integer, _
                                                   ByVal ChiaveRigaDDT As Integer, _
                                                   ByVal ChiaveDDT As Integer, _
                                                   ByVal TipoDDT As TelnoVan.TelnoVan.TipoDDT, _
                                                   ByVal VecchiaCompetenza As Double, _
                                                   Optional ByVal AggiornaQtaCommesse As Boolean = True) As Boolean


        Try
            Dim Where As StringCollection
            Dim CollOpzioni As New StringCollection
            ' Each entry is one column=value condition. Together the four conditions single out
            ' the link, and they are handed to Utility.DeleteRecord as a collection.
            CollOpzioni.Add("CHIAVERICHIESTA=" & ChiaveRichiesta)
            CollOpzioni.Add("CHIAVERIGADDT=" & ChiaveRigaDDT)
            CollOpzioni.Add("CHIAVEDDT=" & ChiaveDDT)
            CollOpzioni.Add("TIPODDT=" & TipoDDT)
            Where = CollOpzioni
            ' Exactly one row must be removed. Zero means no link had these keys, more than one
            ' means the keys were not unique, and either case stops the method before order
            ' progress is touched.
            If Utility.DeleteRecord(DBdata, DBdataTran, "dt_rich_leg", Where, True) <> 1 Then Throw New Exception("er_EliminaRichiestaRigaDDTLegame")
            ' The quantity is passed negated, while the insert below passes Competenza with a
            ' positive sign. For example, a link with VecchiaCompetenza 5 sends -5 to the progress
            ' update for its request.
            If AggiornaQtaCommesse Then
                'aggiorno l'avanzamento dell'ordine
                If Not AggiornaAvanzamentoOrdineApprovvigionamentoSuRichiesta(DBdata, DBdataTran, ChiaveRichiesta, -VecchiaCompetenza) Then Throw New Exception("er_AggiornaAvanzamentoOrdineApprovvigionamentoSuRichiesta")
            End If
            Return True
        Catch ex As Exception
            Call Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Invoice counterpart of the DDT deletion. It uses the same pattern of own connection, own
    ''' transaction, and rollback when the inner overload returns False.
    ''' </summary>
    Public Function EliminaRichiestaRigaFatturaLegame(ByVal ChiaveRichiesta As Integer, _
                                                   ByVal ChiaveRigaFattura As Integer, _
                                                   ByVal ChiaveFattura As Integer, _
                                                   ByVal TipoFattura As TelnoVan.TelnoVan.TipoFattura, _
                                                   ByVal VecchiaCompetenza As Double, _
                                                   Optional ByVal AggiornaQtaCommesse As Boolean = True) As Boolean


        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction
            If Not EliminaRichiestaRigaFatturaLegame(DBdata, DBdataTran, ChiaveRichiesta, ChiaveRigaFattura, ChiaveFattura, TipoFattura, VecchiaCompetenza, AggiornaQtaCommesse) Then Throw New Exception("er_EliminaRichiestaRigaFatturaLegame")
            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Call Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Same steps as the inner DDT deletion, keyed on invoice row, invoice and invoice type
    ''' instead. The caller's transaction is again left to the caller to commit or roll back.
    ''' </summary>
    Public Function EliminaRichiestaRigaFatturaLegame(ByRef DBdata As OdbcConnection, _
                                                   ByRef DBdataTran As OdbcTransaction, _
                                                   ByVal ChiaveRichiesta As Integer, _
                                                   ByVal ChiaveRigaFattura As Integer, _
                                                   ByVal ChiaveFattura As Integer, _
                                                   ByVal TipoFattura As TelnoVan.TelnoVan.TipoFattura, _
                                                   ByVal VecchiaCompetenza As Double, _
                                                   Optional ByVal AggiornaQtaCommesse As Boolean = True) As Boolean


        Try
            Dim Where As StringCollection
            Dim CollOpzioni As New StringCollection
            CollOpzioni.Add("CHIAVERICHIESTA=" & ChiaveRichiesta)
            CollOpzioni.Add("CHIAVERIGAFATTURA=" & ChiaveRigaFattura)
            CollOpzioni.Add("CHIAVEFATTURA=" & ChiaveFattura)
            CollOpzioni.Add("TIPOFATTURA=" & TipoFattura)
            Where = CollOpzioni
            ' The same exactly-one-row rule applies, so a missing or duplicated link aborts the
            ' method before the progress update.
            If Utility.DeleteRecord(DBdata, DBdataTran, "dt_rich_leg", Where, True) <> 1 Then Throw New Exception("er_EliminaRichiestaRigaFatturaLegame")
            If AggiornaQtaCommesse Then
                'aggiorno l'avanzamento dell'ordine
                If Not AggiornaAvanzamentoOrdineApprovvigionamentoSuRichiesta(DBdata, DBdataTran, ChiaveRichiesta, -VecchiaCompetenza) Then Throw New Exception("er_AggiornaAvanzamentoOrdineApprovvigionamentoSuRichiesta")
            End If
            Return True
        Catch ex As Exception
            Call Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region

#Region "Legami con ordine di produzione"

    ''' <summary>
    ''' Inserisce un legame
    ''' </summary>
    Public Function InserisciRichiesteRigheOrdiniLegami(ByVal ChiaveRichiesta As Integer, _
                                                            ByVal ChiaveOrdine As Integer, _
                                                            ByVal TipoOrdine As TelnoVan.TelnoVan.TipoOrdine, _
                                                            ByVal ChiaveRigaOrdine As Integer, _
                                                           ByVal Competenza As Double, _
                                                           ByVal LineaProduzione As String, _
                                                           ByVal DataEvasione As Integer, _
                                                           ByVal ChiaveDDT As Integer, _
                                                           ByVal TipoDDT As TelnoVan.TelnoVan.TipoDDT, _
                                                           ByVal ChiaveRigaDDT As Integer, _
                                                           ByVal ChiaveFattura As Integer, _
                                                           ByVal TipoFattura As TelnoVan.TelnoVan.TipoFattura, _
                                                           ByVal ChiaveRigaFattura As Integer) As Boolean

        ' Inserts a link in a transaction of its own, passing every optional value of the inner
        ' overload explicitly.
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction
            ' A False from the inner overload becomes an exception, so the rollback undoes both
            ' the inserted row and any progress change already made.
            If Not InserisciRichiesteRigheOrdiniLegami(DBdata, DBdataTran, ChiaveRichiesta, ChiaveOrdine, TipoOrdine, ChiaveRigaOrdine, Competenza, LineaProduzione, DataEvasione, ChiaveDDT, TipoDDT, ChiaveRigaDDT, ChiaveFattura, TipoFattura, ChiaveRigaFattura) Then Throw New Exception("er_InserisciRichiesteRigheOrdiniLegami")
            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Call Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try

    End Function

    ''' <summary>
    ''' Inserisce un legame
    ''' </summary>
    Public Function InserisciRichiesteRigheOrdiniLegami(ByRef DBdata As OdbcConnection, _
                                                           ByRef DBdataTran As OdbcTransaction, _
                                                           ByVal ChiaveRichiesta As Integer, _
                                                           ByVal ChiaveOrdine As Integer, _
                                                           ByVal TipoOrdine As TelnoVan.TelnoVan.TipoOrdine, _
                                                           ByVal ChiaveRigaOrdine As Integer, _
                                                           ByVal Competenza As Double, _
                                                           Optional ByVal LineaProduzione As String = "", _
                                                           Optional ByVal DataEvasione As Integer = 0, _
                                                           Optional ByVal ChiaveDDT As Integer = 0, _
                                                           Optional ByVal TipoDDT As TelnoVan.TelnoVan.TipoDDT = TelnoVan.TelnoVan.TipoDDT.Nessuno, _
                                                           Optional ByVal ChiaveRigaDDT As Integer = 0, _
                                                           Optional ByVal ChiaveFattura As Integer = 0, _
                                                           Optional ByVal TipoFattura As TelnoVan.TelnoVan.TipoFattura = TelnoVan.TelnoVan.TipoFattura.Nessuna, _
                                                           Optional ByVal ChiaveRigaFattura As Integer = 0) As Boolean


        ' The row is written first and order progress is updated second, both inside the caller's
        ' transaction. A failure at either step returns False, and the caller must roll back so
        ' the two stay consistent.
        Try
            If Not InserisciRichiesteRigheOrdiniLegami_Dati(DBdata, DBdataTran, ChiaveRichiesta, ChiaveOrdine, TipoOrdine, ChiaveRigaOrdine, Competenza, ChiaveDDT, TipoDDT, ChiaveRigaDDT, ChiaveFattura, TipoFattura, ChiaveRigaFattura) Then Throw New Exception("er_InserisciRichiesteRigheOrdiniLegami_Dati")
            ' With a non-zero ChiaveOrdine, the progress of that order is updated with the
            ' positive Competenza. With 0, the in-transit variant is called instead; it receives
            ' the order row key and order type but no order key.
            If ChiaveOrdine <> 0 Then
                'aggiorno l'avanzamento dell'ordine
                If Not AggiornaAvanzamentoOrdineApprovvigionamentoSuRichiesta(DBdata, DBdataTran, ChiaveRichiesta, Competenza, TipoOrdine, ChiaveOrdine, ChiaveRigaOrdine) Then Throw New Exception("er_AggiornaAvanzamentoOrdineApprovvigionamentoSuRichiesta")
            Else
                'aggiorno l'avanzamento dell'ordine
                If Not AggiornaAvanzamentoOrdineApprovvigionamentoInTransitoSuRichiesta(DBdata, DBdataTran, ChiaveRichiesta, ChiaveRigaOrdine, Competenza, TipoOrdine) Then Throw New Exception("er_AggiornaAvanzamentoOrdineApprovvigionamentoInTransitoSuRichiesta")
            End If
            Return True
        Catch ex As Exception
            Call Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Inserisce un legame
    ''' </summary>
    Private Function InserisciRichiesteRigheOrdiniLegami_Dati(ByRef DBdata As OdbcConnection, _
                                                           ByRef DBdataTran As OdbcTransaction, _
                                                           ByVal ChiaveRichiesta As Integer, _
                                                           ByVal ChiaveOrdine As Integer, _
                                                           ByVal TipoOrdine As TelnoVan.TelnoVan.TipoOrdine, _
                                                           ByVal ChiaveRigaOrdine As Integer, _
                                                           ByVal Competenza As Double, _
                                                           ByVal ChiaveDDT As Integer, _
                                                           ByVal TipoDDT As TelnoVan.TelnoVan.TipoDDT, _
                                                           ByVal ChiaveRigaDDT As Integer, _
                                                           ByVal ChiaveFattura As Integer, _
                                                           ByVal TipoFattura As TelnoVan.TelnoVan.TipoFattura, _
                                                           ByVal ChiaveRigaFattura As Integer) As Boolean


        Try

            ' The first eight columns are filled as follows: INUSE 0, USERINUSE and PRGINUSE
            ' empty, PWDATA from the server's CURRENT_TIMESTAMP, three ? markers for user, program
            ' and company, and STATO empty.
            Dim StrSql As String = "INSERT INTO dt_rich_leg (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVERICHIESTA,"
            StrSql &= "CHIAVEORDINE,TIPOORDINE,CHIAVERIGAORDINE,CHIAVEDDT,TIPODDT,CHIAVERIGADDT,CHIAVEFATTURA,TIPOFATTURA,CHIAVERIGAFATTURA,COMPETENZA)"
            ' ODBC binds ? markers by position and ignores parameter names. The AddWithValue calls
            ' below must therefore stay in the order PWUTENTE, PWPROGRAMMA, DITTA.
            StrSql &= " VALUES(0,'','',CURRENT_TIMESTAMP,?,?,?,''," & ChiaveRichiesta & ","
            StrSql &= ChiaveOrdine & ","
            ' The order type is stored as a one-letter text code, whereas the DDT and invoice
            ' types below are stored as their numeric enum values.
            Select Case TipoOrdine
                Case TelnoVan.TelnoVan.TipoOrdine.NonDefinito
                    StrSql &= "'',"
                Case TelnoVan.TelnoVan.TipoOrdine.Acquisto
                    StrSql &= "'A',"
                Case TelnoVan.TelnoVan.TipoOrdine.Conto
                    StrSql &= "'C',"
                Case TelnoVan.TelnoVan.TipoOrdine.Produzione
                    StrSql &= "'P',"
            End Select
            StrSql &= ChiaveRigaOrdine & ","
            StrSql &= ChiaveDDT & ","
            StrSql &= TipoDDT & ","
            StrSql &= ChiaveRigaDDT & ","
            StrSql &= ChiaveFattura & ","
            StrSql &= TipoFattura & ","
            StrSql &= ChiaveRigaFattura & ","
            ' Competenza is rounded to four decimals, and any comma is swapped for a dot. This is
            ' needed because ToString follows the current culture, where a comma decimal separator
            ' would split the value into two SQL values. For example, 1.23456 becomes 1.2346 and
            ' is written as "1.2346".
            StrSql &= Math.Round(Competenza, 4).ToString.Replace(",", ".") & ")"

            ' Unlike the read methods, this always enlists the command in DBdataTran.
            Dim CMD As New OdbcCommand(StrSql, DBdata, DBdataTran)
            ' Concatenating with "" turns a Nothing value into an empty string, so the column gets
            ' '' rather than a null parameter.
            CMD.Parameters.AddWithValue("@PWUTENTE", "" & Login.Utente)
            CMD.Parameters.AddWithValue("@PWPROGRAMMA", "" & Login.ApplicazioneDelTab)
            CMD.Parameters.AddWithValue("@DITTA", "" & Login.Azienda)
            ' Any affected-row count other than one is treated as failure.
            If CMD.ExecuteNonQuery <> 1 Then Throw New Exception("er_InserisciRichiesteRigheOrdiniLegami")

            Return True
        Catch ex As Exception
            Call Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Deletes every link of one order row in a transaction of its own. All the deletions and their
    ''' progress reversals commit together, or none of them do.
    ''' </summary>
    Public Function EliminaRichiesteRigheOrdiniLegamiDaChiaveRigaOrdine(ByVal ChiaveRigaOrdine As Integer, _
                                                                         ByVal ChiaveOrdine As Integer, _
                                                                         ByVal TipoOrdine As TelnoVan.TelnoVan.TipoOrdine) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction
            If Not EliminaRichiesteRigheOrdiniLegamiDaChiaveRigaOrdine(DBdata, DBdataTran, ChiaveRigaOrdine, ChiaveOrdine, TipoOrdine) Then Throw New Exception("er_EliminaRichiesteRigheOrdiniLegamiDaChiaveRigaOrdine")
            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Call Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function


    ''' <summary>
    ''' Loads the links of the order row and deletes them one at a time. The first failed deletion
    ''' stops the loop and returns False, and the caller must roll back the earlier ones. An order
    ''' row with no links returns True. If the lookup returns Nothing, GetEnumerator throws and the
    ''' Catch block returns False.
    ''' </summary>
    Public Function EliminaRichiesteRigheOrdiniLegamiDaChiaveRigaOrdine(ByRef DBdata As OdbcConnection, _
                                                                                ByRef DBdataTran As OdbcTransaction, _
                                                                                ByVal ChiaveRigaOrdine As Integer, _
                                                                                ByVal ChiaveOrdine As Integer, _
                                                                                ByVal TipoOrdine As TelnoVan.TelnoVan.TipoOrdine) As Boolean
        Try
            Dim Leg As ArrayList = RecuperaRichiestaRigaOrdineLegameDaChiaveRigaOrdine(DBdata, DBdataTran, ChiaveRigaOrdine, ChiaveOrdine, TipoOrdine)
            Dim l As IEnumerator
            l = Leg.GetEnumerator
            Do While l.MoveNext()
                Dim LegameCorrente As RichiestaRigaOrdineLegame = l.Current
                ' Request key, order row key and quantity come from each stored link, while order
                ' key and type come from the parameters. The progress update is forced on, so each
                ' link's Competenza is subtracted from order progress.
                If Not EliminaRichiestaRigaOrdineLegame(DBdata, DBdataTran, LegameCorrente.ChiaveRichiesta, LegameCorrente.ChiaveRigaOrdine, ChiaveOrdine, TipoOrdine, LegameCorrente.Competenza, True) Then Throw New Exception("er_EliminaRichiestaRigaOrdineLegame_Dati")
            Loop
            Return True
        Catch ex As Exception
            Call Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes one order-row link in a transaction of its own, with the same commit-or-rollback
    ''' handling as the DDT and invoice deletions.
    ''' </summary>
    Public Function EliminaRichiestaRigaOrdineLegame(ByVal ChiaveRichiesta As Integer, _
                                                     ByVal ChiaveRigaOrdine As Integer, _
                                                     ByVal ChiaveOrdine As Integer, _
                                                     ByVal TipoOrdine As TelnoVan.TelnoVan.TipoOrdine, _
                                                     ByVal VecchiaCompetenza As Double, _
                                                     Optional ByVal AggiornaQtaCommesse As Boolean = True) As Boolean

        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction
            ' The inner overload deletes the row and, when AggiornaQtaCommesse is True, reverses
            ' its quantity. A False from it is turned into an exception so that both steps are
            ' rolled back.
            If Not EliminaRichiestaRigaOrdineLegame(DBdata, DBdataTran, ChiaveRichiesta, ChiaveRigaOrdine, ChiaveOrdine, TipoOrdine, VecchiaCompetenza, AggiornaQtaCommesse) Then Throw New Exception("er_EliminaRichiestaRigaOrdineLegame")
            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Call Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
#End Region

#End Region

#End Region

End Class
