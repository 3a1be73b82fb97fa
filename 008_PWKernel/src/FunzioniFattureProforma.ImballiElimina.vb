' Deletes the packaging records attached to proforma invoice rows (table dt_fatpro_rows_imb), and
' updates the quantities and codes of a single packaging record, over ODBC. Each public delete
' comes in two overloads. One opens its own connection from Login.DBAziendaString, starts a
' transaction, calls the overload that takes a connection and transaction, then commits or rolls
' back. The other runs inside the caller's transaction, so several operations can be combined and
' undone together. Deleting a group deletes each of its components; each component delete first
' removes any linked warehouse movement, and the group delete then optionally recalculates the
' row's packages and the invoice header. Errors are logged and reported as False, not rethrown.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Imports PWKernel.FunzioniAnagrafiche

Partial Public Class FunzioniFattureProforma

    ''' <summary>
    ''' Rewrites quantity, capacity, discharge mode and component type of the packaging record whose
    ''' CHIAVE equals ChiaveImballo, and stamps the current timestamp, user and program. Returns
    ''' False after logging unless exactly one row is updated.
    ''' </summary>
    Private Function ModificaComponenteImballoRigaFattura_Dati(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, _
                                                                ByVal ChiaveImballo As Integer, _
                                                               ByVal QuantitaImballi As Decimal, _
                                                               ByVal CapacitaImballo As Decimal, _
                                                               ByVal ScaricoComponente As ModalitaScaricoComponenteGruppoImballi, _
                                                               ByVal TipoComponente As TipoComponenteGruppoImballi) As Boolean

        Dim SQLString As String
        Dim Comando As OdbcCommand
        Dim NumRec As Integer

        Try

            SQLString = "UPDATE dt_fatpro_rows_imb"
            SQLString &= " SET PWDATA=CURRENT_TIMESTAMP,"
            SQLString &= " PWUTENTE=?,"
            SQLString &= " PWPROGRAMMA=?,"
            ' Values are rounded to four decimals and written into the SQL as literals, so a comma
            ' decimal separator from the current culture is turned into a dot; e.g. 12.34567 under
            ' an Italian culture becomes "12,3457" and then "12.3457".
            SQLString &= " QUANTITAIMBALLI=" & Math.Round(QuantitaImballi, 4).ToString.Replace(",", ".") & ","
            SQLString &= " CAPACITAIMBALLO=" & Math.Round(CapacitaImballo, 4).ToString.Replace(",", ".") & ","
            ' The discharge mode is stored as a one-letter code: NonGestito as N, Versamento as V,
            ' Spedizione as S.
            Select Case ScaricoComponente
                Case ModalitaScaricoComponenteGruppoImballi.NonGestito
                    SQLString &= " SCARICOCOMPONENTE='N',"
                Case ModalitaScaricoComponenteGruppoImballi.Versamento
                    SQLString &= " SCARICOCOMPONENTE='V',"
                Case ModalitaScaricoComponenteGruppoImballi.Spedizione
                    SQLString &= " SCARICOCOMPONENTE='S',"
            End Select
            ' The component type is stored as N, E or I; it has no trailing comma because it is
            ' the last SET column before WHERE.
            Select Case TipoComponente
                Case TipoComponenteGruppoImballi.NonGestito
                    SQLString &= " TIPOCOMPONENTE='N'"
                Case TipoComponenteGruppoImballi.Esterno
                    SQLString &= " TIPOCOMPONENTE='E'"
                Case TipoComponenteGruppoImballi.Interno
                    SQLString &= " TIPOCOMPONENTE='I'"
            End Select
            SQLString &= " WHERE CHIAVE=" & ChiaveImballo

            Comando = New OdbcCommand(SQLString, DBdata, DBdataTran)
            ' ODBC binds ? placeholders by position, not by name, so these two parameters must be
            ' added in the order PWUTENTE then PWPROGRAMMA; a Nothing value is sent as an empty
            ' string.
            Comando.Parameters.AddWithValue("@PWUTENTE", If(Login.Utente, ""))
            Comando.Parameters.AddWithValue("@PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))
            NumRec = Comando.ExecuteNonQuery
            ' Any count other than one, such as zero for an unknown key, goes to the Catch block
            ' and makes the method return False.
            If NumRec <> 1 Then Throw New Exception("er_ModificaComponenteImballoRigaDDT_Dati")

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Standalone entry point: runs the group delete in its own connection and transaction, so
    ''' either all components are deleted and the totals are refreshed, or nothing is kept.
    ''' </summary>
    Public Function EliminaGruppoImballiRigaFattura(ByVal ChiaveGruppoImballi As Integer, _
                                                    ByVal AggiornaRigaFattura As Boolean, _
                                                    ByVal AggiornaFattura As Boolean) As Boolean

        Dim TRANCICLO As OdbcTransaction = Nothing
        Dim DBCICLO As New OdbcConnection

        Try

            DBCICLO.ConnectionString = Login.DBAziendaString
            DBCICLO.Open()

            TRANCICLO = DBCICLO.BeginTransaction

            If Not EliminaGruppoImballiRigaFattura(DBCICLO, TRANCICLO, ChiaveGruppoImballi, AggiornaRigaFattura, AggiornaFattura) Then Throw New Exception("er_EliminaGruppoImballiRigaFattura")

            TRANCICLO.Commit()

            DBCICLO.Close()

            Return True

        Catch ex As Exception
            ' TRANCICLO is still Nothing if Open or BeginTransaction failed, so a rollback is
            ' attempted only once a transaction exists.
            If TRANCICLO IsNot Nothing Then TRANCICLO.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' Closes the connection only when an exception left it open; on success it has already
            ' been closed above.
            If DBCICLO.State <> ConnectionState.Closed Then DBCICLO.Close()
        End Try

    End Function

    ''' <summary>
    ''' Loads every component of the group and deletes each one. The component with a blank
    ''' CodiceComponente is taken as the main one, and its row and invoice keys drive the optional
    ''' refresh steps.
    ''' </summary>
    Public Function EliminaGruppoImballiRigaFattura(ByRef DBdata As OdbcConnection, _
                                                ByRef DBdataTran As OdbcTransaction, _
                                                ByVal ChiaveGruppoImballi As Integer, _
                                                    ByVal AggiornaRigaFattura As Boolean, _
                                                    ByVal AggiornaFattura As Boolean) As Boolean

        Dim ComponenteImballoPrincipale As ImballoRigaFattura
        Dim ListaComponentiImballoRigaFattura As ArrayList

        Try

            ' Starts from an empty structure, so if the list is empty or no code is blank, the
            ' refresh calls receive key 0.
            ComponenteImballoPrincipale = New ImballoRigaFattura
            ListaComponentiImballoRigaFattura = RecuperaListaComponentiImballoRigaFattura(DBdata, DBdataTran, ChiaveGruppoImballi)
            For Each RiferimentiInterni As ImballoRigaFattura In ListaComponentiImballoRigaFattura
                ' A Nothing code counts as blank; if several components are blank, the last one in
                ' the list wins.
                If If(RiferimentiInterni.CodiceComponente, "").Trim = "" Then
                    ComponenteImballoPrincipale = RiferimentiInterni
                End If
                ' The first failed delete stops the loop. Deletes already done remain pending in
                ' the caller's transaction, which the standalone overload rolls back.
                If Not EliminaComponenteImballoRigaFattura(DBdata, DBdataTran, RiferimentiInterni.Chiave) Then Throw New Exception("er_EliminaComponenteImballoRigaFattura")
            Next

            ' The row and header recalculations run after all deletes, so they see only the
            ' packaging that remains.
            If AggiornaRigaFattura Then
                If Not AggiornaColliRigaFatturaProforma(DBdata, DBdataTran, ComponenteImballoPrincipale.ChiaveRigaFattura) Then Throw New Exception("er_AggiornaColliRigaFatturaProforma")
            End If
            If AggiornaFattura Then
                If Not AggiornaTestataFatturaProforma(DBdata, DBdataTran, ComponenteImballoPrincipale.ChiaveFattura, True, True) Then Throw New Exception("er_AggiornaTestataFatturaVendita")
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    Public Function EliminaComponenteImballoRigaFattura(ByVal ChiaveComponenteImballo As Integer) As Boolean

        Dim TRANCICLO As OdbcTransaction = Nothing
        Dim DBCICLO As New OdbcConnection

        Try

            DBCICLO.ConnectionString = Login.DBAziendaString
            DBCICLO.Open()

            TRANCICLO = DBCICLO.BeginTransaction

            If Not EliminaComponenteImballoRigaFattura(DBCICLO, TRANCICLO, ChiaveComponenteImballo) Then Throw New Exception("er_EliminaComponenteImballoRigaFattura")

            TRANCICLO.Commit()

            DBCICLO.Close()

            Return True

        Catch ex As Exception
            If TRANCICLO IsNot Nothing Then TRANCICLO.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBCICLO.State <> ConnectionState.Closed Then DBCICLO.Close()
        End Try

    End Function

    ''' <summary>
    ''' Deletes one packaging record within the caller's transaction, together with its linked
    ''' warehouse movement when there is one.
    ''' </summary>
    Public Function EliminaComponenteImballoRigaFattura(ByRef DBdata As OdbcConnection, _
                                                ByRef DBdataTran As OdbcTransaction, _
                                                ByVal ChiaveComponenteImballo As Integer) As Boolean

        Try

            Dim FunzioniMagazzino As New FunzioniMagazzino(Login)
            Dim ComponenteImballo As ImballoRigaFattura
            Dim CampiChiave As Specialized.StringCollection

            ComponenteImballo = RecuperaComponenteImballoRigaFattura(DBdata, DBdataTran, ChiaveComponenteImballo)
            ' A key of zero or less from the lookup is treated as "record not found".
            If ComponenteImballo.Chiave <= 0 Then Throw New Exception("er_RecuperaComponenteImballoRigaFattura")

            ' The linked movement is removed first; if that fails, the packaging record is not
            ' deleted.
            If ComponenteImballo.ChiaveMovimentoCollegato > 0 Then
                If Not FunzioniMagazzino.EliminaMovimentoMagazzino(DBdata, DBdataTran, ComponenteImballo.ChiaveMovimentoCollegato, True, False, "") Then Throw New Exception("er_EliminaMovimentoMagazzino")
            End If

            CampiChiave = New Specialized.StringCollection
            CampiChiave.Add("CHIAVE=" & ChiaveComponenteImballo)
            ' The record is deleted by key through Utility.DeleteRecord, and exactly one row must
            ' be affected.
            If Utility.DeleteRecord(DBdata, DBdataTran, "dt_fatpro_rows_imb", CampiChiave, True) <> 1 Then Throw New Exception("er_EliminaImballoRigaDDT")

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

End Class
