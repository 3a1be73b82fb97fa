' Changes, deletes, uniqueness-checks and confirms movement lists kept in dt_maga_list, with their
' rows in dt_maga_list_rows, over ODBC. Most operations come in pairs: a public overload opens its
' own connection from Login.DBAziendaString, begins a transaction, calls the overload that takes
' the connection and transaction, and commits on True or rolls back on False or an exception. The
' inner overload does the work and never commits, turning any failure into a logged False so it
' can be chained inside a larger transaction. Each UPDATE stamps PWDATA, PWUTENTE and PWPROGRAMMA
' and is limited to the current company or to rows with no company. Deletion refuses lists that
' have derived lists, removes rows, header and temporary rows, resets progress on the documents
' named in ChiaviOrigine, and may reopen the list it was derived from.
Imports System.Data.Odbc

Partial Public Class FunzioniMagazzino

#Region "Liste movimentazione"

    ''' <summary>
    ''' Runs the description change in its own transaction, so it is committed alone; a False from
    ''' the inner overload is raised as an exception so the Catch rolls back and returns False.
    ''' </summary>
    Public Function ModificaDescrizioneListaMovimentazione(ByVal Chiave As Integer, ByVal Descrizione As String) As Boolean

        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            DBdataTran = DBdata.BeginTransaction

            If ModificaDescrizioneListaMovimentazione(DBdata, DBdataTran, Chiave, Descrizione) = False Then Throw New Exception("er_ModificaDescrizioneListaMovimentazione_" & Chiave)

            DBdataTran.Commit()

            ' The connection is closed on the success path; the Finally below still runs but finds
            ' it already closed.
            DBdata.Close()

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' DBdataTran stays Nothing when Open or BeginTransaction failed, so a rollback is
            ' attempted only once a transaction actually exists.
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Return False

        Finally
            ' Runs on every path; the state check avoids a second Close after the success path and
            ' covers the paths that left the connection open.
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try

    End Function

    ''' <summary>
    ''' Uses the caller's connection and transaction and never commits; on False the caller decides
    ''' whether to roll back.
    ''' </summary>
    Public Function ModificaDescrizioneListaMovimentazione(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer, ByVal Descrizione As String) As Boolean

        Try
            Dim Cmd As OdbcCommand
            Dim StrSql As String

            StrSql = "UPDATE dt_maga_list"
            StrSql = StrSql & " SET PWDATA=CURRENT_TIMESTAMP,"
            StrSql = StrSql & " PWUTENTE='" & Login.Utente & "',"
            StrSql = StrSql & " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            ' The description is filtered through Utility.ValidateString before being placed
            ' inside the quoted SQL literal.
            StrSql = StrSql & " DESCRIZIONE='" & Utility.ValidateString(Descrizione, TelnoVan.TelnoVan.MatchType.Generic) & "'"
            ' Matches rows owned by the logged company and also rows whose DITTA is NULL or empty.
            StrSql = StrSql & " WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')"
            StrSql = StrSql & " AND CHIAVE=" & Chiave

            Cmd = New OdbcCommand(StrSql, DBdata, DBdataTran)

            ' Exactly one row must change; for example Chiave 42 with no row, or a row owned by
            ' another company, gives 0, raises "er_ModificaDescrizioneListaMovimentazione_42", and
            ' the Catch logs it and returns False.
            If Cmd.ExecuteNonQuery <> 1 Then Throw New Exception("er_ModificaDescrizioneListaMovimentazione_" & Chiave)

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Same transactional wrapper as above, around the change of type and origin keys.
    ''' </summary>
    Public Function ModificaOrigineChiaveListaMovimentazione(ByVal Chiave As Integer, ByVal NewType As TipoListaMovimentazione, ByVal NewKRif As String, ByVal NewTipoChiaviOrigine As TipoListaChiaviOrigine) As Boolean

        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            DBdataTran = DBdata.BeginTransaction

            If ModificaOrigineChiaveListaMovimentazione(DBdata, DBdataTran, Chiave, NewType, NewKRif, NewTipoChiaviOrigine) = False Then Throw New Exception("er_ModificaOrigineChiaveListaMovimentazione_" & Chiave)

            DBdataTran.Commit()

            DBdata.Close()

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Return False

        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try

    End Function
    ''' <summary>
    ''' Rewrites TIPO, CHIAVIORIGINE and TIPOCHIAVIORIGINE in one statement, so the list type and
    ''' the meaning of its origin keys are changed together.
    ''' </summary>
    Public Function ModificaOrigineChiaveListaMovimentazione(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer, ByVal NewType As TipoListaMovimentazione, ByVal NewKRif As String, ByVal NewTipoChiaviOrigine As TipoListaChiaviOrigine) As Boolean

        Try
            Dim Cmd As OdbcCommand
            Dim StrSql As String

            StrSql = "UPDATE dt_maga_list"
            StrSql = StrSql & " SET PWDATA=CURRENT_TIMESTAMP,"
            StrSql = StrSql & " PWUTENTE='" & Login.Utente & "',"
            StrSql = StrSql & " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            ' Concatenating an enum in VB inserts its numeric value, so TIPO receives an integer.
            StrSql = StrSql & " TIPO=" & NewType & ","
            ' CHIAVIORIGINE is the only value bound as a parameter; ODBC uses positional ?
            ' markers, so the name passed to AddWithValue is not used for matching and parameters
            ' must follow the marker order.
            StrSql = StrSql & " CHIAVIORIGINE=?,"
            StrSql = StrSql & " TIPOCHIAVIORIGINE=" & NewTipoChiaviOrigine
            StrSql = StrSql & " WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')"
            StrSql = StrSql & " AND CHIAVE=" & Chiave

            Cmd = New OdbcCommand(StrSql, DBdata, DBdataTran)
            ' Appending an empty string turns a Nothing NewKRif into "", so the column receives an
            ' empty string rather than a null value.
            Cmd.Parameters.AddWithValue("@CHIAVIORIGINE", NewKRif & "")

            If Cmd.ExecuteNonQuery <> 1 Then Throw New Exception("er_ModificaOrigineChiaveListaMovimentazione_" & Chiave)

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False

        End Try

    End Function

    Public Function ModificaRigaOrigineChiaveListaMovimentazione(ByVal Chiave As Integer, ByVal ChiaveOrigine As Integer, ByVal ChiaveRigaOrigine As Integer) As Boolean

        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            DBdataTran = DBdata.BeginTransaction

            If ModificaRigaOrigineChiaveListaMovimentazione(DBdata, DBdataTran, Chiave, ChiaveOrigine, ChiaveRigaOrigine) = False Then Throw New Exception("er_ModificaOrigineChiaveListaMovimentazione_" & Chiave)

            DBdataTran.Commit()

            DBdata.Close()

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Return False

        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try

    End Function
    ''' <summary>
    ''' Acts on dt_maga_list_rows, not on the header table: Chiave is the row key, and that row is
    ''' pointed at a new origin key and origin row key.
    ''' </summary>
    Public Function ModificaRigaOrigineChiaveListaMovimentazione(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer, ByVal ChiaveOrigine As Integer, ByVal ChiaveRigaOrigine As Integer) As Boolean

        Try
            Dim Cmd As OdbcCommand
            Dim StrSql As String

            StrSql = "UPDATE dt_maga_list_rows"
            StrSql = StrSql & " SET PWDATA=CURRENT_TIMESTAMP,"
            StrSql = StrSql & " PWUTENTE='" & Login.Utente & "',"
            StrSql = StrSql & " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            StrSql = StrSql & " CHIAVEORIGINE=" & ChiaveOrigine & ","
            StrSql = StrSql & " LISTACHIAVIRIGHEORIGINE=" & ChiaveRigaOrigine
            StrSql = StrSql & " WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')"
            StrSql = StrSql & " AND CHIAVE=" & Chiave

            Cmd = New OdbcCommand(StrSql, DBdata, DBdataTran)

            ' As for the header updates, anything other than one updated row makes the method
            ' return False.
            If Cmd.ExecuteNonQuery <> 1 Then Throw New Exception("er_ModificaOrigineChiaveListaMovimentazione_" & Chiave)

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Transactional wrapper for the deletion, so rows, header, origin progress and temporary rows
    ''' are removed or kept together.
    ''' </summary>
    Public Function EliminaListaMovimentazione(ByVal Chiave As Integer) As Boolean

        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            DBdataTran = DBdata.BeginTransaction

            If EliminaListaMovimentazione(DBdata, DBdataTran, Chiave) = False Then Throw New Exception("er_EliminaListaMovimentazione_" & Chiave)

            DBdataTran.Commit()

            DBdata.Close()

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Return False

        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try

    End Function

    ''' <summary>
    ''' Reloads the header by key so the deletion works on the stored state; a returned Chiave of
    ''' zero or less is treated as not found.
    ''' </summary>
    Public Function EliminaListaMovimentazione(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer) As Boolean

        Try
            Dim Lista As ListaMovimentazione = RecuperaListaMovimentazione(DBdata, DBdataTran, Chiave)
            If Lista.Chiave <= 0 Then Throw New Exception("er_RecuperaListaMovimentazione" & Chiave)

            If EliminaListaMovimentazione(DBdata, DBdataTran, Lista) = False Then Throw New Exception("er_EliminaListaMovimentazione_" & Lista.Chiave)

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Order matters: derived lists are checked before anything is removed, rows go before the
    ''' header, and origin documents are updated only after the header delete succeeded; any throw
    ''' returns False and leaves the whole sequence to the caller's rollback.
    ''' </summary>
    Public Function EliminaListaMovimentazione(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ObjLista As ListaMovimentazione) As Boolean

        Try
            Dim Liste As ArrayList = RecuperaListeDerivate(DBdata, DBdataTran, ObjLista.Chiave)
            ' Nothing means the lookup of derived lists failed, which is kept distinct from an
            ' empty result.
            If Liste Is Nothing Then Throw New Exception("er_RecuperaListeDerivate_" & ObjLista.Chiave)
            ' A single derived list is enough to block deletion.
            If Liste.Count > 0 Then Throw New Exception("er_PresenzaListeFiglie_" & ObjLista.Chiave)

            'il metodo cambia lo stato della lista solo se prima della cancellazione lo stato della lista era Chiusa
            If ObjLista.StatoLista = StatoListaMovimentazione.Chiusa Then
                ' A failure here aborts before any row has been deleted.
                If SbloccaListaMovimentazione(DBdata, DBdataTran, ObjLista.Chiave) = False Then Throw New Exception("er_SbloccaListaMovimentazione_" & ObjLista.Chiave)
            End If

            'cancella le righe
            Dim ListeRighe As ArrayList = RecuperaRigheListaMovimentazione(DBdata, DBdataTran, ObjLista.Chiave, False, "CHIAVE", Nothing)
            ' Each row goes through EliminaRigaListaMovimentazione instead of one bulk DELETE, and
            ' the first failing row stops the loop and the whole deletion.
            For Each RigaLista As RigaListaMovimentazione In ListeRighe
                If EliminaRigaListaMovimentazione(DBdata, DBdataTran, RigaLista) = False Then Throw New Exception("er_EliminaRigaListaMovimentazione")
            Next

            'cancella la testata
            Dim CampiChiave As New Collections.Specialized.StringCollection
            CampiChiave.Add("CHIAVE=" & ObjLista.Chiave)
            ' Utility.DeleteRecord must report exactly one deleted header; any other count aborts.
            If Utility.DeleteRecord(DBdata, DBdataTran, "dt_maga_list", CampiChiave, True) <> 1 Then Throw New Exception("er_EliminaListaMovimentazione_" & ObjLista.Chiave)

            'setta l'avanzamento della lista di origine
            Select Case ObjLista.Tipo

                ' Here ChiaviOrigine holds a single key; progress is reset to Nessuno only when
                ' that header is still found (Chiave > 0), otherwise the step is skipped.
                Case TipoListaMovimentazione.PrelievoAllVen
                    If ObjLista.ChiaviOrigine <> "" Then
                        Dim ObjFunzioniAllestimentiVendita As New FunzioniAllestimentiVendita(Login)

                        ' CInt throws on a non-numeric ChiaviOrigine, which lands in the Catch and
                        ' returns False.
                        If ObjFunzioniAllestimentiVendita.RecuperaTestataAllestimentoVendita(DBdata, DBdataTran, CInt(ObjLista.ChiaviOrigine)).Chiave > 0 Then

                            'setta l'avanzamento dell'allestimento
                            If ObjFunzioniAllestimentiVendita.SettaAvanzamentoPrelievoAllestimentoVendita(DBdata, DBdataTran, CInt(ObjLista.ChiaviOrigine), AvanzPrelievo.Nessuno) = False Then Throw New Exception("er_SettaAvanzamentoPrelievoAllestimentoVendita_" & ObjLista.ChiaviOrigine)

                        End If
                    End If

                Case TipoListaMovimentazione.PrelievoOrdPrz
                    If ObjLista.ChiaviOrigine <> "" Then
                        Dim FunzioniProduzione As New FunzioniOrdiniProduzione(Login)

                        'setta l'avanzamento del prelievo per ogni ordine di produzione coinvolto nella lista
                        Dim ChiaviOrdini() As String = ObjLista.ChiaviOrigine.Split(","c)
                        ' ChiaviOrigine is a comma-separated list; for "12,15" Split gives "12"
                        ' and "15", For Each As Integer converts each element, and progress is
                        ' reset on keys 12 and 15.
                        For Each ChiaveOrdine As Integer In ChiaviOrdini
                            FunzioniProduzione.SettaAvanzamentoPrelievoProgrammaProduzione(DBdata, DBdataTran, ChiaveOrdine, FunzioniMagazzino.AvanzPrelievo.Nessuno)
                        Next

                    End If

                Case TipoListaMovimentazione.PrelievoOrdTer

                    If ObjLista.ChiaviOrigine <> "" Then
                        Dim FunzioniConto As New FunzioniOrdiniContoLavoro(Login)

                        Select Case ObjLista.TipoChiaviOrigine

                            ' Only this origin type triggers a reset; any other TipoChiaviOrigine
                            ' leaves the origin documents untouched.
                            Case TipoListaChiaviOrigine.DistintaPrelievoTerzista

                                'setta l'avanzamento del prelievo per ogni distinta coinvolta nella lista
                                Dim ChiaviDistinte() As String = ObjLista.ChiaviOrigine.Split(","c)
                                For Each ChiaveDistinta As Integer In ChiaviDistinte
                                    FunzioniConto.SettaAvanzamentoPrelievoDistinta(DBdata, DBdataTran, ChiaveDistinta, FunzioniMagazzino.AvanzPrelievo.Nessuno)
                                Next

                        End Select

                    End If

                Case TipoListaMovimentazione.Logistica
                    If ObjLista.ChiaviOrigine <> "" Then
                        Dim ObjFunzioniLogistica As New FunzioniLogistica(Login)

                        Select Case ObjLista.TipoChiaviOrigine

                            Case TipoListaChiaviOrigine.ListaRichiamo

                                Dim oKeysListaRichiamo() As String = ObjLista.ChiaviOrigine.Split(","c)
                                ' For each key, the dissociation runs first and the progress
                                ' recalculation second; either failure aborts the whole deletion.
                                For Each iKeyListaRichiamo As Integer In oKeysListaRichiamo

                                    'dissocia la lista di movimentazione dalla lista di richiamo
                                    If ObjFunzioniLogistica.DissociaListaMovimentazione(DBdata, DBdataTran, iKeyListaRichiamo, ObjLista.Chiave) = False Then Throw New Exception("er_DissociaListaMovimentazione_" & iKeyListaRichiamo & "_" & ObjLista.Chiave)

                                    'ricalcola lo stato della dist originale
                                    If ObjFunzioniLogistica.SettaAvanzamentoListaRichiamo(DBdata, DBdataTran, iKeyListaRichiamo) = False Then Throw New Exception("er_SettaAvanzamentoListaRichiamo_" & iKeyListaRichiamo)

                                Next

                        End Select

                    End If

            End Select

            'cancella le righe in temp
            If EliminaRigheTemp(DBdata, DBdataTran, ObjLista.Chiave) = False Then Throw New Exception("er_EliminaRigheTemp_" & ObjLista.Chiave)

            ' ListaOrigine 0 means the list was not derived from another, so there is no parent to
            ' consider.
            If ObjLista.ListaOrigine <> 0 Then
                If SbloccaListaCollegata(DBdata, DBdataTran, ObjLista.Chiave, ObjLista.ListaOrigine) = False Then Throw New Exception("er_SbloccaListaCollegata_" & ObjLista.Chiave)
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Removes every temporary row of the list; deleting zero rows is accepted, since a list can
    ''' have none.
    ''' </summary>
    Private Function EliminaRigheTemp(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer) As Boolean

        Try
            Dim Cmd As OdbcCommand
            Dim StrSql As String

            StrSql = "DELETE FROM tm_maga_list_rows"
            StrSql = StrSql & " WHERE CHIAVELISTA=" & Chiave

            Cmd = New OdbcCommand(StrSql, DBdata, DBdataTran)
            If Cmd.ExecuteNonQuery < 0 Then Throw New Exception("er_EliminaRighe_" & Chiave)

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Reopens the origin list only when every list still derived from it is Chiusa or InChiusura;
    ''' the deleted header is gone in this same transaction, so it no longer appears among them.
    ''' </summary>
    Private Function SbloccaListaCollegata(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer, ByVal ChiaveListaOrigine As Integer) As Boolean

        Try
            'controllo se devo sbloccare la lista collegata alla lista eliminata
            Dim MuoviSbloccoListaCollegata As Boolean = True
            Dim StrSql As String
            StrSql = "SELECT * FROM dt_maga_list WHERE LISTAORIGINE = " & ChiaveListaOrigine

            ' Nothing signals a failed query; an empty enumerator means no derived lists remain,
            ' and then the flag stays True and the origin is reopened.
            Dim Righe As System.Collections.Generic.IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBdata, DBdataTran, StrSql)
            If Righe Is Nothing Then Throw New Exception("er_GetIEnumerator_" & StrSql)
            While Righe.MoveNext

                ' Any derived list in another state clears the flag; for origin 7 with derived
                ' lists Chiusa and Aperta, list 7 is left as it is, and the loop cannot set the
                ' flag back to True.
                If Righe.Current.Item("STATOLISTA") <> FunzioniMagazzino.StatoListaMovimentazione.Chiusa AndAlso _
                    Righe.Current.Item("STATOLISTA") <> FunzioniMagazzino.StatoListaMovimentazione.InChiusura Then
                    MuoviSbloccoListaCollegata = False ' altre liste collegate, non lo devo fare
                End If

            End While

            'se deve fare lo sblocco lo fa
            If MuoviSbloccoListaCollegata Then
                If SettaStatoListaMovimentazione(DBdata, DBdataTran, ChiaveListaOrigine, StatoListaMovimentazione.Aperta) = False Then Throw New Exception("er_ImpostaStatoListaMovimentazione_" & ChiaveListaOrigine)
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Opens a connection without a transaction because the check only reads; False covers both a
    ''' number already taken and a failed check.
    ''' </summary>
    Public Function ControllaUnivocitaNumeroListaMovimentazione(ByVal Numero As String, ByVal ChiaveLista As Integer) As Boolean

        Dim DBdata As New OdbcConnection

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim Univoco As Boolean = ControllaUnivocitaCodiceMagazzino(DBdata, Nothing, Numero, ChiaveLista)

            DBdata.Close()

            Return Univoco

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False

        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try

    End Function
    ''' <summary>
    ''' Reuses the caller's connection and passes no transaction, so it must not be called while
    ''' DBdata has a pending transaction.
    ''' </summary>
    Public Function ControllaUnivocitaNumeroListaMovimentazione(ByRef DBdata As OdbcConnection, ByVal Numero As String, ByVal ChiaveLista As Integer) As Boolean

        Try
            Return ControllaUnivocitaCodiceMagazzino(DBdata, Nothing, Numero, ChiaveLista)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Counts lists with the same NUMERO, excluding the list being edited when ChiaveLista &gt; 0:
    ''' with "A1" held only by list 5, ChiaveLista 5 gives True and ChiaveLista 0 (a new list) gives
    ''' False.
    ''' </summary>
    Public Function ControllaUnivocitaCodiceMagazzino(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Numero As String, ByVal ChiaveLista As Integer) As Boolean

        Dim Permesso As Boolean

        Try
            Dim StrSql As String
            ' Appending "" turns a Nothing Numero into an empty string before validation.
            StrSql = "SELECT COUNT(*) FROM dt_maga_list WHERE NUMERO='" & Utility.ValidateString(Numero & "", TelnoVan.TelnoVan.MatchType.Generic) & "'"
            If ChiaveLista > 0 Then StrSql = StrSql & " AND CHIAVE<>" & ChiaveLista

            Dim Cmd As OdbcCommand = Nothing
            ' A command on a connection with a pending local transaction must be enlisted in it,
            ' or ADO.NET refuses to run it.
            If DBdataTran Is Nothing Then
                Cmd = New OdbcCommand(StrSql, DBdata)
            Else
                Cmd = New OdbcCommand(StrSql, DBdata, DBdataTran)
            End If

            ' ExecuteScalar returns the count as an object; Permesso is True only when it equals
            ' zero.
            Permesso = (Cmd.ExecuteScalar = 0)

            Return Permesso

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False

        End Try

    End Function



    ''' <summary>
    ''' Uses two connections: DBdataRead stays outside the transaction and serves the causale
    ''' lookups, while DBdata carries the transaction in which all writes are made.
    ''' </summary>
    Public Function ConfermaListaMovimentazione(ByVal Chiave As Integer) As Boolean

        Dim DBdata As New OdbcConnection
        Dim DBdataRead As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            DBdataRead.ConnectionString = Login.DBAziendaString
            DBdataRead.Open()

            DBdataTran = DBdata.BeginTransaction

            If ConfermaListaMovimentazione(DBdataRead, DBdata, DBdataTran, Chiave) = False Then Throw New Exception("er_ConfermaListaMovimentazione_" & Chiave)

            DBdataTran.Commit()

            DBdata.Close()
            DBdataRead.Close()

            Return True

        Catch ex As Exception
            ' Here the rollback comes before logging; the outcome is the same False return.
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False

        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
            ' Both connections are checked, since either may still be open depending on where the
            ' failure happened.
            If DBdataRead.State <> ConnectionState.Closed Then DBdataRead.Close()
        End Try

    End Function

    ''' <summary>
    ''' Loads the list, resolves the unloading and loading causali from their behaviour through
    ''' DBdataRead, then hands the list, both causali and six new Hashtables to the overload that
    ''' takes the list object.
    ''' </summary>
    Public Function ConfermaListaMovimentazione(ByRef DBdataRead As OdbcConnection, ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer) As Boolean

        Try
            Dim Lista As ListaMovimentazione = RecuperaListaMovimentazione(DBdata, DBdataTran, Chiave)
            If Lista.Chiave <= 0 Then Throw New Exception("er_RecuperaListaMovimentazione_" & Chiave)

            'recupera le causali
            Dim CausaleScarico As CausaliMovimentoMagazzino = RecuperaCausaleMovimentoDaComportamentoCausale(DBdataRead, ComportamentoCausale.TrasferimentoMagaScarico)
            ' A Nothing or blank Codice means no causale is set for that behaviour, and
            ' confirmation stops before any write.
            If (CausaleScarico.Codice & "").Trim = "" Then Throw New Exception("er_RecuperaCausaleMovimentoDaComportamentoCausale_" & ComportamentoCausale.TrasferimentoMagaScarico)
            Dim CausaleCarico As CausaliMovimentoMagazzino = RecuperaCausaleMovimentoDaComportamentoCausale(DBdataRead, ComportamentoCausale.TrasferimentoMagaCarico)
            If (CausaleCarico.Codice & "").Trim = "" Then Throw New Exception("er_RecuperaCausaleMovimentoDaComportamentoCausale_" & ComportamentoCausale.TrasferimentoMagaCarico)

            ' The six Hashtables are created empty for each confirmation and only passed on;
            ' nothing here reads them afterwards.
            Dim TestateRigheScarico As New Hashtable
            Dim ProgrammiSpedizioneRigheMovimentoScarico As New Hashtable

            Dim TestateRigheCarico As New Hashtable
            Dim ProgrammiSpedizioneRigheMovimentoCarico As New Hashtable

            Dim ImportiValoriRigheMovimento As New Hashtable
            Dim ImportiValoriRigheMovimentoCarico As New Hashtable

            If ConfermaListaMovimentazione(DBdataRead, DBdata, DBdataTran, Lista, CausaleScarico, CausaleCarico, TestateRigheScarico, _
                                           ProgrammiSpedizioneRigheMovimentoScarico, TestateRigheCarico, _
                                           ProgrammiSpedizioneRigheMovimentoCarico, _
                                           ImportiValoriRigheMovimento, ImportiValoriRigheMovimentoCarico) = False Then Throw New Exception("er_ConfermaListaMovimentazione_" & Lista.Chiave)

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False

        End Try

    End Function

#End Region

End Class
