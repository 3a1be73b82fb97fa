' Maintains packaging groups in an_imballi and their components in an_imballi_comp for the company
' database named by Login. Most operations come in layers. A public overload without a connection
' opens one from Login.DBAziendaString, starts a transaction when it writes, calls the overload
' that takes the connection and transaction, then commits or rolls back. The inner overloads log
' through Utility.LogRecord and report failure as False or Nothing instead of throwing, and the
' outer layer turns that into an exception so it reaches the rollback. A component stores a
' capacity equal to the group capacity divided by the component quantity, so inserting a component
' and changing a group's capacity both compute it inside the same transaction.
Imports System.Collections.Specialized
Imports System.Data.Odbc
Imports TelnoVan

Partial Public Class FunzioniAnagrafiche

#Region " Gruppo Imballi "

    ''' <summary>
    ''' Runs the whole update, including any recalculation of component capacities, in one
    ''' transaction, so either every affected row changes or none does; True is returned only after
    ''' the commit succeeds.
    ''' </summary>
    Public Function ModificaGruppoImballi(ByVal Codice As String, ByVal Descrizione As String, ByVal TipoGruppoImballi As String, ByVal Capacita As Decimal, ByVal Nota As String, ByVal ScontoImballo As Decimal) As Boolean

        Dim DBData As New OdbcConnection
        ' DBTran starts as Nothing so the Catch can tell whether a transaction was actually begun
        ' before trying to roll it back.
        Dim DBTran As OdbcTransaction = Nothing

        Try

            '
            ' Apro le connessioni
            '
            DBData.ConnectionString = Me.Login.DBAziendaString
            DBData.Open()

            '
            ' Inizio la transazione
            '
            DBTran = DBData.BeginTransaction()

            '
            ' Effetuo le successive operazioni
            '
            If Me.ModificaGruppoImballi(DBData, DBTran, Codice, Descrizione, TipoGruppoImballi, Capacita, Nota, ScontoImballo) = False Then
                ' A False from the inner overload is turned into an exception so control jumps to
                ' the Catch and the rollback instead of committing a partial change.
                Throw New Exception("er_ModificaGruppoImballi")
            End If

            '
            ' Committo le modifiche
            '
            DBTran.Commit()

            '
            ' Chiudo le connessioni
            '
            DBData.Close()
            Return True

        Catch ex As Exception

            '
            ' Rollback delle modifiche
            '
            If DBTran IsNot Nothing Then DBTran.Rollback()

            '
            ' Loggo l'errore
            '
            Utility.LogRecord(ex, Login.Utente)

            ' If Open or BeginTransaction failed, DBTran is still Nothing and no rollback is
            ' attempted; the caller only sees False, and the detail is in the log.
            Return False

        Finally

            '
            ' Chiudo la connessione se è ancora aperta
            '
            If DBData.State <> ConnectionState.Closed Then DBData.Close()

        End Try

    End Function

    ''' <summary>
    ''' Works on a connection and transaction owned by the caller and never commits or rolls back
    ''' itself; after a False, writes already made stay pending in the transaction until the caller
    ''' rolls back.
    ''' </summary>
    Public Function ModificaGruppoImballi(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Codice As String, ByVal Descrizione As String, ByVal TipoGruppoImballi As String, ByVal Capacita As Decimal, ByVal Nota As String, ByVal ScontoImballo As Decimal) As Boolean

        Try

            '
            ' Controllo se il codice è presente
            '
            Dim GruppoImballiAttuale As GruppoImballi = Me.RecuperaGruppoImballi(DBdata, DBdataTran, Codice)
            ' The current record is read before the update so its old capacity is still available
            ' for the comparison below; a blank code is taken to mean the group was not found.
            If (GruppoImballiAttuale.Codice & "").Trim() = "" Then
                Throw New Exception("er_RecuperaGruppoImballi")
            End If

            '
            ' Modifico i dati generali
            '
            If Me.ModificaGruppoImballi_Dati(DBdata, DBdataTran, Codice, Descrizione, TipoGruppoImballi, Capacita, Nota, ScontoImballo) = False Then
                Throw New Exception("er_ModificaGruppoImballi_Dati")
            End If

            '
            ' Se è cambiata la capacita del gruppo imballi cambia anche la capacita proporzionata dei componenti
            '
            If GruppoImballiAttuale.Capacita <> Capacita Then
                ' Only components of the current company or with an empty DITTA are listed. If the
                ' list comes back as Nothing, the For Each throws, and the Catch returns False.
                For Each Componente As ComponenteGruppoImballi In Me.RecuperaListaComponentiGruppoImballi(DBdata, DBdataTran, Codice)
                    ' Example: a new capacity of 120 with a quantity of 4 gives 30. A quantity of
                    ' zero raises DivideByZeroException for Decimal, which ends in False and a
                    ' rollback by the wrapper.
                    Dim CapacitaProporzionata As Decimal = Capacita / Componente.QuantitaComponente
                    ' Every other component field is written back unchanged; only the proportional
                    ' capacity is replaced.
                    If Me.ModificaComponenteGruppoImballi_Dati(DBdata, DBdataTran, Componente.Chiave, Componente.QuantitaComponente, CapacitaProporzionata, Componente.MultiploArrotondamento, Componente.ScaricoComponente, Componente.TipoComponente) = False Then
                        Throw New Exception("er_ModificaComponenteGruppoImballi_Dati")
                    End If
                Next
            End If

            Return True

        Catch ex As Exception

            '
            ' Loggo l'errore
            '
            Utility.LogRecord(ex, Login.Utente)
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Rewrites all editable fields of one group row together with the audit columns; CODICE is
    ''' used only to find the row and is never changed.
    ''' </summary>
    Private Function ModificaGruppoImballi_Dati(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Codice As String, ByVal Descrizione As String, ByVal TipoGruppoImballi As String, ByVal Capacita As Decimal, ByVal Nota As String, ByVal ScontoImballo As Decimal) As Boolean

        Try

            '
            ' Preparo la stringa SQL
            '
            Dim SQLString As String = "UPDATE an_imballi"

            '
            ' Preparo l'inserimento dati generali
            '
            SQLString &= " SET PWDATA=CURRENT_TIMESTAMP,"
            ' The audit columns take the user and program from Login and the time from the
            ' database's CURRENT_TIMESTAMP.
            SQLString &= " PWUTENTE='" & Login.Utente & "',"
            SQLString &= " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            SQLString &= " DESCRIZIONE='" & Utility.ValidateString(Descrizione & "", TelnoVan.TelnoVan.MatchType.Text) & "',"
            SQLString &= " TIPOGRUPPOIMBALLI='" & Utility.ValidateString(TipoGruppoImballi & "", TelnoVan.TelnoVan.MatchType.Text) & "',"
            ' The value is rounded to six decimals and any comma becomes a dot, so a culture that
            ' formats 12.5 as 12,5 still produces a valid SQL number.
            SQLString &= " CAPACITA=" & Math.Round(Capacita, 6).ToString.Replace(",", ".") & ","
            SQLString &= " NOTA='" & Utility.ValidateString(Nota & "", TelnoVan.TelnoVan.MatchType.Text) & "',"
            SQLString &= " SCONTOIMBALLO=" & Math.Round(ScontoImballo, 6).ToString.Replace(",", ".")

            '
            ' Condizioni WHere
            '
            SQLString &= " WHERE CODICE='" & Utility.ValidateString(Codice & "", TelnoVan.TelnoVan.MatchType.Text) & "'"

            '
            ' Preparo il comando sql
            '
            Dim SQLCommand As OdbcCommand = New OdbcCommand(SQLString, DBdata, DBdataTran)

            '
            ' Lancio la query e controllo il numero delle righe aggiornate che deve essere solo 1
            '
            If SQLCommand.ExecuteNonQuery() <> 1 Then
                ' Zero rows means the code does not exist, and more than one means the code is
                ' duplicated; both count as failure.
                Throw New Exception("er_ModificaGruppoImballi_Dati")
            End If

            Return True

        Catch ex As Exception

            '
            ' Loggo l'errore
            '
            Utility.LogRecord(ex, Login.Utente)
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Opens its own connection and transaction around the overload below, with the same commit,
    ''' rollback and close pattern as ModificaGruppoImballi.
    ''' </summary>
    Public Function AnnullaGruppoImballi(ByVal Codice As String) As Boolean

        Dim DBData As New OdbcConnection
        Dim DBTran As OdbcTransaction = Nothing

        Try

            '
            ' Apro le connessioni
            '
            DBData.ConnectionString = Me.Login.DBAziendaString
            DBData.Open()

            '
            ' Inizio la transazione
            '
            DBTran = DBData.BeginTransaction()

            '
            ' Effetuo le successive operazioni
            '
            If Me.AnnullaGruppoImballi(DBData, DBTran, Codice) = False Then
                Throw New Exception("er_AnnullaGruppoImballi")
            End If

            '
            ' Committo le modifiche
            '
            DBTran.Commit()

            '
            ' Chiudo le connessioni
            '
            DBData.Close()
            Return True

        Catch ex As Exception

            '
            ' Rollback delle modifiche
            '
            If DBTran IsNot Nothing Then DBTran.Rollback()

            '
            ' Loggo l'errore
            '
            Utility.LogRecord(ex, Login.Utente)

            Return False

        Finally

            '
            ' Chiudo la connessione se è ancora aperta
            '
            If DBData.State <> ConnectionState.Closed Then DBData.Close()

        End Try

    End Function

    ''' <summary>
    ''' Calls Utility.SetFlag on an_imballi with the value "A" and the STATO column, filtered by
    ''' CODICE. Only an_imballi is named, so component rows in an_imballi_comp are not part of this
    ''' call.
    ''' </summary>
    Public Function AnnullaGruppoImballi(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Codice As String) As Boolean

        Try

            '
            ' Compongo la condizione where
            '
            Dim SQLWhere As New StringCollection
            ' The where conditions are collected as strings for Utility.SetFlag, and the code goes
            ' through ValidateString before it is quoted.
            SQLWhere.Add("CODICE='" & Utility.ValidateString(Codice & "", TelnoVan.TelnoVan.MatchType.Text) & "'")

            '
            ' Annullo il gruppo imballi
            '
            If Utility.SetFlag(DBdata, DBdataTran, "an_imballi", "A", "STATO", SQLWhere) <> 1 Then
                ' Exactly one matching row is required, as in the update in
                ' ModificaGruppoImballi_Dati.
                Throw New Exception("er_AnnullaGruppoImballi")
            End If

            Return True

        Catch ex As Exception

            '
            ' Loggo l'errore
            '
            Utility.LogRecord(ex, Login.Utente)
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Same transactional wrapper as AnnullaGruppoImballi, but for the restoring overload.
    ''' </summary>
    Public Function RipristinaGruppoImballi(ByVal Codice As String) As Boolean

        Dim DBData As New OdbcConnection
        Dim DBTran As OdbcTransaction = Nothing

        Try

            '
            ' Apro le connessioni
            '
            DBData.ConnectionString = Me.Login.DBAziendaString
            DBData.Open()

            '
            ' Inizio la transazione
            '
            DBTran = DBData.BeginTransaction()

            '
            ' Effetuo le successive operazioni
            '
            If Me.RipristinaGruppoImballi(DBData, DBTran, Codice) = False Then
                Throw New Exception("er_RipristinaGruppoImballi")
            End If

            '
            ' Committo le modifiche
            '
            DBTran.Commit()

            '
            ' Chiudo le connessioni
            '
            DBData.Close()
            Return True

        Catch ex As Exception

            '
            ' Rollback delle modifiche
            '
            If DBTran IsNot Nothing Then DBTran.Rollback()

            '
            ' Loggo l'errore
            '
            Utility.LogRecord(ex, Login.Utente)

            Return False

        Finally

            '
            ' Chiudo la connessione se è ancora aperta
            '
            If DBData.State <> ConnectionState.Closed Then DBData.Close()

        End Try

    End Function

    ''' <summary>
    ''' Mirrors the annulling overload: it makes the same SetFlag call with an empty string where
    ''' annulling passes "A". The empty string is also what InserisciComponenteGruppoImballi_Dati
    ''' writes into STATO for new component rows.
    ''' </summary>
    Public Function RipristinaGruppoImballi(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Codice As String) As Boolean

        Try

            '
            ' Compongo la condizione where
            '
            Dim SQLWhere As New StringCollection
            SQLWhere.Add("CODICE='" & Utility.ValidateString(Codice & "", TelnoVan.TelnoVan.MatchType.Text) & "'")

            '
            ' Ripristino il gruppo imballi
            '
            If Utility.SetFlag(DBdata, DBdataTran, "an_imballi", "", "STATO", SQLWhere) <> 1 Then
                Throw New Exception("er_RipristinaGruppoImballi")
            End If

            Return True

        Catch ex As Exception

            '
            ' Loggo l'errore
            '
            Utility.LogRecord(ex, Login.Utente)
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Only reads, so no transaction is opened. True means no an_imballi row has this code; False
    ''' means the code exists or an error occurred, and callers cannot tell these apart.
    ''' </summary>
    Public Function ControllaCodiceUnivocoGruppoImballi(ByVal Codice As String) As Boolean

        Dim DBData As New OdbcConnection

        Try

            '
            ' Apro le connessioni
            '
            DBData.ConnectionString = Me.Login.DBAziendaString
            DBData.Open()

            Dim Ritorno As Boolean

            '
            ' Effetuo le successive operazioni
            '
            Ritorno = Me.ControllaCodiceUnivocoGruppoImballi(DBData, Nothing, Codice)

            '
            ' Chiudo le connessioni
            '
            DBData.Close()
            Return Ritorno

        Catch ex As Exception

            '
            ' Loggo l'errore
            '
            Utility.LogRecord(ex, Login.Utente)
            Return False

        Finally

            '
            ' Chiudo la connessione se è ancora aperta
            '
            If DBData.State <> ConnectionState.Closed Then DBData.Close()

        End Try

    End Function

    ''' <summary>
    ''' Convenience overload for callers that hold a connection but no transaction.
    ''' </summary>
    Public Function ControllaCodiceUnivocoGruppoImballi(ByRef DBdata As OdbcConnection, ByVal Codice As String) As Boolean

        Try

            '
            ' Richiamo la funzione passando null per la transazione
            '
            Return Me.ControllaCodiceUnivocoGruppoImballi(DBdata, Nothing, Codice)

        Catch ex As Exception

            '
            ' Loggo l'errore
            '
            Utility.LogRecord(ex, Login.Utente)
            Return False

        End Try

    End Function

    ''' <summary>
    ''' The count filters only on CODICE, so any existing row, including one flagged by
    ''' AnnullaGruppoImballi, makes the code unavailable.
    ''' </summary>
    Public Function ControllaCodiceUnivocoGruppoImballi(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Codice As String) As Boolean

        Try

            '
            ' Preparo la stringa sql e il comando di lettura
            '
            Dim RowsLetteSQLString As String = "SELECT COUNT(*) FROM an_imballi WHERE CODICE='" & Utility.ValidateString(Codice & "", TelnoVan.TelnoVan.MatchType.Text) & "'"
            Dim RowsLetteSQLCommand As OdbcCommand = Nothing

            ' A command on a connection with a pending transaction must be bound to that
            ' transaction, so it is attached whenever one is passed.
            If DBdataTran Is Nothing Then
                RowsLetteSQLCommand = New OdbcCommand(RowsLetteSQLString, DBdata)
            Else
                RowsLetteSQLCommand = New OdbcCommand(RowsLetteSQLString, DBdata, DBdataTran)
            End If

            '
            ' Controllo se esisite già il codice nel gruppo imballi
            '
            If RowsLetteSQLCommand.ExecuteScalar > 0 Then
                Return False
            Else
                Return True
            End If

        Catch ex As Exception

            '
            ' Loggo l'errore
            '
            Utility.LogRecord(ex, Login.Utente)
            Return False

        End Try

    End Function

#End Region

#Region " Componenti Gruppo Imballi "

    ''' <summary>
    ''' Converts the current DataRow of an enumerator that the caller has already advanced with
    ''' MoveNext; it never moves the enumerator itself. Returns Nothing after logging if a column is
    ''' missing or a value cannot be converted.
    ''' </summary>
    Private Function RiempiStrutturaComponenteGruppoImballi(ByVal RigheDati As System.Collections.IEnumerator) As ComponenteGruppoImballi

        Try

            '
            ' Creo la riga dati
            '
            Dim Componente As New ComponenteGruppoImballi
            Componente.Chiave = RigheDati.Current("CHIAVE")
            Componente.CodiceGruppoImballi = RigheDati.Current("CODICEGRUPPOIMBALLI")
            Componente.Componente = RigheDati.Current("COMPONENTE")
            Componente.QuantitaComponente = RigheDati.Current("QUANTITACOMPONENTE")
            Componente.CapacitaComponente = RigheDati.Current("CAPACITACOMPONENTE")

            '
            ' Scarico componente 
            '
            Select Case (RigheDati.Current("SCARICOCOMPONENTE") & "").trim
                ' These one-letter codes are the ones InserisciComponenteGruppoImballi_Dati
                ' writes. An empty, null or unknown code falls through to NonGestito.
                Case "V" : Componente.ScaricoComponente = ModalitaScaricoComponenteGruppoImballi.Versamento
                Case "S" : Componente.ScaricoComponente = ModalitaScaricoComponenteGruppoImballi.Spedizione
                Case "N" : Componente.ScaricoComponente = ModalitaScaricoComponenteGruppoImballi.NonGestito
                Case Else : Componente.ScaricoComponente = ModalitaScaricoComponenteGruppoImballi.NonGestito
            End Select
            Componente.MultiploArrotondamento = RigheDati.Current("MULTIPLOARROTONDAMENTO")

            '
            ' Tipo Componente
            '
            Select Case (RigheDati.Current("TIPOCOMPONENTE") & "").trim
                Case "E" : Componente.TipoComponente = TipoComponenteGruppoImballi.Esterno
                Case "I" : Componente.TipoComponente = TipoComponenteGruppoImballi.Interno
                Case "N" : Componente.TipoComponente = TipoComponenteGruppoImballi.NonGestito
                Case Else : Componente.TipoComponente = TipoComponenteGruppoImballi.NonGestito
            End Select

            '
            ' Ritorno il componente
            '
            Return Componente

        Catch ex As Exception

            '
            ' Loggo l'errore
            '
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing

        End Try
    End Function

    ''' <summary>
    ''' Only reads, so the connection is opened without a transaction.
    ''' </summary>
    Public Function RecuperaComponenteGruppoImballi(ByVal Chiave As Integer) As ComponenteGruppoImballi

        Dim DBData As New OdbcConnection

        Try

            '
            ' Apro le connessioni
            '
            DBData.ConnectionString = Me.Login.DBAziendaString
            DBData.Open()

            Dim Ritorno As ComponenteGruppoImballi

            '
            ' Effetuo le successive operazioni
            '
            Ritorno = Me.RecuperaComponenteGruppoImballi(DBData, Nothing, Chiave)

            '
            ' Chiudo le connessioni
            '
            DBData.Close()
            Return Ritorno

        Catch ex As Exception

            '
            ' Loggo l'errore
            '
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing

        Finally

            '
            ' Chiudo la connessione se è ancora aperta
            '
            If DBData.State <> ConnectionState.Closed Then DBData.Close()

        End Try

    End Function

    Public Function RecuperaComponenteGruppoImballi(ByRef DBdata As OdbcConnection, ByVal Chiave As Integer) As ComponenteGruppoImballi

        Try

            '
            ' Richiamo la funzione passando null per la transazione
            '
            Dim ComponenteImballi As ComponenteGruppoImballi = Me.RecuperaComponenteGruppoImballi(DBdata, Nothing, Chiave)

            '
            ' Ritorno il componente
            '
            Return ComponenteImballi


        Catch ex As Exception

            '
            ' Loggo l'errore
            '
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing

        End Try

    End Function

    ''' <summary>
    ''' Returns an empty ComponenteGruppoImballi rather than Nothing when no row has the key, while
    ''' Nothing signals an error. If several rows shared the key, the last one read would win.
    ''' </summary>
    Public Function RecuperaComponenteGruppoImballi(ByRef DBdata As OdbcConnection, ByRef DBTran As OdbcTransaction, ByVal Chiave As Integer) As ComponenteGruppoImballi

        Try

            '
            ' Compongo la stringa SQL per il componente
            '
            Dim ComponenteGruppoImballi As New ComponenteGruppoImballi
            ' Chiave is an Integer, so it is appended unquoted. Unlike the list query, no DITTA
            ' filter applies here.
            Dim SQLString As String = "SELECT * FROM an_imballi_comp WHERE CHIAVE=" & Chiave

            Dim SQLCommand As OdbcCommand = Nothing
            If DBTran IsNot Nothing Then
                SQLCommand = New OdbcCommand(SQLString, DBdata, DBTran)
            Else
                SQLCommand = New OdbcCommand(SQLString, DBdata)
            End If

            '
            ' Eseguo l'sql
            '
            Dim SQLDataReader As OdbcDataAdapter = New OdbcDataAdapter(SQLCommand)
            Dim SQLDataTable As New DataTable
            SQLDataReader.Fill(SQLDataTable)
            Dim RigheDati As System.Collections.IEnumerator = SQLDataTable.Rows.GetEnumerator
            While RigheDati.MoveNext
                ComponenteGruppoImballi = Me.RiempiStrutturaComponenteGruppoImballi(RigheDati)
            End While

            '
            ' Ritorno il componente
            '
            Return ComponenteGruppoImballi


        Catch ex As Exception

            '
            ' Loggo l'errore
            '
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing

        End Try

    End Function

    ''' <summary>
    ''' Read-only wrapper that returns Nothing on failure, so callers must check the result before
    ''' iterating over it.
    ''' </summary>
    Public Function RecuperaListaComponentiGruppoImballi(ByVal CodiceGruppoImballi As String) As ArrayList

        Dim DBdata As New OdbcConnection

        Try

            '
            ' Apro le connessioni
            '
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim Ritorno As ArrayList

            '
            ' Effetuo le successive operazioni
            '
            Ritorno = Me.RecuperaListaComponentiGruppoImballi(DBdata, Nothing, CodiceGruppoImballi)

            '
            ' Chiudo le connessioni
            '
            DBdata.Close()
            Return Ritorno

        Catch ex As Exception

            '
            ' Loggo l'errore
            '
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing

        Finally

            '
            ' Chiudo la connessione se è ancora aperta
            '
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()

        End Try

    End Function

    Public Function RecuperaListaComponentiGruppoImballi(ByRef DBdata As OdbcConnection, ByVal CodiceGruppoImballi As String) As ArrayList

        Try

            '
            ' Effettuo le successive operazioni
            '
            Dim Ritorno As ArrayList

            Ritorno = Me.RecuperaListaComponentiGruppoImballi(DBdata, Nothing, CodiceGruppoImballi)

            Return Ritorno

        Catch ex As Exception

            '
            ' Loggo l'errore
            '
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing

        End Try

    End Function

    ''' <summary>
    ''' Returns the components of Login.Azienda plus those with an empty DITTA, which are shared by
    ''' every company. Gives an empty list when the group has no components and Nothing on error.
    ''' </summary>
    Public Function RecuperaListaComponentiGruppoImballi(ByRef DBdata As OdbcConnection, ByRef DBTran As OdbcTransaction, ByVal CodiceGruppoImballi As String) As ArrayList

        Try

            '
            ' Preparo l'array list e il comando sql
            '
            Dim ComponentiGruppoImballi As New ArrayList
            Dim SQLString As String = "SELECT * FROM an_imballi_comp WHERE (DITTA='' OR DITTA=?)"

            SQLString &= " AND CODICEGRUPPOIMBALLI=?"

            Dim SQLCommand As OdbcCommand = Nothing
            If DBTran IsNot Nothing Then
                SQLCommand = New OdbcCommand(SQLString, DBdata, DBTran)
            Else
                SQLCommand = New OdbcCommand(SQLString, DBdata)
            End If
            ' ODBC binds ? placeholders by position rather than by name, so these two additions
            ' must stay in the same order as the placeholders in SQLString.
            SQLCommand.Parameters.AddWithValue("DITTA", Me.Login.Azienda & "")
            SQLCommand.Parameters.AddWithValue("CODICEGRUPPOIMBALLI", CodiceGruppoImballi & "")

            '
            ' Eseguo l'sql
            '
            Dim SQLDataReader As OdbcDataAdapter = New OdbcDataAdapter(SQLCommand)
            Dim SQLDataTable As New DataTable
            SQLDataReader.Fill(SQLDataTable)
            Dim RigheDati As System.Collections.IEnumerator = SQLDataTable.Rows.GetEnumerator
            ' A row that fails to convert adds Nothing to the list instead of stopping the loop,
            ' so callers can meet Nothing entries.
            While RigheDati.MoveNext

                '
                ' Aggiungo il componente alla lista
                '
                ComponentiGruppoImballi.Add(Me.RiempiStrutturaComponenteGruppoImballi(RigheDati))

            End While

            '
            ' Ritorno la lista dei componenti
            '
            Return ComponentiGruppoImballi

        Catch ex As Exception

            '
            ' Loggo l'errore
            '
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing

        End Try

    End Function

    ''' <summary>
    ''' Inserts one component in its own transaction. The capacity is not a parameter because it is
    ''' always derived from the group.
    ''' </summary>
    Public Function InserisciComponenteGruppoImballi(ByVal CodiceGruppoImballi As String, ByVal Componente As String, ByVal QuantitaComponente As Decimal _
                                                     , ByVal MultiploArrotondamento As Integer, ByVal ScaricoComponente As ModalitaScaricoComponenteGruppoImballi, ByVal TipoComponente As TipoComponenteGruppoImballi) As Boolean

        Dim DBData As New OdbcConnection
        Dim DBTran As OdbcTransaction = Nothing

        Try

            '
            ' Apro le connessioni
            '
            DBData.ConnectionString = Me.Login.DBAziendaString
            DBData.Open()

            '
            ' Inizio la transazione
            '
            DBTran = DBData.BeginTransaction()

            '
            ' Effetuo le successive operazioni
            '
            If Me.InserisciComponenteGruppoImballi(DBData, DBTran, CodiceGruppoImballi, Componente, QuantitaComponente, MultiploArrotondamento, ScaricoComponente, TipoComponente) = False Then
                Throw New Exception("er_InserisciComponenteGruppoImballi")
            End If

            '
            ' Committo le modifiche
            '
            DBTran.Commit()

            '
            ' Chiudo le connessioni
            '
            DBData.Close()
            Return True

        Catch ex As Exception

            '
            ' Rollback delle modifiche
            '
            If DBTran IsNot Nothing Then DBTran.Rollback()

            '
            ' Loggo l'errore
            '
            Utility.LogRecord(ex, Login.Utente)

            Return False

        Finally

            '
            ' Chiudo la connessione se è ancora aperta
            '
            If DBData.State <> ConnectionState.Closed Then DBData.Close()

        End Try

    End Function

    ''' <summary>
    ''' The group must exist, because its capacity is the basis for the component's capacity.
    ''' </summary>
    Public Function InserisciComponenteGruppoImballi(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceGruppoImballi As String, ByVal Componente As String, ByVal QuantitaComponente As Decimal, _
                                                     ByVal MultiploArrotondamento As Integer, ByVal ScaricoComponente As ModalitaScaricoComponenteGruppoImballi, ByVal TipoComponente As TipoComponenteGruppoImballi) As Boolean


        Try

            '
            ' Recupero il gruppo imballi
            '
            Dim GruppoImballi As GruppoImballi = Me.RecuperaGruppoImballi(DBdata, DBdataTran, CodiceGruppoImballi)
            If (GruppoImballi.Codice & "").Trim() = "" Then
                Throw New Exception("er_RecuperaGruppoImballi")
            End If

            '
            ' Inserisco i dati del componente con la capacita proporzionata
            '
            Dim CapacitaComponente As Decimal = GruppoImballi.Capacita / QuantitaComponente
            ' The capacity is the group capacity divided by the quantity, for example 100 / 8 =
            ' 12.5. A zero quantity throws, ends in False and makes the wrapper roll back.
            If Me.InserisciComponenteGruppoImballi_Dati(DBdata, DBdataTran, CodiceGruppoImballi, Componente, QuantitaComponente, CapacitaComponente, MultiploArrotondamento, ScaricoComponente, TipoComponente) = False Then
                Throw New Exception("er_InserisciComponenteGruppoImballi_Dati")
            End If

            Return True

        Catch ex As Exception

            '
            ' Loggo l'errore
            '
            Utility.LogRecord(ex, Login.Utente)
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Allocates the next key and inserts the row with the audit columns, the current company in
    ''' DITTA and an empty STATO.
    ''' </summary>
    Private Function InserisciComponenteGruppoImballi_Dati(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceGruppoImballi As String, ByVal Componente As String, ByVal QuantitaComponente As Decimal, _
                                                           ByVal CapacitaComponente As Decimal, ByVal MultiploArrotondamento As Integer, ByVal ScaricoComponente As ModalitaScaricoComponenteGruppoImballi, ByVal TipoComponente As TipoComponenteGruppoImballi) As Boolean

        Try

            '
            ' Preparo la stringa per la lettura della chiave di inserimento
            '
            Dim Chiave As Integer = 1
            ' The key is one more than the highest CHIAVE in the whole table across all companies,
            ' not only the current one.
            Dim SQLString As String = "SELECT MAX(CHIAVE) FROM an_imballi_comp"

            Dim SQLCommand As New OdbcCommand(SQLString, DBdata, DBdataTran)

            '
            ' Eseguo l'sql e metto la chiave in memoria
            '
            Dim UltimaChiave As String = SQLCommand.ExecuteScalar & ""
            ' MAX over an empty table yields DBNull, which concatenated with "" gives an empty
            ' string and leaves Chiave at 1. Example: a highest key of 41 gives 42.
            If UltimaChiave <> "" Then
                Chiave = Integer.Parse(UltimaChiave) + 1
            End If

            '
            ' Preparo la stringa SQL
            '
            SQLString = "INSERT INTO an_imballi_comp (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,"
            SQLString &= "CHIAVE,CODICEGRUPPOIMBALLI,COMPONENTE,QUANTITACOMPONENTE,CAPACITACOMPONENTE,MULTIPLOARROTONDAMENTO,SCARICOCOMPONENTE,TIPOCOMPONENTE)"
            ' INUSE, USERINUSE and PRGINUSE start as 0 and empty strings, and PWDATA uses the
            ' database's CURRENT_TIMESTAMP.
            SQLString &= " VALUES(0,'','',CURRENT_TIMESTAMP,'" & Login.Utente & "','" & Login.ApplicazioneDelTab & "',"
            SQLString &= "'" & Utility.ValidateString(Login.Azienda, TelnoVan.TelnoVan.MatchType.Text) & "','',"
            SQLString &= Chiave & ","
            SQLString &= "'" & Utility.ValidateString(CodiceGruppoImballi, TelnoVan.TelnoVan.MatchType.Text) & "',"
            SQLString &= "'" & Utility.ValidateString(Componente, TelnoVan.TelnoVan.MatchType.Text) & "',"
            ' Same six-decimal rounding and comma-to-dot conversion as the group update. For
            ' example, a group capacity of 100 with a quantity of 3 stores the capacity as
            ' 33.333333.
            SQLString &= Math.Round(QuantitaComponente, 6).ToString.Replace(",", ".") & ","
            SQLString &= Math.Round(CapacitaComponente, 6).ToString.Replace(",", ".") & ","
            SQLString &= MultiploArrotondamento & ","

            ' Each enum member is written as the letter that
            ' RiempiStrutturaComponenteGruppoImballi decodes back to the same member.
            Select Case ScaricoComponente

                Case ModalitaScaricoComponenteGruppoImballi.NonGestito
                    SQLString &= "'N',"
                Case ModalitaScaricoComponenteGruppoImballi.Versamento
                    SQLString &= "'V',"
                Case ModalitaScaricoComponenteGruppoImballi.Spedizione
                    SQLString &= "'S',"
            End Select

            Select Case TipoComponente

                Case TipoComponenteGruppoImballi.NonGestito
                    SQLString &= "'N'"
                Case TipoComponenteGruppoImballi.Esterno
                    SQLString &= "'E'"
                Case TipoComponenteGruppoImballi.Interno
                    SQLString &= "'I'"
            End Select

            SQLString &= ")"

            '
            ' Preparo il comando sql
            '
            SQLCommand = New OdbcCommand(SQLString, DBdata, DBdataTran)

            '
            ' Lancio la query e controllo il numero delle righe aggiornate che deve essere solo 1
            '
            If SQLCommand.ExecuteNonQuery() <> 1 Then
                ' Anything other than one inserted row is treated as failure, which leads the
                ' wrapper to roll back.
                Throw New Exception("er_InserisciComponenteGruppoImballi_Dati")
            End If

            Return True

        Catch ex As Exception

            '
            ' Loggo l'errore
            '
            Utility.LogRecord(ex, Login.Utente)
            Return False

        End Try

    End Function

#End Region

End Class
