' Creates and edits the packaging records attached to proforma invoice rows, stored in
' dt_fatpro_rows_imb. A packaging group is saved as one header row with an empty component code
' plus one row per component, all sharing the same CHIAVEIMBALLO.
' InserisciGruppoImballiRigaFattura builds that set from the group's master data, and every
' single-row insert passes through InserisciImballoRigaFattura, which resolves unit and warehouse,
' may post a stock issue movement, and hands the SQL to InserisciImballoRigaFattura_Dati. Public
' overloads without connection arguments open a transactional write connection plus a separate
' read connection, call the overload that takes them, then commit or roll back. Failures are
' logged and reported as False or -1 instead of being thrown, so every caller must check the
' result.
Imports System.Data.Odbc
Imports System.Web.HttpUtility
Imports PWKernel.FunzioniCommenti
Imports PWKernel.FunzioniMagazzino
Imports PWKernel.FunzioniProdotti
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniFattureProforma

    ''' <summary>
    ''' Builds a whole packaging group for one invoice row inside the caller's transaction: a header
    ''' row, then one row per component defined in the group master data, optionally followed by
    ''' refreshing the row's package counts and the invoice header. Reads of master data go through
    ''' dbDataRead, writes through DBdata/DBdataTran. Returns False on any failure after logging,
    ''' leaving the caller to roll back the rows already inserted.
    ''' </summary>
    Public Function InserisciGruppoImballiRigaFattura(ByRef dbDataRead As OdbcConnection, ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, _
                                                      ByVal ChiaveRigaFattura As Integer, ByVal ChiaveFattura As Integer, ByVal CodiceGruppoImballi As String, _
                                                      ByVal QuantitaAssegnata As Decimal, ByVal ForzaQuantitaGruppoImballi As Decimal, ByVal NumeroFattura As String, ByVal DataFattura As Integer, ByVal CodiceIntestatario As String, _
                                                      ByVal AggiornaRigaFattura As Boolean, ByVal AggiornaFattura As Boolean) As Boolean
        Try
            Dim FunzioniAnagrafiche As New FunzioniAnagrafiche(Login)
            Dim ChiaveImballo As Integer = 1
            ' The new group key is MAX(CHIAVEIMBALLO)+1, read with FOR UPDATE inside the write
            ' transaction; every row of the group is later written with this same key.
            Dim SQLString As String = "SELECT MAX(CHIAVEIMBALLO) FROM dt_fatpro_rows_imb FOR UPDATE"
            Dim DBCommand As New Odbc.OdbcCommand(SQLString, DBdata, DBdataTran)
            ' Appending "" turns the NULL that MAX returns on an empty table into an empty string,
            ' so the key stays 1 for the first group ever inserted.
            Dim TmpReader As String = DBCommand.ExecuteScalar & ""
            If TmpReader.Trim <> "" Then ChiaveImballo = Integer.Parse(TmpReader) + 1

            ' Recupero informazioni Gruppo Imballi
            Dim GruppoImballi As FunzioniAnagrafiche.GruppoImballi = FunzioniAnagrafiche.RecuperaGruppoImballi(dbDataRead, CodiceGruppoImballi)
            ' An empty code means the group was not found in master data; the code is appended to
            ' the error text for the log.
            If (GruppoImballi.Codice & "").Trim = "" Then Throw New Exception("er_RecuperaGruppoImballi_" & CodiceGruppoImballi)

            ' Number of group packages is the assigned quantity divided by group capacity, rounded
            ' up: 25 units with capacity 10 gives 2.5, so 3 packages. A zero capacity raises a
            ' division error, which the Catch turns into False.
            Dim QuantitaGruppoImballi As Decimal = Math.Ceiling(QuantitaAssegnata / GruppoImballi.Capacita)
            ' A positive forced count replaces the computed one; zero or a negative value keeps
            ' the rounded-up result.
            If ForzaQuantitaGruppoImballi > 0 Then QuantitaGruppoImballi = ForzaQuantitaGruppoImballi

            ' Inserimento gruppo imballi nell'elenco
            Dim InsRes As Integer = InserisciImballoRigaFattura(dbDataRead, DBdata, DBdataTran, ChiaveRigaFattura, ChiaveFattura, ChiaveImballo, GruppoImballi.Codice, _
                                                                "", QuantitaGruppoImballi, GruppoImballi.Capacita, QuantitaAssegnata, _
                                                                FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi.NonGestito, 0, FunzioniAnagrafiche.TipoComponenteGruppoImballi.NonGestito, _
                                                                NumeroFattura, DataFattura, CodiceIntestatario, 0)
            If InsRes <= 0 Then Throw New Exception("er_InserisciImballoRigaFattura")

            ' Inserimento componenti dell'imballo nell'elenco
            Dim ListaComponenti As ArrayList = FunzioniAnagrafiche.RecuperaListaComponentiGruppoImballi(DBdata, DBdataTran, GruppoImballi.Codice)
            ' Each component's quantity is the assigned quantity divided by that component's own
            ' capacity, then rounded up to the next multiple of MultiploArrotondamento when one is
            ' set.
            For Each TmpComponenteImballo As FunzioniAnagrafiche.ComponenteGruppoImballi In ListaComponenti
                Dim QuantitaComponenteImballo As Decimal = QuantitaAssegnata / TmpComponenteImballo.CapacitaComponente
                If TmpComponenteImballo.MultiploArrotondamento > 0 Then
                    ' Example: 25 units with component capacity 4 gives 6.25; with multiple 2,
                    ' 6.25 Mod 2 is 0.25, so Truncate(3.125)*2+2 gives 8. An exact 6 would stay 6.
                    ' A non-integer result with no multiple is stored as is.
                    If QuantitaComponenteImballo Mod TmpComponenteImballo.MultiploArrotondamento > 0 Then
                        QuantitaComponenteImballo = (Math.Truncate(QuantitaComponenteImballo / TmpComponenteImballo.MultiploArrotondamento) * TmpComponenteImballo.MultiploArrotondamento) + TmpComponenteImballo.MultiploArrotondamento
                    Else
                        QuantitaComponenteImballo = Math.Truncate(QuantitaComponenteImballo / TmpComponenteImballo.MultiploArrotondamento) * TmpComponenteImballo.MultiploArrotondamento
                    End If
                End If

                ' When the group count is forced, the external component whose capacity equals the
                ' group capacity takes the forced count directly, so it matches the header row
                ' instead of the rounded derivation.
                If ForzaQuantitaGruppoImballi > 0 AndAlso GruppoImballi.Capacita = TmpComponenteImballo.CapacitaComponente AndAlso TmpComponenteImballo.TipoComponente = FunzioniAnagrafiche.TipoComponenteGruppoImballi.Esterno Then
                    QuantitaComponenteImballo = QuantitaGruppoImballi
                End If

                ' Each component row shares the header's ChiaveImballo and carries the group-level
                ' assigned quantity; origin movement key 0 lets a Spedizione component post its
                ' own stock issue.
                InsRes = InserisciImballoRigaFattura(dbDataRead, DBdata, DBdataTran, ChiaveRigaFattura, ChiaveFattura, ChiaveImballo, TmpComponenteImballo.CodiceGruppoImballi, _
                                                     TmpComponenteImballo.Componente, QuantitaComponenteImballo, TmpComponenteImballo.CapacitaComponente, QuantitaAssegnata, _
                                                     TmpComponenteImballo.ScaricoComponente, TmpComponenteImballo.MultiploArrotondamento, TmpComponenteImballo.TipoComponente, _
                                                     NumeroFattura, DataFattura, CodiceIntestatario, 0)
                If InsRes <= 0 Then Throw New Exception("er_InserisciImballoRigaFattura")
            Next

            ' Aggiornamento dati delle testate
            If AggiornaRigaFattura Then
                ' Refreshes on the invoice row are optional so that callers inserting several
                ' groups can defer them until the last one.
                If Not AggiornaColliRigaFatturaProforma(DBdata, DBdataTran, ChiaveRigaFattura) Then Throw New Exception("er_AggiornaColliRigaFatturaProforma")
            End If

            If AggiornaFattura Then
                ' Header refresh runs after the row refresh, so it sees the package counts just
                ' written.
                If Not AggiornaTestataFatturaProforma(DBdata, DBdataTran, ChiaveFattura, True, True) Then Throw New Exception("er_AggiornaTestataFatturaProforma")
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Standalone entry point: owns the connections and transaction, adds one component to an
    ''' existing group and commits only when a positive key comes back. Returns the new row key or
    ''' -1.
    ''' </summary>
    Public Function InserisciComponenteImballoRigaFattura(ByVal ChiaveGruppoImballi As Integer, ByVal CodiceComponente As String, ByVal QuantitaComponenteImb As Decimal, _
                                                          ByVal ScaricoComponente As FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi, ByVal TipoComponente As FunzioniAnagrafiche.TipoComponenteGruppoImballi) As Integer
        Dim DBData As OdbcConnection = New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        ' A second connection without a transaction is used for the master-data reads done by the
        ' inner methods (products, warehouses).
        Dim DBDataRead As OdbcConnection = New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            DBDataRead.ConnectionString = Login.DBAziendaString
            DBDataRead.Open()

            Dim Chiave As Integer = InserisciComponenteImballoRigaFattura(DBDataRead, DBData, DBDataTran, ChiaveGruppoImballi, CodiceComponente, QuantitaComponenteImb, ScaricoComponente, TipoComponente)
            If Chiave <= 0 Then Throw New Exception("er_InserisciComponenteImballoRigaFattura")

            ' Commit happens only after the inner call returned a positive key; any exception
            ' before this point rolls back everything written on DBData.
            DBDataTran.Commit()
            DBData.Close()
            DBDataRead.Close()

            Return Chiave
        Catch ex As Exception
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()

            Utility.LogRecord(ex, Login.Utente)
            Return -1
        Finally
            ' Closes whichever connection the success path did not already close, including after
            ' an Open failure.
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
            If DBDataRead.State <> ConnectionState.Closed Then DBDataRead.Close()
        End Try
    End Function
    ''' <summary>
    ''' Adds one component to an existing group inside the caller's transaction. ChiaveGruppoImballi
    ''' is the shared CHIAVEIMBALLO; the group's header row supplies invoice row, invoice, group
    ''' code and assigned quantity, and the invoice row supplies number, date and account holder.
    ''' Returns the new row key or -1.
    ''' </summary>
    Public Function InserisciComponenteImballoRigaFattura(ByRef dbDataRead As OdbcConnection, ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, _
                                                          ByVal ChiaveGruppoImballi As Integer, ByVal CodiceComponente As String, ByVal QuantitaComponenteImb As Decimal, _
                                                          ByVal ScaricoComponente As FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi, ByVal TipoComponente As FunzioniAnagrafiche.TipoComponenteGruppoImballi) As Integer
        Try
            Dim Chiave As Integer = 0

            ' Recupero informazioni imballo-gruppo imballi cui inserire un componente
            Dim ImballoRigaFattura As New ImballoRigaFattura
            Dim ListaComponentiImballo As ArrayList = Me.RecuperaListaComponentiImballoRigaFattura(DBdata, DBdataTran, ChiaveGruppoImballi)
            ' The header is the first row of the group whose component code is empty; if none
            ' exists the component cannot be attached and the call fails.
            For Each TmpComponenteImballo As ImballoRigaFattura In ListaComponentiImballo
                If ImballoRigaFattura.Chiave <= 0 AndAlso (TmpComponenteImballo.CodiceComponente & "").Trim = "" Then
                    ImballoRigaFattura = TmpComponenteImballo
                    Exit For
                End If
            Next
            If ImballoRigaFattura.Chiave <= 0 Then Throw New Exception("er_ComponenteGruppoImb")

            ' Recupero informazioni riga fattura salvata
            Dim RigaFatturaProforma As RigaFatturaProforma = Me.RecuperaRigaFatturaProforma(DBdata, DBdataTran, ImballoRigaFattura.ChiaveRigaFattura, False, ModalitaRestituzioneNota.Html)
            ' Invoice number, date and account holder come from the saved row rather than from
            ' parameters, so they match what the stock movement must reference.
            If RigaFatturaProforma.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaFatturaProforma_" & ImballoRigaFattura.ChiaveRigaFattura)

            ' Capacity is derived backwards from the requested count: an assigned quantity of 100
            ' with 4 packages gives capacity 25. A zero count raises a division error and the
            ' method returns -1.
            Dim CapacitaComponente As Decimal = ImballoRigaFattura.QuantitaAssegnata / QuantitaComponenteImb
            ' Manually added components are written with rounding multiple 1 and origin movement
            ' 0, so a Spedizione component posts its own stock issue.
            Chiave = Me.InserisciImballoRigaFattura(dbDataRead, DBdata, DBdataTran, ImballoRigaFattura.ChiaveRigaFattura, ImballoRigaFattura.ChiaveFattura, _
                                                                         ImballoRigaFattura.ChiaveImballo, ImballoRigaFattura.CodiceGruppoImballi, CodiceComponente, QuantitaComponenteImb, _
                                                                         CapacitaComponente, ImballoRigaFattura.QuantitaAssegnata, _
                                                                         ScaricoComponente, 1, TipoComponente, _
                                                                         RigaFatturaProforma.NumeroFattura, RigaFatturaProforma.DataFattura, RigaFatturaProforma.CodiceIntestatario, 0)
            If Chiave <= 0 Then Throw New Exception("er_InserisciImballoRigaFattura")

            Return Chiave
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function
    ''' <summary>
    ''' Writes one packaging row. For a real component (non-empty code) it loads the product for its
    ''' unit of measure and picks the source warehouse; for a Spedizione component with no origin
    ''' movement it also posts a stock issue and links it to the row. Returns the inserted row key
    ''' or -1.
    ''' </summary>
    Private Function InserisciImballoRigaFattura(ByRef dbDataRead As OdbcConnection, ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, _
                                                  ByVal ChiaveRigaFattura As Integer, ByVal ChiaveFattura As Integer, ByVal ChiaveImballo As Integer, _
                                                  ByVal CodiceGruppoImballi As String, ByVal CodiceComponente As String, _
                                                  ByVal QuantitaImballi As Decimal, ByVal CapacitaImballo As Decimal, _
                                                  ByVal QuantitaAssegnata As Decimal, ByVal ScaricoComponente As FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi, ByVal MultiploArrotondamento As Integer, ByVal TipoComponente As FunzioniAnagrafiche.TipoComponenteGruppoImballi, _
                                                  ByVal NumeroFattura As String, ByVal DataFattura As Integer, ByVal CodiceIntestatario As String, ByVal ChiaveMovScaricoOrigine As Integer) As Integer
        Try
            Dim FunzioniProdotti As New FunzioniProdotti(Login)
            Dim FunzioniMagazzino As New FunzioniMagazzino(Login)

            Dim ChiaveMovimentoScarico As Integer = 0
            Dim DatiMagazzinoPadre As New FunzioniMagazzino.Magazzino

            Dim UM As String = ""
            ' Header rows have an empty component code, so they keep an empty unit and the
            ' warehouse code of an empty Magazzino object.
            If (CodiceComponente & "").Trim <> "" Then
                Dim Prodotto As Prodotto = FunzioniProdotti.PrelevaProdotto(dbDataRead, CodiceComponente, False, False)
                If (Prodotto.Codice & "").Trim = "" Then Throw New Exception("er_PrelevaProdotto_" & CodiceComponente)
                UM = Prodotto.UnitaMisura

                ' Recupero magazzino sorgente
                Dim CodiceMagazzinoPadre As String = ""
                ' Source warehouse precedence: the product's default picking warehouse, otherwise
                ' the company parameter MAGAZZINOPRINCIPALE; with neither set the insert fails.
                If (Prodotto.MagazzinoPrelievoDefault & "").Trim <> "" Then
                    CodiceMagazzinoPadre = Prodotto.MagazzinoPrelievoDefault
                Else
                    If Login.ParametriAziendali.ContainsKey("MAGAZZINOPRINCIPALE") AndAlso (Login.ParametriAziendali("MAGAZZINOPRINCIPALE") & "").trim <> "" Then
                        CodiceMagazzinoPadre = Login.ParametriAziendali("MAGAZZINOPRINCIPALE")
                    Else
                        Throw New Exception("er_MAGAZZINOPRINCIPALE")
                    End If
                End If

                ' Recupero informazioni magazzino prelievo
                DatiMagazzinoPadre = FunzioniMagazzino.RecuperaInformazioniMazzino(dbDataRead, CodiceMagazzinoPadre)
                ' Confirms the chosen warehouse exists and loads its default shipping location,
                ' which the stock movement below needs.
                If (DatiMagazzinoPadre.Codice & "").Trim = "" Then Throw New Exception("er_RecuperaInformazioniMazzino" & CodiceMagazzinoPadre)
            End If


            ' Qui viene scaricato l'imballo se richiesto
            If (CodiceComponente & "").Trim <> "" AndAlso ScaricoComponente = FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi.Spedizione AndAlso ChiaveMovScaricoOrigine = 0 Then
                ' The movement issues QuantitaImballi packages in the product's unit on the
                ' invoice date, against the "CLIENTE" counterpart with the account holder code,
                ' and references the proforma invoice by key, number and date. It uses the
                ' warehouse's default shipping location.
                ChiaveMovimentoScarico = FunzioniMagazzino.InserisciMovimentoMagazzinoConComportamentoCausale(dbDataRead, DBdata, DBdataTran, DatiMagazzinoPadre, CodiceComponente, _
                                                                                                               FunzioniMagazzino.ComportamentoCausale.ScaricoImballiVendita, _
                                                                                                               UM, QuantitaImballi, 0, DataFattura, "CLIENTE", CodiceIntestatario, _
                                                                                                               0, 0, "", 0, Nothing, 0, 0, "", 0, Nothing, _
                                                                                                               ChiaveFattura, 0, TelnoVan.TelnoVan.TipoFattura.Proforma, NumeroFattura, DataFattura, "", 0, 0, "", 0, 0, 0, _
                                                                                                               0, "", DatiMagazzinoPadre.Codice, DatiMagazzinoPadre.UbicazioneDefaultSpedizione, 0)
                If ChiaveMovimentoScarico <= 0 Then Throw New Exception("er_InserisciMovimentoMagazzinoConComportamentoCausale")
            End If

            ' The movement key, or 0 when none was posted, is stored as CHIAVEMOVIMENTOCOLLEGATO;
            ' ModificaComponenteImballoRigaFattura later uses it to update the movement's
            ' quantity.
            Dim ChiaveInserita As Integer = InserisciImballoRigaFattura_Dati(DBdata, DBdataTran, ChiaveRigaFattura, ChiaveFattura, ChiaveImballo, CodiceGruppoImballi, _
                                                                             CodiceComponente, DatiMagazzinoPadre.Codice, UM, QuantitaImballi, _
                                                                             CapacitaImballo, QuantitaAssegnata, ScaricoComponente, _
                                                                             MultiploArrotondamento, TipoComponente, ChiaveMovimentoScarico)
            If ChiaveInserita <= 0 Then Throw New Exception("er_InserisciImballoRigaFattura_Dati")

            Return ChiaveInserita
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function
    ''' <summary>
    ''' Runs the INSERT for one packaging row and returns its key. Keys and numbers are inlined in
    ''' the SQL text while strings go through positional parameters.
    ''' </summary>
    Private Function InserisciImballoRigaFattura_Dati(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, _
                                                      ByVal ChiaveRigaFattura As Integer, ByVal ChiaveFattura As Integer, ByVal ChiaveImballo As Integer, _
                                                      ByVal CodiceGruppoImballi As String, ByVal CodiceComponente As String, ByVal Magazzino As String, ByVal UM As String, _
                                                      ByVal QuantitaImballi As Decimal, ByVal CapacitaImballo As Decimal, _
                                                      ByVal QuantitaAssegnata As Decimal, ByVal ScaricoComponente As FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi, ByVal MultiploArrotondamento As Integer, ByVal TipoComponente As FunzioniAnagrafiche.TipoComponenteGruppoImballi, _
                                                      ByVal ChiaveMovimentoCollegato As Integer) As Integer
        Try
            Dim SQLString As String = "INSERT INTO dt_fatpro_rows_imb (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,"
            SQLString += "CHIAVE,CHIAVERIGAFATTURA,CHIAVEFATTURA,CHIAVEIMBALLO,CODICEGRUPPOIMBALLI,CODICECOMPONENTE,MAGAZZINO,UM,"
            SQLString += "QUANTITAIMBALLI,CAPACITAIMBALLO,QUANTITAASSEGNATA,SCARICOCOMPONENTE,MULTIPLOARROTONDAMENTO,TIPOCOMPONENTE,CHIAVEMOVIMENTOCOLLEGATO)"
            ' USERINUSE receives the session ID, which is what lets the key lookup after the
            ' insert find this session's row.
            SQLString += " VALUES(0,?,'',CURRENT_TIMESTAMP,?,?,?,'',"
            ' Row key is computed in the INSERT itself as MAX(CHIAVE)+1, or 1 on an empty table;
            ' the alias lets the subquery read the table being inserted into.
            SQLString += "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_fatpro_rows_imb AS NEWK),"
            SQLString += ChiaveRigaFattura & ","
            SQLString += ChiaveFattura & ","
            SQLString += ChiaveImballo & ","
            SQLString += "?,"
            SQLString += "?,"
            SQLString += "?,"
            SQLString += "?,"
            ' Decimals are rounded to 6 places and any comma replaced by a dot, so a culture that
            ' formats 2,5 still produces the SQL literal 2.5.
            SQLString += Math.Round(QuantitaImballi, 6).ToString.Replace(",", ".") & ","
            SQLString += Math.Round(CapacitaImballo, 6).ToString.Replace(",", ".") & ","
            SQLString += Math.Round(QuantitaAssegnata, 6).ToString.Replace(",", ".") & ","
            ' Issue mode is stored as a single letter: N not managed, V versamento, S spedizione.
            Select Case ScaricoComponente
                Case FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi.NonGestito : SQLString += "'N',"
                Case FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi.Versamento : SQLString += "'V',"
                Case FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi.Spedizione : SQLString += "'S',"
            End Select
            SQLString += MultiploArrotondamento & ","

            Select Case TipoComponente
                Case FunzioniAnagrafiche.TipoComponenteGruppoImballi.NonGestito : SQLString += "'N',"
                Case FunzioniAnagrafiche.TipoComponenteGruppoImballi.Esterno : SQLString += "'E',"
                Case FunzioniAnagrafiche.TipoComponenteGruppoImballi.Interno : SQLString += "'I',"
            End Select

            SQLString &= ChiaveMovimentoCollegato
            SQLString += ")"
            Dim DBCommand As New Odbc.OdbcCommand(SQLString, DBdata, DBdataTran)
            ' ODBC binds ? markers by position, not by name, so these eight parameters must stay
            ' in the same order as the markers: four audit fields, then group code, component
            ' code, warehouse, unit.
            DBCommand.Parameters.AddWithValue("@USERINUSE", Login.SessionID & "")
            DBCommand.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
            DBCommand.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            DBCommand.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            DBCommand.Parameters.AddWithValue("@CODICEGRUPPOIMBALLI", CodiceGruppoImballi & "")
            DBCommand.Parameters.AddWithValue("@CODICECOMPONENTE", CodiceComponente & "")
            DBCommand.Parameters.AddWithValue("@MAGAZZINO", Magazzino & "")
            DBCommand.Parameters.AddWithValue("@UM", UM & "")

            ' Exactly one affected row is required; anything else is treated as failure.
            If DBCommand.ExecuteNonQuery() <> 1 Then Throw New Exception("er_InserisciImballoRigaDDT_Dati")

            Dim Chiave As Integer = 0
            ' Reads back the key as the highest CHIAVE written under this session ID within the
            ' same transaction, i.e. the row just inserted.
            SQLString = "SELECT MAX(CHIAVE) FROM dt_fatpro_rows_imb WHERE USERINUSE = ?"
            DBCommand = New Odbc.OdbcCommand(SQLString, DBdata, DBdataTran)
            DBCommand.Parameters.AddWithValue("@USERINUSE", Login.SessionID & "")
            Dim TmpReader As String = DBCommand.ExecuteScalar & ""
            ' No matching row leaves the key at 0, which callers treat as failure because they
            ' check for a value of at least 1.
            If TmpReader <> "" Then Chiave = Integer.Parse(TmpReader)

            Return Chiave
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Standalone entry point for recalculating a group: opens the write transaction and the read
    ''' connection, delegates, and commits only on success.
    ''' </summary>
    Public Function ModificaGruppoImballiRigaFattura(ByVal ChiaveGruppoImballi As Integer, ByVal QuantitaAssegnata As Decimal, ByVal ForzaQuantitaGruppoImballi As Decimal, _
                                                     ByVal AggiornaRigaFattura As Boolean, ByVal AggiornaFattura As Boolean) As Boolean
        Dim DBData As OdbcConnection = New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Dim DBDataRead As OdbcConnection = New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            DBDataRead.ConnectionString = Login.DBAziendaString
            DBDataRead.Open()

            If Not ModificaGruppoImballiRigaFattura(DBDataRead, DBData, DBDataTran, ChiaveGruppoImballi, QuantitaAssegnata, ForzaQuantitaGruppoImballi, AggiornaRigaFattura, AggiornaFattura) Then Throw New Exception("er_ModificaGruppoImballiRigaFattura")

            DBDataTran.Commit()
            DBData.Close()
            DBDataRead.Close()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            ' Rolls back after logging, so the deleted and reinserted rows of a failed edit are
            ' discarded together.
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()

            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
            If DBDataRead.State <> ConnectionState.Closed Then DBDataRead.Close()
        End Try
    End Function
    ''' <summary>
    ''' Rebuilds a group with a new assigned quantity: all rows sharing the group key, header
    ''' included, are deleted, then the group is recreated from master data by
    ''' InserisciGruppoImballiRigaFattura. The rebuilt group gets a fresh MAX+1 key, so the previous
    ''' ChiaveGruppoImballi no longer exists afterwards.
    ''' </summary>
    Public Function ModificaGruppoImballiRigaFattura(ByRef dbDataRead As OdbcConnection, ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveGruppoImballi As Integer, ByVal QuantitaAssegnata As Decimal, ByVal ForzaQuantitaGruppoImballi As Decimal, _
                                                    ByVal AggiornaRigaFattura As Boolean, ByVal AggiornaFattura As Boolean) As Boolean
        Try
            ' Recupero informazioni Gruppo Imballi
            Dim ImballoGruppoImballi As New ImballoRigaFattura

            ' Si cancellano tutti i componenti e si ricrea l'imballo
            Dim ListaComponentiImballo As ArrayList = Me.RecuperaListaComponentiImballoRigaFattura(DBdata, DBdataTran, ChiaveGruppoImballi)
            For Each TmpComponenteImballo As ImballoRigaFattura In ListaComponentiImballo
                ' The header row (empty component code) is captured before deletion; its invoice
                ' row, invoice and group code are the only data carried into the rebuild.
                If ImballoGruppoImballi.Chiave <= 0 AndAlso (TmpComponenteImballo.CodiceComponente & "").Trim = "" Then ImballoGruppoImballi = TmpComponenteImballo

                ' Every row is deleted, including the header that was just captured, so the loop
                ' has no Exit For.
                If Not Me.EliminaComponenteImballoRigaFattura(DBdata, DBdataTran, TmpComponenteImballo.Chiave) Then Throw New Exception("er_EliminaComponenteImballoRigaFattura")
            Next

            ' Recupero informazioni riga fattura salvata
            Dim RigaFatturaProforma As RigaFatturaProforma = Me.RecuperaRigaFatturaProforma(DBdata, DBdataTran, ImballoGruppoImballi.ChiaveRigaFattura, False, ModalitaRestituzioneNota.Html)
            ' If no header was found, the invoice row lookup fails here and the whole edit is
            ' abandoned.
            If RigaFatturaProforma.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaFatturaVendita_" & ImballoGruppoImballi.ChiaveRigaFattura)

            ' Component quantities are recomputed from the current master data, not copied from
            ' the deleted rows, so manual changes to individual components are not carried over.
            If Not Me.InserisciGruppoImballiRigaFattura(dbDataRead, DBdata, DBdataTran, ImballoGruppoImballi.ChiaveRigaFattura, ImballoGruppoImballi.ChiaveFattura, _
                                                             ImballoGruppoImballi.CodiceGruppoImballi, QuantitaAssegnata, ForzaQuantitaGruppoImballi, _
                                                             RigaFatturaProforma.NumeroFattura, RigaFatturaProforma.DataFattura, RigaFatturaProforma.CodiceIntestatario, _
                                                             AggiornaRigaFattura, AggiornaFattura) Then Throw New Exception("er_InserisciGruppoImballiRigaFattura")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Standalone entry point for changing one component's count, mode and type. Only a write
    ''' connection is opened because the inner method reads nothing outside the transaction.
    ''' </summary>
    Public Function ModificaComponenteImballoRigaFattura(ByVal ChiaveComponenteImballo As Integer, ByVal QuantitaImballi As Decimal, ByVal ScaricoComponente As FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi, ByVal TipoComponente As FunzioniAnagrafiche.TipoComponenteGruppoImballi) As Boolean
        Dim DBData As OdbcConnection = New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            If Not ModificaComponenteImballoRigaFattura(DBData, DBDataTran, ChiaveComponenteImballo, QuantitaImballi, ScaricoComponente, TipoComponente) Then Throw New Exception("er_ModificaComponenteImballoRigaFattura")

            DBDataTran.Commit()
            DBData.Close()

            Return True
        Catch ex As Exception
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Changes one component row inside the caller's transaction: recomputes its capacity from the
    ''' group's assigned quantity, updates any linked stock movement to the new count, then rewrites
    ''' the row data.
    ''' </summary>
    Public Function ModificaComponenteImballoRigaFattura(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveComponenteImballo As Integer, ByVal QuantitaImballi As Decimal, ByVal ScaricoComponente As FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi, ByVal TipoComponente As FunzioniAnagrafiche.TipoComponenteGruppoImballi) As Boolean
        Try
            Dim FunzioniMagazzino As New FunzioniMagazzino(Login)

            Dim ComponenteImballo As ImballoRigaFattura = Me.RecuperaComponenteImballoRigaFattura(DBdata, DBdataTran, ChiaveComponenteImballo)
            ' The component's ChiaveImballo identifies its group; a non-positive value means the
            ' row was not found.
            If ComponenteImballo.ChiaveImballo <= 0 Then Throw New Exception("er_RecuperaComponenteImballoRigaFattura")

            Dim ImballoGruppoImballi As New ImballoRigaFattura
            Dim ListaComponentiImballo As ArrayList = Me.RecuperaListaComponentiImballoRigaFattura(DBdata, DBdataTran, ComponenteImballo.ChiaveImballo)
            ' The group header is the first row of the group with an empty component code; its
            ' assigned quantity is the base for the capacity below.
            For Each TmpComponenteImballo As ImballoRigaFattura In ListaComponentiImballo
                If ImballoGruppoImballi.Chiave <= 0 AndAlso (TmpComponenteImballo.CodiceComponente & "").Trim = "" Then
                    ImballoGruppoImballi = TmpComponenteImballo
                    Exit For
                End If
            Next
            If ImballoGruppoImballi.Chiave <= 0 Then Throw New Exception("er_ComponenteGruppoImb")

            ' Capacity = assigned quantity / new count: 25 units over 8 packages gives 3.125. A
            ' zero count raises a division error and the method returns False.
            Dim CapacitaComponente As Decimal = ImballoGruppoImballi.QuantitaAssegnata / QuantitaImballi

            ' Verifica se c'era un movimento di magazzino collegato. Se c'era si procede a modificare il movimento collegato
            If ComponenteImballo.ChiaveMovimentoCollegato > 0 Then
                ' Movement price, date, element and warehouse are read back so the update below
                ' changes only the quantity.
                Dim MovimentoMagazzino As MovimentoMagazzino = FunzioniMagazzino.RecuperaMovimentoMagazzino(DBdata, DBdataTran, ComponenteImballo.ChiaveMovimentoCollegato)
                If MovimentoMagazzino.Chiave <= 0 Then Throw New Exception("er_RecuperaMovimentoMagazzino")

                ' Modifica movimento di magazzino collegato
                If Not FunzioniMagazzino.ModificaMovimentoMagazzino(DBdata, DBdataTran, ComponenteImballo.ChiaveMovimentoCollegato, QuantitaImballi, _
                                                                    MovimentoMagazzino.Prezzo, MovimentoMagazzino.Data, MovimentoMagazzino.CodiceElemento, _
                                                                    0, False, MovimentoMagazzino.Magazzino) Then Throw New Exception("er_EliminaMovimentoMagazzino")
            End If

            ' Row data is rewritten only after the movement update succeeded, so the row and the
            ' movement stay consistent within the transaction.
            If Not ModificaComponenteImballoRigaFattura_Dati(DBdata, DBdataTran, ChiaveComponenteImballo, QuantitaImballi, CapacitaComponente, ScaricoComponente, TipoComponente) Then Throw New Exception("er_ModificaComponenteImballoRigaFattura_Dati")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

End Class
