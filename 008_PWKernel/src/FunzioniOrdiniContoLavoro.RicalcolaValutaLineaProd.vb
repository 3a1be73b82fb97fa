' Maintains contract-work order rows: recomputes a row's discounted price in the company currency,
' changes a row's production line and rebuilds its bill, and deletes a row. Overloads that take
' only keys open a connection from Login.DBAziendaString, begin a transaction, and pass both to
' the overload that does the work. They commit when that overload returns True, and otherwise roll
' back and log. The working overloads log errors and return False rather than throw, so a caller
' must check the Boolean and throw itself to trigger the rollback.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniOrdiniContoLavoro

    ''' <summary>
    ''' Runs inside the caller's transaction when DBdataTran is set, or directly on the connection
    ''' when it is Nothing. On failure it logs and returns False but rolls nothing back.
    ''' </summary>
    Public Function RicalcolaValutaAziendaRigaOrdine(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ChiaveRiga As Integer) As Boolean
        Try
            Dim RigaOrdine As RigaOrdineContoLavoro
            RigaOrdine = RecuperaRigaOrdineContoLavoro(DBdata, DBdataTran, ChiaveRiga, False, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
            If RigaOrdine.Chiave <= 0 Then
                Throw New Exception("er_RecuperaRigaOrdineContoLavoro_" & ChiaveRiga)
            End If
            ' When the row's currency already equals the company currency, PrezzoScontato is
            ' stored unchanged.
            Dim ImportoValutaAzienda As Decimal = RigaOrdine.PrezzoScontato
            Dim TassoDiCambio As Decimal = 0
            If RigaOrdine.Valuta <> Login.ValutaAzienda Then
                TassoDiCambio = 0
                ' TassoDiCambio is reset to 0 before the call. The conversion uses today's date
                ' formatted as an eight-digit year-month-day string.
                ImportoValutaAzienda = Utility.CambioValuta(DBdata, DBdataTran, Login.ValutaAzienda, RigaOrdine.Valuta, Date.Today.ToString("yyyyMMdd"), RigaOrdine.PrezzoScontato, TassoDiCambio)
            End If
            ' Rounds to 6 decimals and swaps a comma for a dot, so the SQL literal stays valid
            ' under a culture with a comma decimal separator. For example, 12,3456789 becomes
            ' "12.345679".
            Dim SQL As String = "UPDATE dt_ordter_rows SET PREZZOSCONTATOVA=" & Math.Round(ImportoValutaAzienda, 6).ToString.Replace(",", ".") & " WHERE CHIAVE=" & ChiaveRiga
            Dim DBCmd As OdbcCommand
            If DBdataTran Is Nothing Then
                DBCmd = New OdbcCommand(SQL, DBdata)
            Else
                DBCmd = New OdbcCommand(SQL, DBdata, DBdataTran)
            End If
            ' Zero affected rows means the key matched nothing. That is treated as an error.
            If DBCmd.ExecuteNonQuery() <= 0 Then
                Throw New Exception("er_RicalcolavalutaAziendaRigaOrdine_" & ChiaveRiga)
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' A second connection, DBdataRead, is opened outside the transaction and handed to the working
    ''' overload for its reads.
    ''' </summary>
    Public Function ModificaLineaProdRigaOrdineContoLavoro(ChiaveRiga As Integer, LineaProd As String) As Boolean

        Dim DBdata As New OdbcConnection, DBdataTran As OdbcTransaction = Nothing
        Dim DBdataRead As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            DBdataRead.ConnectionString = Login.DBAziendaString
            DBdataRead.Open()

            Dim objRowTer As RigaOrdineContoLavoro

            ' Recupera Riga Ordine sulla base della Chiave
            objRowTer = RecuperaRigaOrdineContoLavoro(DBdata, DBdataTran, ChiaveRiga, True, True, FunzioniCommenti.ModalitaRestituzioneNota.Html)
            If objRowTer.Chiave <= 0 Then
                Throw New Exception("er_RecuperaRigaOrdineContoLavoro")
            End If

            ' Modifica Riga Ordine
            If ModificaLineaProdRigaOrdineContoLavoro(DBdataRead, DBdata, DBdataTran, objRowTer, LineaProd) = False Then
                Throw New Exception("er_ModificaLineaProdRigaOrdineContoLavoro")
            End If

            DBdataTran.Commit()
            DBdata.Close()
            DBdataRead.Close()

            Return True
        Catch ex As Exception
            ' The transaction is Nothing if the failure happened before BeginTransaction, so it is
            ' rolled back only when present.
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' On success both connections were already closed. This only closes those that an
            ' exception left open.
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
            If DBdataRead.State <> ConnectionState.Closed Then DBdataRead.Close()
        End Try

    End Function

    ''' <summary>
    ''' Steps run in order: the order header must exist, then the row's audit fields and
    ''' LINEAPRODUZIONE are updated, then a finished-product row's bill is rebuilt, then the header
    ''' is updated. A later failure leaves earlier updates pending in the caller's transaction, so
    ''' the caller must roll back.
    ''' </summary>
    Public Function ModificaLineaProdRigaOrdineContoLavoro(ByRef DBdataRead As OdbcConnection, ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, objRowTer As RigaOrdineContoLavoro, LineaProd As String) As Boolean

        Try
            Dim Utente As String = Login.Utente
            ' Recupera Testata Ordine CL
            Dim objTestataOrdine As TestataOrdineContoLavoro = RecuperaTestataOrdineContoLavoro(DBdata, DBdataTran, objRowTer.ChiaveOrdine)
            If objTestataOrdine.Chiave <= 0 Then
                Throw New Exception("er_OrdineCL_" & objRowTer.ChiaveOrdine)
            End If
            ' Aggiorna Riga Ordine 
            Dim SQL As String = "UPDATE dt_ordter_rows"
            SQL &= " SET PWDATA=CURRENT_TIMESTAMP,"
            SQL &= " PWUTENTE=?,"
            SQL &= " PWPROGRAMMA=?,"
            ' A Nothing LineaProd becomes an empty string and is trimmed. It is then passed
            ' through ValidateString before being concatenated into the literal. User and program
            ' are bound as ODBC positional "?" parameters, so the order of the AddWithValue calls
            ' must match their order in the SQL.
            SQL &= " LINEAPRODUZIONE='" & Utility.ValidateString(If(LineaProd Is Nothing, "", LineaProd.Trim), MatchType.Stringa) & "'"
            SQL &= " WHERE CHIAVE=" & objRowTer.Chiave

            Dim DBCmdUpdate As New OdbcCommand(SQL, DBdata, DBdataTran)
            DBCmdUpdate.Parameters.AddWithValue("@PWUTENTE", If(Utente, ""))
            DBCmdUpdate.Parameters.AddWithValue("@PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))
            ' Exactly one row must change. Any other count aborts.
            If DBCmdUpdate.ExecuteNonQuery() <> 1 Then
                Throw New Exception("er_ModificaRigaOrdineContoLavoro")

            End If

            Dim NoteRigaOrdine As String = ""

            If objRowTer.TipoRiga = TipoRigaCicloAttivo.ProdottoFinito Then
                'COMPATIBILITA' PER GLI ORDINI NON APPROVATI
                Dim FromLetturaAntecedente As Boolean = False
                ' FromLetturaAntecedente is True only for Lavorazione orders.
                If objTestataOrdine.TipoOrdine = TipoOrdineContoLavoroAAA.Lavorazione Then
                    FromLetturaAntecedente = True
                End If
                If EliminaDistintaRigaOrdineContoLavoro(DBdata, DBdataTran, objRowTer.Chiave) = False Then
                    Throw New Exception("er_EliminaDistintaRigaOrdineContoLavoro_" & objRowTer.Chiave)
                End If
                ' For Manutenzione orders the old bill is deleted but not rebuilt.
                If objTestataOrdine.TipoOrdine <> TipoOrdineContoLavoroAAA.Manutenzione Then
                    ' The new bill is built from the row's product, unit, quantity and job code
                    ' plus the new production line. NoteRigaOrdine is passed empty.
                    If InserisciDistintaRigaOrdineContoLavoro(DBdataRead, DBdata, DBdataTran, objTestataOrdine.Chiave, objRowTer.Chiave, objRowTer.Prodotto, objRowTer.UnitaMisura, objRowTer.Quantita, objRowTer.CodiceCommessa, NoteRigaOrdine, LineaProd, objRowTer.DataAppr, FromLetturaAntecedente) = False Then
                        Throw New Exception("er_InserisciDistintaRigaOrdineContoLavoro")
                    End If
                End If
            End If

            If AggiornaTestataOrdineContoLavoro(DBdata, DBdataTran, objRowTer.ChiaveOrdine, False, False, True) = False Then
                Throw New Exception("er_AggiornaTestataOrdineContoLavoro")
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' The deletion runs in its own transaction. ListaKTicketLegatiPerNotifiche is handed on by
    ''' reference to the working overload, and the outcome is committed only if that overload
    ''' returns True.
    ''' </summary>
    Public Function EliminaRigaOrdineContoLavoro(ChiaveRiga As Integer, AggiornaTestataOrdine As Boolean, ByRef ListaKTicketLegatiPerNotifiche As ArrayList) As Boolean

        Dim DBdata As New OdbcConnection, DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            If EliminaRigaOrdineContoLavoro(DBdata, DBdataTran, ChiaveRiga, AggiornaTestataOrdine, ListaKTicketLegatiPerNotifiche) = False Then
                Throw New Exception("er_EliminaRigaOrdineContoLavoro")
            End If

            DBdataTran.Commit()
            DBdata.Close()

            Return True
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try

    End Function

End Class
