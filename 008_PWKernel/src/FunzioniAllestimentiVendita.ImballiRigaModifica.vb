' Adds, changes and deletes the packaging rows of sales preparation lines in dt_allven_rows_imb.
' Each operation is a pair of overloads. The overload without a connection opens its own ODBC
' connection and transaction, calls the overload taking DBdata and DBdataTran, and commits only
' when that call succeeds. The connection-taking overloads never commit, so callers can chain them
' inside one transaction. They log exceptions and report failure as -1 or False instead of
' throwing. In the rows for a group key, the row with a blank CodiceComponente is taken as the
' group row and the others as its components.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniAllestimentiVendita

#Region "Query componente gruppo imballi in riga allestimento"

    ''' <summary>
    ''' Runs the insert in its own transaction. A non-positive key from the inner overload is turned
    ''' into an exception, so the catch rolls back every write, logs the error and returns -1. On
    ''' success the new component key is returned after the commit.
    ''' </summary>
    Public Function InserisciComponenteImballoRigaAllestimento(ByVal ChiaveGruppoImballi As Integer,
                                                               ByVal CodiceComponente As String,
                                                               ByVal Magazzino As String,
                                                               ByVal QuantitaComponenteImb As Decimal,
                                                               ByVal ScaricoComponente As FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi,
                                                               ByVal TipoComponente As FunzioniAnagrafiche.TipoComponenteGruppoImballi) As Integer
        ' Gestione delle chiavi nella lisa delle operazioni da svolgere
        ' ------------------------------------------------------------------------------------------
        Dim DBdata As New OdbcConnection
        ' Stays Nothing until BeginTransaction succeeds, so the catch rolls back only when a
        ' transaction exists, for example not when Open fails.
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            DBdataTran = DBdata.BeginTransaction

            ' Svolge l'inserimento
            ' -------------------------------------------------------------------------------------------------
            Dim Chiave As Integer = InserisciComponenteImballoRigaAllestimento(DBdata, DBdataTran, ChiaveGruppoImballi, CodiceComponente, Magazzino, QuantitaComponenteImb, ScaricoComponente, TipoComponente)

            ' The inner overload signals any failure with -1.
            If Chiave <= 0 Then
                Throw New Exception("er_InserisciComponenteImballoRigaAllestimento")
            End If

            ' The connection is closed right after the commit, so the Finally block has nothing
            ' left to close on success.
            DBdataTran.Commit()
            DBdata.Close()

            Return Chiave
        Catch ex As Exception
            If Not (DBdataTran Is Nothing) Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)

            Return -1
        Finally
            ' Runs on every path and closes the connection only when an exception left it open.
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Adds one component row to an existing packaging group inside the caller's transaction. It
    ''' finds the group row, checks the product, resolves the warehouse, derives the capacity ratio
    ''' and writes the row through InserisciImballoRigaAllestimento_Dati, which assigns the key.
    ''' Nothing is committed here, and any exception becomes -1, so the caller must roll back on a
    ''' non-positive result.
    ''' </summary>
    Public Function InserisciComponenteImballoRigaAllestimento(ByRef DBdata As OdbcConnection,
                                                               ByRef DBdataTran As OdbcTransaction,
                                                               ByVal ChiaveGruppoImballi As Integer,
                                                               ByVal CodiceComponente As String,
                                                               ByVal Magazzino As String,
                                                               ByVal QuantitaComponenteImb As Decimal,
                                                               ByVal ScaricoComponente As FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi,
                                                               ByVal TipoComponente As FunzioniAnagrafiche.TipoComponenteGruppoImballi) As Integer
        Try

            Dim ElencoImballi As ArrayList = Nothing
            Dim ImballoRigaOrdine As ImballoRigaAllestimento = Nothing

            ImballoRigaOrdine = New ImballoRigaAllestimento()
            ' Loads every row stored under the group key: the group row with a blank component
            ' code, plus its component rows.
            ElencoImballi = RecuperaListaComponentiImballoRigaAllestimento(DBdata, DBdataTran, ChiaveGruppoImballi)

            ' Recupera il gruppo imballi cui inserire il componente
            ' -------------------------------------------------------------------------------------------------
            For Each Imb As ImballoRigaAllestimento In ElencoImballi
                ' Takes the first row with a blank component code. The Chiave guard and Exit For
                ' make later blank rows be ignored.
                If ImballoRigaOrdine.Chiave <= 0 AndAlso ((Imb.CodiceComponente & "").Trim = "") Then
                    ImballoRigaOrdine = Imb
                    Exit For
                End If
            Next

            ' A selected row without a positive key means the key does not identify a packaging
            ' group, so nothing is inserted.
            If Not (ImballoRigaOrdine.Chiave > 0) Then
                Throw New Exception("er_ComponenteGruppoImb")
            End If

            Dim FM As New FunzioniProdotti(Login)
            Dim P As FunzioniProdotti.Prodotto

            ' Controllo del componente immesso
            ' ------------------------------------------------------------------------------------------------
            P = FM.PrelevaProdotto(DBdata, DBdataTran, CodiceComponente, False, False)

            ' The product is read on the same connection and transaction. A product returned with
            ' a blank Codice is treated as not found and aborts the insert.
            If ((P.Codice & "").Trim = "") Then
                Throw New Exception("er_ProdottoComponente")
            End If

            ' Controllo il magazzino
            If (Magazzino & "").Trim = "" Then
                ' A blank warehouse first requires the company parameter MAGAZZINOPRINCIPALE to be
                ' set, even when the product has its own default, otherwise the insert fails. The
                ' product's MagazzinoPrelievoDefault, when not blank, then replaces it. A
                ' warehouse supplied by the caller is used unchanged.
                If Login.ParametriAziendali.ContainsKey("MAGAZZINOPRINCIPALE") AndAlso (Login.ParametriAziendali("MAGAZZINOPRINCIPALE") & "").trim <> "" Then
                    Magazzino = Login.ParametriAziendali("MAGAZZINOPRINCIPALE")
                Else
                    Throw New Exception("er_MAGAZZINOPRINCIPALE")
                End If

                If (P.MagazzinoPrelievoDefault & "").Trim <> "" Then
                    Magazzino = P.MagazzinoPrelievoDefault
                End If
            End If

            ' Calcola il rapporto tra il numero di imballi che assegnati a riga e il numero di componenti da inserire all'interno degli imballi.
            ' Mantiene il rapporto inalterato nella procedura di estensione
            ' ------------------------------------------------------------------------------------------------------
            Dim Rapporto As Decimal
            ' Example: a group assigned 12 with a component quantity of 4 gives Rapporto 3, stored
            ' as CAPACITAIMBALLO. A component quantity of zero raises a division error, which the
            ' catch turns into -1.
            Rapporto = ImballoRigaOrdine.QuantitaAssegnata / QuantitaComponenteImb

            ' Inserimento dei dati relativi al componente
            ' ------------------------------------------------------------------------------------------------
            Dim ChiaveComponenteImballo As Integer
            ' The new row takes its preparation row, preparation header, ChiaveImballo and group
            ' code from the group row, and its unit of measure from the product. This call always
            ' stores a rounding multiple of 1.
            ChiaveComponenteImballo = InserisciImballoRigaAllestimento_Dati(DBdata, DBdataTran, ImballoRigaOrdine.ChiaveRigaAllestimento, ImballoRigaOrdine.ChiaveAllestimento, ImballoRigaOrdine.ChiaveImballo,
                                                                           ImballoRigaOrdine.CodiceGruppoImballi, CodiceComponente, Magazzino, P.UnitaMisura,
                                                                           QuantitaImballi:=QuantitaComponenteImb,
                                                                           CapacitaImballo:=Rapporto,
                                                                           QuantitaAssegnata:=ImballoRigaOrdine.QuantitaAssegnata,
                                                                           ScaricoComponente:=ScaricoComponente, MultiploArrotondamento:=1,
                                                                           TipoComponente:=TipoComponente)

            ' -1 from the data layer means no row was written.
            If ChiaveComponenteImballo <= 0 Then
                Throw New Exception("er_InserisciImballoRigaAllestimento_Dati")
            End If

            ' Fine
            ' -------------------------------------------------------------------------------------------------
            Return ChiaveComponenteImballo

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Writes a single row into dt_allven_rows_imb and returns the key it assigned, or -1 after
    ''' logging on any failure. The key is computed here rather than generated by the database, so
    ''' the read and the insert belong in the same caller's transaction.
    ''' </summary>
    Private Function InserisciImballoRigaAllestimento_Dati(ByRef DBdata As OdbcConnection,
                                                           ByRef DBdataTran As OdbcTransaction,
                                                           ByVal ChiaveRigaAllestimento As Integer,
                                                           ByVal ChiaveAllestimento As Integer,
                                                           ByVal ChiaveImballo As Integer,
                                                           ByVal CodiceGruppoImballi As String,
                                                           ByVal CodiceComponente As String,
                                                           ByVal Magazzino As String,
                                                           ByVal UM As String,
                                                           ByVal QuantitaImballi As Decimal,
                                                           ByVal CapacitaImballo As Decimal,
                                                           ByVal QuantitaAssegnata As Decimal,
                                                           ByVal ScaricoComponente As FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi,
                                                           ByVal MultiploArrotondamento As Integer,
                                                           ByVal TipoComponente As FunzioniAnagrafiche.TipoComponenteGruppoImballi) As Integer

        Try
            ' Key used when the table has no rows yet.
            Dim Chiave As Integer = 1

            Dim SQL As String
            Dim DBCommand As OdbcCommand

            ' Reads the highest existing key within the caller's transaction; the new key is
            ' derived from it.
            SQL = "SELECT MAX(CHIAVE) FROM dt_allven_rows_imb"
            DBCommand = New OdbcCommand(SQL, DBdata, DBdataTran)
            Dim Max As String = DBCommand.ExecuteScalar() & "" ' Con l'apice doppio lo trasforma se nullo in stringa vuota

            ' On an empty table Max is blank and Chiave stays 1. Otherwise a maximum of 41, for
            ' example, yields key 42.
            If Max.Trim <> "" Then
                Chiave = Integer.Parse(Max) + 1
            End If

            ' Costruisce la query
            SQL = "INSERT INTO dt_allven_rows_imb (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,"
            SQL = SQL & "CHIAVE,CHIAVERIGAALLESTIMENTO,CHIAVEALLESTIMENTO,CHIAVEIMBALLO,CODICEGRUPPOIMBALLI,CODICECOMPONENTE,MAGAZZINO,UM,"
            SQL = SQL & "QUANTITAIMBALLI,CAPACITAIMBALLO,QUANTITAASSEGNATA,SCARICOCOMPONENTE,MULTIPLOARROTONDAMENTO,TIPOCOMPONENTE)"
            ' The lock columns start at 0 and blank, and STATO starts blank. The three markers
            ' here take PWUTENTE, PWPROGRAMMA and DITTA, filled by the first three parameters
            ' added below.
            SQL = SQL & " VALUES(0,'','',CURRENT_TIMESTAMP,?,?,?,'',"
            ' The integer keys are concatenated straight into the statement text.
            SQL = SQL & Chiave & ","
            SQL = SQL & ChiaveRigaAllestimento & ","
            SQL = SQL & ChiaveAllestimento & ","
            SQL = SQL & ChiaveImballo & ","
            ' These four markers take the group code, component code, warehouse and unit of
            ' measure, in the order their parameters are added.
            SQL = SQL & "?,"
            SQL = SQL & "?,"
            SQL = SQL & "?,"
            SQL = SQL & "?,"
            ' Quantities are rounded to 6 decimals, and a comma decimal separator from the current
            ' culture is replaced by a dot so the SQL literal parses; for example 2,5 is written
            ' as 2.5.
            SQL = SQL & Math.Round(QuantitaImballi, 6).ToString.Replace(",", ".") & ","
            SQL = SQL & Math.Round(CapacitaImballo, 6).ToString.Replace(",", ".") & ","
            SQL = SQL & Math.Round(QuantitaAssegnata, 6).ToString.Replace(",", ".") & ","

            ' Each discharge mode maps to a one-letter code. A value outside these three cases
            ' appends nothing, leaving the VALUES list one item short, so the INSERT fails and -1
            ' is returned.
            Select Case ScaricoComponente
                Case FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi.NonGestito
                    SQL = SQL & "'N',"
                Case FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi.Versamento
                    SQL = SQL & "'V',"

                Case FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi.Spedizione
                    SQL = SQL & "'S',"
            End Select

            ' The rounding multiple is an integer and goes in without quotes.
            SQL = SQL & MultiploArrotondamento & ","

            ' The component type maps to N, E or I. An unmatched value again leaves the list short
            ' and the statement fails.
            Select Case TipoComponente
                Case FunzioniAnagrafiche.TipoComponenteGruppoImballi.NonGestito
                    SQL = SQL & "'N'"
                Case FunzioniAnagrafiche.TipoComponenteGruppoImballi.Esterno
                    SQL = SQL & "'E'"
                Case FunzioniAnagrafiche.TipoComponenteGruppoImballi.Interno
                    SQL = SQL & "'I'"
            End Select

            SQL = SQL & ")"

            DBCommand = New OdbcCommand(SQL, DBdata, DBdataTran)
            ' ODBC binds the ? markers by position, not by these names, so the seven parameters
            ' must stay in the same order as the markers in the text.
            DBCommand.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
            DBCommand.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            DBCommand.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            DBCommand.Parameters.AddWithValue("@CODICEGRUPPOIMBALLI", CodiceGruppoImballi & "")
            DBCommand.Parameters.AddWithValue("@CODICECOMPONENTE", CodiceComponente & "")
            DBCommand.Parameters.AddWithValue("@MAGAZZINO", Magazzino & "")
            DBCommand.Parameters.AddWithValue("@UM", UM & "")

            ' Exactly one inserted row counts as success; any other count makes the method return
            ' -1.
            If DBCommand.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_InserisciImballoRigaOrdine")
            End If

            ' The caller gets the computed key, which the component-level methods later use to
            ' find this row.
            Return Chiave

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Rebuilds a packaging group in its own transaction and returns True only after the commit. If
    ''' the inner overload reports False, all of its deletions are rolled back.
    ''' </summary>
    Public Function ModificaGruppoImballiRigaAllestimento(ByVal ChiaveGruppoImballi As Integer,
                                                          ByVal QuantitaAssegnata As Decimal,
                                                          ByVal ForzaQuantitaGruppoImballi As Decimal,
                                                          ByVal AggiornaRigaAllestimento As Boolean,
                                                          ByVal AggiornaAllestimento As Boolean) As Boolean
        ' Gestione delle chiavi nella lisa delle operazioni da svolgere
        ' ------------------------------------------------------------------------------------------
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            DBdataTran = DBdata.BeginTransaction

            ' Svolge la modifica
            ' -------------------------------------------------------------------------------------------------
            If Not (ModificaGruppoImballiRigaAllestimento(DBdata, DBdataTran, ChiaveGruppoImballi, QuantitaAssegnata, ForzaQuantitaGruppoImballi, AggiornaRigaAllestimento, AggiornaAllestimento)) Then
                Throw New Exception("er_ModificaGruppoImballiRigaAllestimento")
            End If

            DBdataTran.Commit()
            DBdata.Close()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' This wrapper logs before rolling back, the reverse order of the other wrappers.
            If Not (DBdataTran Is Nothing) Then DBdataTran.Rollback()

            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Replaces a packaging group. It deletes every row under the key, group row and components
    ''' alike, then inserts the group again with the new quantities through
    ''' InserisciGruppoImballiRigaAllestimento. The group row is captured before deletion because
    ''' the reinsert is built from its preparation row, header and group code.
    ''' </summary>
    Public Function ModificaGruppoImballiRigaAllestimento(ByRef DBdata As OdbcConnection,
                                                          ByRef DBdataTran As OdbcTransaction,
                                                          ByVal ChiaveGruppoImballi As Integer,
                                                          ByVal QuantitaAssegnata As Decimal,
                                                          ByVal ForzaQuantitaGruppoImballi As Decimal,
                                                          ByVal AggiornaRigaAllestimento As Boolean,
                                                          ByVal AggiornaAllestimento As Boolean) As Boolean
        Try
            Dim GruppoImballi As ImballoRigaAllestimento = Nothing
            Dim ElencoImballi As ArrayList = Nothing

            GruppoImballi = New ImballoRigaAllestimento()
            ' Returns the group row and its component rows for this key.
            ElencoImballi = RecuperaListaComponentiImballoRigaAllestimento(DBdata, DBdataTran, ChiaveGruppoImballi)

            ' Elimina i componeneti del gruppo imballi e recupera il primo operando disponibile
            ' -------------------------------------------------------------------------------------------------
            For Each Imb As ImballoRigaAllestimento In ElencoImballi
                ' Seleziona il primo gruppo imballi disponibile
                If GruppoImballi.Chiave <= 0 AndAlso ((Imb.CodiceComponente & "").Trim = "") Then
                    ' Only the first blank-code row is kept. The loop has no Exit For because it
                    ' must go on and delete every row.
                    GruppoImballi = Imb
                End If

                ' Elimina tutti componenti collegati, per evitare l'introduzione di imballi multipli magazzino oppure di acclusi con componenti in merce
                If Not (EliminaComponenteImballoRigaAllestimento(DBdata, DBdataTran, ChiaveComponenteImballo:=Imb.Chiave)) Then
                    ' A failed delete stops the loop, and the deletions already done are left to
                    ' the caller's rollback.
                    Throw New Exception("er_EliminaComponenteImballoRigaAllestimento")
                End If
            Next

            ' Inserimento del componente nella riga allestimento. Questa procedura si occupa da sola di aggiornare tutti i valori della riga e della testata allestimento
            ' -------------------------------------------------------------------------------------------------
            Dim ChiaveGruppoImballiAggiornato As Integer

            ' The arguments come from the group row captured before deletion, plus the caller's
            ' assigned quantity, forced quantity and the two update flags.
            ChiaveGruppoImballiAggiornato = InserisciGruppoImballiRigaAllestimento(DBdata, DBdataTran,
                                                                                   GruppoImballi.ChiaveRigaAllestimento, GruppoImballi.ChiaveAllestimento,
                                                                                   GruppoImballi.CodiceGruppoImballi, QuantitaAssegnata, ForzaQuantitaGruppoImballi,
                                                                                   AggiornaRigaAllestimento, AggiornaAllestimento)

            ' A non-positive key means the reinsert failed. Returning False lets the caller undo
            ' the deletions as well.
            If Not (ChiaveGruppoImballiAggiornato > 0) Then
                Throw New Exception("er_InserisciGruppoImballiRigaOrdine")
            End If

            ' Fine
            ' -------------------------------------------------------------------------------------------------
            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            Return False
        End Try
    End Function

    ''' <summary>
    ''' Changes one component in its own transaction. If the inner overload reports False, the
    ''' transaction is rolled back and False is returned.
    ''' </summary>
    Public Function ModificaComponenteImballoRigaAllestimento(ByVal ChiaveComponenteImballo As Integer, _
                                                              ByVal QuantitaImballi As Decimal, _
                                                              ByVal ScaricoComponente As FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi,
                                                              ByVal TipoComponente As FunzioniAnagrafiche.TipoComponenteGruppoImballi) As Boolean
        ' Gestione delle chiavi nella lisa delle operazioni da svolgere
        ' ------------------------------------------------------------------------------------------
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            DBdataTran = DBdata.BeginTransaction

            ' Svolge la modifica
            ' -------------------------------------------------------------------------------------------------
            If Not (ModificaComponenteImballoRigaAllestimento(DBdata, DBdataTran, ChiaveComponenteImballo, QuantitaImballi, ScaricoComponente, TipoComponente)) Then
                Throw New Exception("er_ModificaComponenteImballoRigaAllestimento")
            End If

            DBdataTran.Commit()
            DBdata.Close()

            Return True
        Catch ex As Exception
            If Not (DBdataTran Is Nothing) Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)

            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Changes the quantity, discharge mode and type of one component row, and recomputes its
    ''' capacity against the current group. The row is found by its own key, and its group is then
    ''' found through the component's ChiaveImballo.
    ''' </summary>
    Public Function ModificaComponenteImballoRigaAllestimento(ByRef DBdata As OdbcConnection,
                                                              ByRef DBdataTran As OdbcTransaction,
                                                              ByVal ChiaveComponenteImballo As Integer,
                                                              ByVal QuantitaImballi As Decimal,
                                                              ByVal ScaricoComponente As FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi,
                                                              ByVal TipoComponente As FunzioniAnagrafiche.TipoComponenteGruppoImballi) As Boolean
        Try
            ' Recupera la riga componente in cui e` collocato il componente
            ' -------------------------------------------------------------------------------------------------
            Dim Componente As ImballoRigaAllestimento
            Dim GruppoImballi As ImballoRigaAllestimento
            Dim ElencoImballi As ArrayList

            ' Loads the single component row for the given key.
            Componente = RecuperaComponenteImballoRigaAllestimento(DBdata, DBdataTran, ChiaveComponenteImballo)

            ' A component whose ChiaveImballo is not positive cannot be linked to a group, so the
            ' change is refused.
            If Not (Componente.ChiaveImballo > 0) Then
                Throw New Exception("er_RecuperaComponenteImballoRigaAllestimento")
            End If

            ' Il gruppo imballi deve essere individuato in base alla chiave dell'imballo. Come codice gruppo imballi c'e` il codice del componente
            ' Fare molta attenzione a non fare confusione!
            ' -------------------------------------------------------------------------------------------------
            GruppoImballi = New ImballoRigaAllestimento()
            ' Uses the component's ChiaveImballo as the lookup key. Insertion copies this value
            ' from the group row into the component row.
            ElencoImballi = RecuperaListaComponentiImballoRigaAllestimento(DBdata, DBdataTran, Componente.ChiaveImballo)

            For Each Imb As ImballoRigaAllestimento In ElencoImballi
                ' Takes the first row with a blank component code as the group row.
                If GruppoImballi.Chiave <= 0 AndAlso ((Imb.CodiceComponente & "").Trim = "") Then
                    GruppoImballi = Imb
                    Exit For
                End If
            Next

            If Not (GruppoImballi.Chiave > 0) Then
                Throw New Exception("er_ComponenteGruppoImb")
            End If

            ' Calcola il rapporto tra il numero di imballi che assegnati a riga e il numero di componenti da inserire all'interno degli imballi.
            ' Mantiene il rapporto inalterato nella procedura di estensione
            ' ------------------------------------------------------------------------------------------------------
            Dim Rapporto As Decimal
            ' Recomputed from the group's current assigned quantity. For example, 12 assigned with
            ' a new quantity of 6 gives 2. A zero quantity raises a division error and the method
            ' returns False.
            Rapporto = GruppoImballi.QuantitaAssegnata / QuantitaImballi

            ' Modifica dei dati relativi al componente
            ' ------------------------------------------------------------------------------------------------
            If Not (ModificaComponenteImballoRigaAllestimento_Dati(DBdata, DBdataTran, ChiaveComponenteImballo,
                                                                   QuantitaImballi:=QuantitaImballi, CapacitaImballo:=Rapporto,
                                                                   ScaricoComponente:=ScaricoComponente, TipoComponente:=TipoComponente)) Then
                ' Only the component row itself is updated; no group, preparation row or header
                ' totals are recalculated on this path.
                Throw New Exception("er_ModificaComponenteImballoRigaAllestimento_Dati")
            End If

            ' Fine
            ' -------------------------------------------------------------------------------------------------
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            Return False
        End Try
    End Function

    ''' <summary>
    ''' Updates one row of dt_allven_rows_imb selected by CHIAVE. The parameter named ChiaveImballo
    ''' receives the component row's own key from its caller. It stamps PWDATA, PWUTENTE and
    ''' PWPROGRAMMA, and returns False after logging on any failure.
    ''' </summary>
    Private Function ModificaComponenteImballoRigaAllestimento_Dati(ByRef DBdata As OdbcConnection,
                                                                    ByRef DBdataTran As OdbcTransaction,
                                                                    ByVal ChiaveImballo As Integer,
                                                                    ByVal QuantitaImballi As Decimal,
                                                                    ByVal CapacitaImballo As Decimal,
                                                                    ByVal ScaricoComponente As FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi,
                                                                    ByVal TipoComponente As FunzioniAnagrafiche.TipoComponenteGruppoImballi) As Boolean
        Try
            Dim SQL As String = "UPDATE dt_allven_rows_imb"
            SQL = SQL & " SET PWDATA=CURRENT_TIMESTAMP,"
            SQL = SQL & " PWUTENTE=?,"
            SQL = SQL & " PWPROGRAMMA=?,"
            ' Here quantities are rounded to 4 decimals, where insertion uses 6, with commas
            ' turned into dots; for example 1,23456 is written as 1.2346.
            SQL = SQL & " QUANTITAIMBALLI=" & Math.Round(QuantitaImballi, 4).ToString.Replace(",", ".") & ","
            SQL = SQL & " CAPACITAIMBALLO=" & Math.Round(CapacitaImballo, 4).ToString.Replace(",", ".") & ","

            ' An unmatched discharge mode adds no clause, so SCARICOCOMPONENTE keeps its stored
            ' value. Each matched case ends with the comma needed before TIPOCOMPONENTE.
            Select Case ScaricoComponente
                Case FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi.NonGestito
                    SQL = SQL & " SCARICOCOMPONENTE='N',"
                Case FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi.Versamento
                    SQL = SQL & " SCARICOCOMPONENTE='V',"

                Case FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi.Spedizione
                    SQL = SQL & " SCARICOCOMPONENTE='S',"
            End Select

            ' TIPOCOMPONENTE closes the SET list without a trailing comma. An unmatched type
            ' leaves the previous clause's comma dangling before WHERE, so the statement fails and
            ' False is returned.
            Select Case TipoComponente
                Case FunzioniAnagrafiche.TipoComponenteGruppoImballi.NonGestito
                    SQL = SQL & " TIPOCOMPONENTE='N'"
                Case FunzioniAnagrafiche.TipoComponenteGruppoImballi.Esterno
                    SQL = SQL & " TIPOCOMPONENTE='E'"
                Case FunzioniAnagrafiche.TipoComponenteGruppoImballi.Interno
                    SQL = SQL & " TIPOCOMPONENTE='I'"
            End Select

            SQL = SQL & " WHERE CHIAVE=" & ChiaveImballo
            Dim DBCommand As New OdbcCommand(SQL, DBdata, DBdataTran)
            ' The two markers are bound by position, so these parameters must follow the order of
            ' PWUTENTE and PWPROGRAMMA in the text.
            DBCommand.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
            DBCommand.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")

            ' Zero affected rows means no row has this key, which is treated as an error.
            If DBCommand.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_ModificaRigaOrdineVendita")
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes a whole packaging group in its own transaction. A False result from the inner
    ''' overload rolls back every delete and every total update.
    ''' </summary>
    Public Function EliminaGruppoImballiRigaAllestimento(ByVal ChiaveGruppoImballi As Integer,
                                                         ByVal AggiornaRigaAllestimento As Boolean,
                                                         ByVal AggiornaAllestimento As Boolean) As Boolean
        ' Gestione delle chiavi nella lisa delle operazioni da svolgere
        ' ------------------------------------------------------------------------------------------
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            DBdataTran = DBdata.BeginTransaction

            ' Svolge la modifica
            ' -------------------------------------------------------------------------------------------------
            If Not (EliminaGruppoImballiRigaAllestimento(DBdata, DBdataTran, ChiaveGruppoImballi, AggiornaRigaAllestimento, AggiornaAllestimento)) Then
                Throw New Exception("er_EliminaGruppoImballiRigaAllestimento")
            End If

            DBdataTran.Commit()
            DBdata.Close()

            Return True
        Catch ex As Exception
            If Not (DBdataTran Is Nothing) Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)

            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Deletes every row stored under the group key. On request, it then recalculates the packages
    ''' of the preparation row and the preparation header, all inside the caller's transaction.
    ''' </summary>
    Public Function EliminaGruppoImballiRigaAllestimento(ByRef DBdata As OdbcConnection,
                                                         ByRef DBdataTran As OdbcTransaction,
                                                         ByVal ChiaveGruppoImballi As Integer,
                                                         ByVal AggiornaRigaAllestimento As Boolean,
                                                         ByVal AggiornaAllestimento As Boolean) As Boolean
        Try
            Dim GruppoImballi As ImballoRigaAllestimento = Nothing
            Dim ElencoImballi As ArrayList = Nothing

            GruppoImballi = New ImballoRigaAllestimento()
            ElencoImballi = RecuperaListaComponentiImballoRigaAllestimento(DBdata, DBdataTran, ChiaveGruppoImballi)

            ' Elimina tutti componenti collegati, per evitare l'introduzione di imballi multipli magazzino oppure di acclusi con componenti in merce
            For Each Imb As ImballoRigaAllestimento In ElencoImballi
                ' Without a Chiave check this keeps the last blank-code row, not the first. Its
                ' ChiaveRigaAllestimento and ChiaveAllestimento drive the updates below.
                If ((Imb.CodiceComponente & "").Trim = "") Then
                    GruppoImballi = Imb
                End If

                ' Each row is deleted on its own. A row that does not delete exactly one record
                ' aborts with False, leaving earlier deletes to the caller's rollback.
                If Not (EliminaComponenteImballoRigaAllestimento(DBdata, DBdataTran, ChiaveComponenteImballo:=Imb.Chiave)) Then
                    Throw New Exception("er_EliminaComponenteImballoRigaAllestimento")
                End If
            Next


            ' Aggiornamento dei colli della riga e della testata allestimento
            ' ------------------------------------------------------------------------------------------------
            If AggiornaRigaAllestimento Then
                ' Runs after all deletions, so the recount no longer sees the removed rows.
                If Not (AggiornaColliRigaAllestimento(DBdata, DBdataTran, GruppoImballi.ChiaveRigaAllestimento)) Then
                    Throw New Exception("er_AggiornaColliRigaAllestimento")
                End If
            End If

            If AggiornaAllestimento Then
                ' Recalculates the header on the same connection and transaction, so a failure
                ' here lets the caller undo the deletes as well.
                If Not (AggiornaTestataAllestimentoVendita(DBdata, DBdataTran, GruppoImballi.ChiaveAllestimento,
                                                           True, True, False)) Then
                    Throw New Exception("er_AggiornaTestataAllestimentoVendita")
                End If
            End If

            ' Fine
            ' ------------------------------------------------------------------------------------------------
            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes a single component row in its own transaction. No group, row or header totals are
    ''' updated on this path.
    ''' </summary>
    Public Function EliminaComponenteImballoRigaAllestimento(ByVal ChiaveComponenteImballo As Integer) As Boolean
        ' Gestione delle chiavi nella lisa delle operazioni da svolgere
        ' ------------------------------------------------------------------------------------------
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            DBdataTran = DBdata.BeginTransaction

            ' Svolge la modifica
            ' -------------------------------------------------------------------------------------------------
            If Not (EliminaComponenteImballoRigaAllestimento(DBdata, DBdataTran, ChiaveComponenteImballo)) Then
                Throw New Exception("er_EliminaComponenteImballoRigaAllestimento")
            End If

            DBdataTran.Commit()
            DBdata.Close()

            Return True
        Catch ex As Exception
            If Not (DBdataTran Is Nothing) Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)

            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Deletes the row with the given CHIAVE through Utility.DeleteRecord. Both the group rebuild
    ''' and the group delete call this for every row of a group, including the group row itself.
    ''' </summary>
    Public Function EliminaComponenteImballoRigaAllestimento(ByRef DBdata As OdbcConnection,
                                                             ByRef DBdataTran As OdbcTransaction,
                                                             ByVal ChiaveComponenteImballo As Integer) As Boolean
        Try
            ' Cancella l'imballo
            ' -------------------------------------------------------------------------------------------------
            Dim Where As New Specialized.StringCollection()
            Where.Add("CHIAVE=" & ChiaveComponenteImballo)

            ' Exactly one deleted record counts as success; a key that matches nothing makes the
            ' method return False.
            If Not (Utility.DeleteRecord(DBdata, DBdataTran, "dt_allven_rows_imb", Where, True) = 1) Then
                Throw New Exception("er_EliminaImballoRigaAllestimento")
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            Return False
        End Try
    End Function

#End Region

End Class
