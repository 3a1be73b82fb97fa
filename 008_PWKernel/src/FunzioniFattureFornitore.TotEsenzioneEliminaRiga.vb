' Sets the exemption total on a supplier invoice header and deletes a supplier invoice row, each
' through overloads where the outer one supplies a context and the inner one does the database
' work. The deletion entry point opens its own ODBC connection and transaction. It passes both to
' the overload that loads the row by key, which hands the loaded row to a further overload, and
' commits only if that whole chain reports success. Every method logs any exception with the
' current user and returns False instead of rethrowing, so callers must check the Boolean result.
Imports System.Data.Odbc
Imports Microsoft.VisualBasic
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniFattureFornitore

#Region "Variabili locali"

#End Region

    Private Function ImpostaTotEsenzione(ByRef DBdata As OdbcConnection, ObjFatFor As TestataFatturaFornitore, vaTotEsenzione As Decimal) As Boolean
        Try

            ' Passing Nothing as the transaction runs the update directly on the given connection;
            ' a False result becomes an exception carrying the invoice key, so it is logged here
            ' as well.
            If Not ImpostaTotEsenzione(DBdata, Nothing, ObjFatFor, vaTotEsenzione) Then
                Throw New Exception("er_ImpostaTotEsenzione_KFatt_" & ObjFatFor.Chiave)
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' When a transaction is given, the update joins it and the caller owns commit and rollback.
    ''' </summary>
    Private Function ImpostaTotEsenzione(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ObjFatFor As TestataFatturaFornitore, vaTotEsenzione As Decimal) As Boolean
        Try

            Dim CmdSQL As String

            'aggiornamento di testata
            CmdSQL = "UPDATE dt_fatfor_head "
            CmdSQL &= " SET PWDATA=CURRENT_TIMESTAMP,"
            CmdSQL &= " PWUTENTE=?,"
            CmdSQL &= " PWPROGRAMMA=?,"
            ' The decimal is formatted with the current culture and any comma is swapped for a dot
            ' so the SQL literal parses, e.g. 12,50 becomes 12.50.
            CmdSQL &= " TOTESENZIONE=" + vaTotEsenzione.ToString.Replace(",", ".")
            CmdSQL &= " WHERE CHIAVE=" & ObjFatFor.Chiave


            'esecuzione update
            Dim CmdInsertKeyKTicket As New OdbcCommand(CmdSQL, DBdata, DBdataTran)
            ' ODBC binds the ? markers by position, so these two additions must keep the order of
            ' PWUTENTE and PWPROGRAMMA in the SQL; null login values are sent as empty strings.
            CmdInsertKeyKTicket.Parameters.AddWithValue("@PWUTENTE", If(Login.Utente, String.Empty))
            CmdInsertKeyKTicket.Parameters.AddWithValue("@PWPROGRAMMA", If(Login.ApplicazioneDelTab, String.Empty))

            ' Exactly one header row must match the key; zero or several affected rows count as
            ' failure.
            If Not (CmdInsertKeyKTicket.ExecuteNonQuery() = 1) Then
                Throw New Exception("er_ImpostaTotEsenzione")
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    Public Function EliminaRigaFatturaFornitore(Chiave As Integer, AggiornaTestataFattura As Boolean, _
                                              AggiornaAvanzamentoTestataDDT As Boolean, _
                                              AggiornaAvanzamentoTestataOrdine As Boolean, _
                                              aggFlagStampato As Boolean, _
                                              ByRef ListaKTicketLegatiPerNotifiche As ArrayList) As Boolean

        Dim DBData As New OdbcConnection
        Dim DBTrans As OdbcTransaction = Nothing

        Try
            'apertura connessione
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            'inizio transazione
            DBTrans = DBData.BeginTransaction

            ' A False from the transactional overload becomes an exception so the catch rolls the
            ' whole deletion back.
            If Not EliminaRigaFatturaFornitore(DBData, DBTrans, Chiave, AggiornaTestataFattura, AggiornaAvanzamentoTestataDDT, _
                                          AggiornaAvanzamentoTestataOrdine, aggFlagStampato, ListaKTicketLegatiPerNotifiche) Then
                Throw New Exception("er_EliminaRigaFatturaFornitore")
            End If

            'commit transazione
            DBTrans.Commit()

            'chiusura connessione
            DBData.Close()

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBTrans IsNot Nothing Then DBTrans.Rollback()
            Return False
        Finally
            ' A state above zero means the connection is still open, e.g. after a failure before
            ' Close was reached.
            If DBData.State > 0 Then DBData.Close()
        End Try

    End Function

    Public Function EliminaRigaFatturaFornitore(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, Chiave As Integer, AggiornaTestataFattura As Boolean, _
                                                AggiornaAvanzamentoTestataDDT As Boolean, _
                                                AggiornaAvanzamentoTestataOrdine As Boolean, _
                                                aggFlagStampato As Boolean, _
                                                ByRef ListaKTicketLegatiPerNotifiche As ArrayList) As Boolean
        Try

            Dim ObjRigaFatt As RigaFattura
            ' Loads the row by key inside the same transaction, so the deletion works on the data
            ' as this transaction sees it.
            ObjRigaFatt = RecuperaRigaFatturaFornitore(DBdata, DBdataTran, Chiave, True, FunzioniCommenti.ModalitaRestituzioneNota.Html)

            ' A loaded row with a key of zero or less is treated as not found.
            If Not ObjRigaFatt.Chiave > 0 Then Throw New Exception("er_RecuperaRigaFatturaFornitore")

            If Not EliminaRigaFatturaFornitore(DBdata, DBdataTran, ObjRigaFatt, AggiornaTestataFattura, AggiornaAvanzamentoTestataDDT, _
                                          AggiornaAvanzamentoTestataOrdine, aggFlagStampato, ListaKTicketLegatiPerNotifiche) Then
                Throw New Exception("er_EliminaRigaFatturaFornitore")
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try


    End Function

End Class
