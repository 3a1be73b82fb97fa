' Maintains the packaging records (table dt_fatven_rows_imb) attached to sales invoice lines:
' adding a component to a packaging group, rebuilding a whole group, editing one component and
' deleting a group or a single component. A group is a set of rows that share a group key. Its
' parent row has a blank component code and carries the invoice line, invoice and assigned
' quantity, while the component rows carry product codes. Most public operations come in pairs: an
' outer overload opens its own connection and transaction, calls the overload that takes a
' connection and transaction, then commits or rolls back. Inner methods log errors and report them
' as -1 or False instead of throwing, so the outer overload turns False into an exception to reach
' its rollback. When a component is shipped, a warehouse movement is created and its key is stored
' on the row; editing the row updates that movement and deleting the row deletes it.
Imports System.Data.Odbc
Imports TelnoVan
Imports Siberix.ReportWriter
Imports System.Collections.Specialized

Partial Public Class FunzioniFattureVendita

    ''' <summary>
    ''' Adds one component to an existing group inside the caller's transaction and returns the new
    ''' row key, or -1 after logging on any error. The group's parent row supplies the invoice line,
    ''' invoice, packaging key, group code and assigned quantity. The invoice line supplies the
    ''' invoice number, date and holder for the warehouse movement. Rounding multiple 1 and origin
    ''' movement 0 are passed, so a component whose discharge mode is Spedizione gets a new stock
    ''' movement.
    ''' </summary>
    Public Function InserisciComponenteImballoRigaFattura(ByRef dbDataRead As OdbcConnection, ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ChiaveGruppoImballi As Integer, CodiceComponente As String, QuantitaComponenteImb As Decimal, ScaricoComponente As FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi, TipoComponente As FunzioniAnagrafiche.TipoComponenteGruppoImballi) As Integer
        Try
            Dim PadreImballoRigaFattura As New ImballoRigaFattura
            Dim listcomponente As ArrayList = RecuperaListaComponentiImballoRigaFattura(DBdata, DBdataTran, ChiaveGruppoImballi)
            For Each drComponente As Object In listcomponente
                Dim componente As FunzioniFattureVendita.ImballoRigaFattura = DirectCast(drComponente, FunzioniFattureVendita.ImballoRigaFattura)
                ' The parent is the first row of the group whose component code is blank or
                ' Nothing (the & "" turns Nothing into an empty string before Trim).
                If PadreImballoRigaFattura.Chiave <= 0 AndAlso (componente.CodiceComponente & "").Trim = "" Then
                    PadreImballoRigaFattura = componente
                    Exit For
                End If
            Next
            ' An empty group, or a group with only coded components, has no parent, so the insert
            ' is refused.
            If PadreImballoRigaFattura.Chiave <= 0 Then
                Throw New Exception("er_ComponenteGruppoImb")
            End If

            Dim RigaFattura As RigaFattura = RecuperaRigaFatturaVendita(DBdata, DBdataTran, PadreImballoRigaFattura.ChiaveRigaFattura, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
            If RigaFattura.Chiave <= 0 Then
                Throw New Exception("er_RecuperaRigaFatturaVendita")
            End If
            ' Capacity is the parent's assigned quantity divided by the component quantity. For
            ' example, 120 assigned over 10 packages gives 12 per package. A component quantity of
            ' zero raises a division exception, which the Catch turns into -1.
            Dim CapacitaImballi As Decimal = PadreImballoRigaFattura.QuantitaAssegnata / QuantitaComponenteImb
            Dim retChiave As Integer = InserisciImballoRigaFattura(dbDataRead, DBdata, DBdataTran, PadreImballoRigaFattura.ChiaveRigaFattura, PadreImballoRigaFattura.ChiaveFattura, PadreImballoRigaFattura.ChiaveImballo, PadreImballoRigaFattura.CodiceGruppoImballi, CodiceComponente, QuantitaComponenteImb, CapacitaImballi, PadreImballoRigaFattura.QuantitaAssegnata, ScaricoComponente, 1, TipoComponente, RigaFattura.NumeroFattura, RigaFattura.DataFattura, RigaFattura.CodiceIntestatario, 0)
            If retChiave <= 0 Then
                Throw New Exception("er_InserisciImballoRigaFattura")
            End If
            Return retChiave
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Resolves the unit of measure and warehouse for a coded component, creates a shipping stock
    ''' movement if one is required, then writes the row through InserisciImballoRigaFattura_Dati. A
    ''' blank component code (a parent row) skips product, warehouse and movement handling, so UM
    ''' stays empty and the warehouse object stays freshly constructed. Returns the new key, or -1
    ''' after logging.
    ''' </summary>
    Private Function InserisciImballoRigaFattura(ByRef dbDataRead As OdbcConnection, ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ChiaveRigaFattura As Integer, ChiaveFattura As Integer, ChiaveImballo As Integer, CodiceGruppoImballi As String, CodiceComponente As String, QuantitaImballi As Decimal, CapacitaImballo As Decimal, QuantitaAssegnata As Decimal, ScaricoComponente As FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi, MultiploArrotondamento As Integer, TipoComponente As FunzioniAnagrafiche.TipoComponenteGruppoImballi, NumeroFattura As String, DataFattura As Integer, CodiceIntestatario As String, ChiaveMovScaricoOrigine As Integer) As Integer
        Dim retChiave As Integer
        Try
            Dim ChiaveMovimentoScarico As Integer = 0
            Dim Magazzino As FunzioniMagazzino.Magazzino = New FunzioniMagazzino.Magazzino
            Dim UM As String = ""
            If (CodiceComponente & "").Trim <> "" Then
                Dim F As New FunzioniProdotti(Login)
                ' Product data is read through dbDataRead, the separate read connection, not
                ' through the write transaction.
                Dim Prodotto As FunzioniProdotti.Prodotto = F.PrelevaProdotto(dbDataRead, CodiceComponente, False, False)
                If (Prodotto.Codice & "").Trim = "" Then
                    Throw New Exception("er_PrelevaProdotto")
                End If
                UM = Prodotto.UnitaMisura
                Dim CodiceMagazzino As String = ""
                ' Warehouse choice: the product's default pick warehouse first, then the company
                ' parameter MAGAZZINOPRINCIPALE if present and not blank; with neither, the insert
                ' fails.
                If (Prodotto.MagazzinoPrelievoDefault & "").Trim <> "" Then
                    CodiceMagazzino = Prodotto.MagazzinoPrelievoDefault
                ElseIf Login.ParametriAziendali.ContainsKey("MAGAZZINOPRINCIPALE") AndAlso (Login.ParametriAziendali("MAGAZZINOPRINCIPALE") & "").trim <> "" Then
                    CodiceMagazzino = Login.ParametriAziendali("MAGAZZINOPRINCIPALE")
                Else
                    Throw New Exception("er_MAGAZZINOPRINCIPALE")
                End If
                Dim FunzioniMagazzino As New FunzioniMagazzino(Login)
                Magazzino = FunzioniMagazzino.RecuperaInformazioniMazzino(dbDataRead, CodiceMagazzino)
                ' A warehouse code that cannot be resolved aborts the insert, and the unresolved
                ' code is appended to the error text for the log.
                If (Magazzino.Codice & "").Trim = "" Then
                    Throw New Exception("er_RecuperaInformazioniMazzino" & CodiceMagazzino)
                End If
            End If
            ' A movement is created only for a coded component with discharge mode Spedizione and
            ' no origin movement key. Versamento and NonGestito components, parent rows and calls
            ' that pass an existing origin movement write the row with linked movement 0.
            If (CodiceComponente & "").Trim <> "" AndAlso ScaricoComponente = FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi.Spedizione AndAlso ChiaveMovScaricoOrigine = 0 Then
                Dim FunzioniMagazzino As New FunzioniMagazzino(Login)
                ' The movement uses the ScaricoImballiVendita behaviour for QuantitaImballi in the
                ' component's unit. It is dated on the invoice date, has the customer
                ' (CodiceIntestatario) as counterpart, references the invoice key, number and
                ' date, and uses the warehouse's default shipping location.
                ChiaveMovimentoScarico = FunzioniMagazzino.InserisciMovimentoMagazzinoConComportamentoCausale(dbDataRead, DBdata, DBdataTran, Magazzino, CodiceComponente, FunzioniMagazzino.ComportamentoCausale.ScaricoImballiVendita, UM, QuantitaImballi, 0, DataFattura, "CLIENTE", CodiceIntestatario, 0, 0, "", 0, 0, 0, 0, "", 0, 0, ChiaveFattura, 0, 2, NumeroFattura, DataFattura, "", 0, 0, "", 0, 0, 0, 0, "", Magazzino.Codice, Magazzino.UbicazioneDefaultSpedizione, 0)
                If ChiaveMovimentoScarico <= 0 Then
                    Throw New Exception("er_InserisciMovimentoMagazzinoConComportamentoCausale")
                End If
            End If

            ' The movement key, or 0 when no movement was made, is stored as
            ' CHIAVEMOVIMENTOCOLLEGATO, so later edits and deletions can find and adjust the
            ' movement.
            retChiave = InserisciImballoRigaFattura_Dati(DBdata, DBdataTran, ChiaveRigaFattura, ChiaveFattura, ChiaveImballo, CodiceGruppoImballi, CodiceComponente, Magazzino.Codice, UM, QuantitaImballi, CapacitaImballo, QuantitaAssegnata, ScaricoComponente, MultiploArrotondamento, TipoComponente, ChiaveMovimentoScarico)
            If retChiave <= 0 Then
                Throw New Exception("er_InserisciImballoRigaFattura_Dati")
            End If

            Return retChiave
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Writes one row and returns its key, 0 when the key cannot be read back, or -1 after logging.
    ''' Numeric keys and quantities are concatenated into the SQL text. Text values go through
    ''' positional ? placeholders, because the ODBC provider binds parameters by order, not by the @
    ''' names used below.
    ''' </summary>
    Private Function InserisciImballoRigaFattura_Dati(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ChiaveRigaFattura As Integer, ChiaveFattura As Integer, ChiaveImballo As Integer, CodiceGruppoImballi As String, CodiceComponente As String, Magazzino As String, UM As String, QuantitaImballi As Decimal, CapacitaImballo As Decimal, QuantitaAssegnata As Decimal, ScaricoComponente As FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi, MultiploArrotondamento As Integer, TipoComponente As FunzioniAnagrafiche.TipoComponenteGruppoImballi, ChiaveMovimentoCollegato As Integer) As Integer
        Try
            Dim SQLString As String = "INSERT INTO dt_fatven_rows_imb (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,"
            SQLString += "CHIAVE,CHIAVERIGAFATTURA,CHIAVEFATTURA,CHIAVEIMBALLO,CODICEGRUPPOIMBALLI,CODICECOMPONENTE,MAGAZZINO,UM,"
            SQLString += "QUANTITAIMBALLI,CAPACITAIMBALLO,QUANTITAASSEGNATA,SCARICOCOMPONENTE,MULTIPLOARROTONDAMENTO,TIPOCOMPONENTE,CHIAVEMOVIMENTOCOLLEGATO)"
            ' INUSE is fixed at 0, while PRGINUSE and STATO are written as empty strings. The four
            ' ? placeholders here are user-in-use (session), user, program and company, in that
            ' order.
            SQLString += " VALUES(0,?,'',CURRENT_TIMESTAMP,?,?,?,'',"
            ' The new key is one more than the current maximum in the table, or 1 when the table
            ' is empty (COALESCE of a NULL maximum).
            SQLString += "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_fatven_rows_imb AS NEWK),"
            SQLString += ChiaveRigaFattura & ","
            SQLString += ChiaveFattura & ","
            SQLString += ChiaveImballo & ","
            ' These four placeholders are, in order, group code, component code, warehouse and
            ' unit of measure. They must match the order of the AddWithValue calls below.
            SQLString += "?,"
            SQLString += "?,"
            SQLString += "?,"
            SQLString += "?,"
            ' Quantities are rounded to 6 decimals, and a comma decimal separator from the current
            ' culture is swapped for a dot to form an SQL numeric literal. For example, 3.33333333
            ' written as "3,33333333" becomes 3.333333.
            SQLString += Decimal.Round(QuantitaImballi, 6).ToString.Replace(",", ".") & ","
            SQLString += Decimal.Round(CapacitaImballo, 6).ToString.Replace(",", ".") & ","
            SQLString += Decimal.Round(QuantitaAssegnata, 6).ToString.Replace(",", ".") & ","
            ' The discharge mode is stored as one letter: N (not managed), V (Versamento) or S
            ' (Spedizione).
            Select Case ScaricoComponente
                Case FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi.NonGestito
                    SQLString += "'N',"
                Case FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi.Versamento
                    SQLString += "'V',"
                Case FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi.Spedizione
                    SQLString += "'S',"
            End Select
            SQLString += MultiploArrotondamento & ","
            ' The component type is stored as one letter: N (not managed), E (Esterno) or I
            ' (Interno).
            Select Case TipoComponente
                Case FunzioniAnagrafiche.TipoComponenteGruppoImballi.NonGestito
                    SQLString += "'N',"
                Case FunzioniAnagrafiche.TipoComponenteGruppoImballi.Esterno
                    SQLString += "'E',"
                Case FunzioniAnagrafiche.TipoComponenteGruppoImballi.Interno
                    SQLString += "'I',"
            End Select
            SQLString &= ChiaveMovimentoCollegato
            SQLString += ")"

            Dim cmd1 As New Odbc.OdbcCommand(SQLString, DBdata, DBdataTran)
            ' Parameters are added in the exact order of the ? marks in the statement. Nothing
            ' values are turned into empty strings.
            cmd1.Parameters.AddWithValue("@USERINUSE", Login.SessionID & "")
            cmd1.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
            cmd1.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            cmd1.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            cmd1.Parameters.AddWithValue("@CODICEGRUPPOIMBALLI", CodiceGruppoImballi & "")
            cmd1.Parameters.AddWithValue("@CODICECOMPONENTE", CodiceComponente & "")
            cmd1.Parameters.AddWithValue("@MAGAZZINO", Magazzino & "")
            cmd1.Parameters.AddWithValue("@UM", UM & "")
            If cmd1.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_InserisciImballoRigaDDT_Dati")
            End If
            'Recupera la chiave del record aggiunto
            Dim retChiave As Integer = 0
            ' The key is read back as the highest key among rows marked with this session ID. The
            ' query runs in the same transaction, so it sees the row just inserted.
            SQLString = "SELECT MAX(CHIAVE) FROM dt_fatven_rows_imb WHERE USERINUSE = ?"
            Dim ComChiave1 As New Odbc.OdbcCommand(SQLString, DBdata, DBdataTran)
            ComChiave1.Parameters.AddWithValue("@USERINUSE", Login.SessionID & "")
            Dim myKEY As String = ComChiave1.ExecuteScalar & ""
            ' When the scalar comes back as an empty string, the key stays 0, and callers treat 0
            ' as a failure.
            If myKEY <> "" Then
                retChiave = Integer.Parse(myKEY)
            End If
            Return retChiave
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Rebuilds a group in its own transaction. It opens a write connection with a transaction plus
    ''' a second connection for reads, commits when the inner overload succeeds and rolls back on
    ''' any exception. Both connections are closed in Finally even after an error.
    ''' </summary>
    Public Function ModificaGruppoImballiRigaFattura(ChiaveGruppoImballi As Integer, QuantitaAssegnata As Decimal, ForzaQuantitaGruppoImballi As Decimal, AggiornaRigaFattura As Boolean, AggiornaFattura As Boolean) As Boolean
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing
        Dim dbDataRead As New Odbc.OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction
            'apre un secondo canale in lettura per poter recuperare dati non tramite la transazione principale
            dbDataRead.ConnectionString = Login.DBAziendaString
            dbDataRead.Open()

            ' The inner overload reports failure as False, so it is turned into an exception here
            ' to reach the rollback.
            If ModificaGruppoImballiRigaFattura(dbDataRead, DBdata, DBdataTran, ChiaveGruppoImballi, QuantitaAssegnata, ForzaQuantitaGruppoImballi, AggiornaRigaFattura, AggiornaFattura) = False Then
                Throw New Exception("er_ModificaGruppoImballiRigaFattura")
            End If

            DBdataTran.Commit()
            DBdata.Close()
            dbDataRead.Close()
            Return True
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
            If dbDataRead.State <> ConnectionState.Closed Then dbDataRead.Close()
        End Try
    End Function

    ''' <summary>
    ''' Replaces a whole group within the caller's transaction. Every row of the group is deleted
    ''' (each deletion also removes its linked stock movement). The group is then inserted again
    ''' from the parent's invoice line and invoice through InserisciGruppoImballiRigaFattura, with
    ''' the new assigned quantity and forced group quantity. The update flags are passed through
    ''' unchanged.
    ''' </summary>
    Public Function ModificaGruppoImballiRigaFattura(ByRef dbDataRead As OdbcConnection, ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ChiaveGruppoImballi As Integer, QuantitaAssegnata As Decimal, ForzaQuantitaGruppoImballi As Decimal, AggiornaRigaFattura As Boolean, AggiornaFattura As Boolean) As Boolean
        Try
            ' Trova elemento Padre
            Dim PadreImballoRigaFattura As New ImballoRigaFattura
            Dim listcomponente As ArrayList = RecuperaListaComponentiImballoRigaFattura(DBdata, DBdataTran, ChiaveGruppoImballi)
            For Each drComponente As Object In listcomponente
                Dim componente As FunzioniFattureVendita.ImballoRigaFattura = DirectCast(drComponente, FunzioniFattureVendita.ImballoRigaFattura)
                ' The parent reference is captured before the rows are deleted. Its keys and group
                ' code are still needed after the rows are gone.
                If PadreImballoRigaFattura.Chiave <= 0 AndAlso (componente.CodiceComponente & "").Trim = "" Then
                    PadreImballoRigaFattura = componente
                End If
                ' Deletion happens inside the same loop, so the first failed deletion stops the
                ' rebuild. The caller's rollback then restores the rows deleted so far.
                If EliminaComponenteImballoRigaFattura(DBdata, DBdataTran, componente.Chiave) = False Then
                    Throw New Exception("er_EliminaComponenteImballoRigaFattura")
                End If
            Next

            ' carica i dati della riga 
            Dim RigaFattura As RigaFattura = RecuperaRigaFatturaVendita(DBdata, DBdataTran, PadreImballoRigaFattura.ChiaveRigaFattura, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
            If RigaFattura.Chiave <= 0 Then
                Throw New Exception("er_RecuperaRigaFatturaVendita")
            End If
            ' inserisce gli imballi
            If InserisciGruppoImballiRigaFattura(dbDataRead, DBdata, DBdataTran, PadreImballoRigaFattura.ChiaveRigaFattura, PadreImballoRigaFattura.ChiaveFattura, PadreImballoRigaFattura.CodiceGruppoImballi, QuantitaAssegnata, ForzaQuantitaGruppoImballi, RigaFattura.NumeroFattura, RigaFattura.DataFattura, RigaFattura.CodiceIntestatario, AggiornaRigaFattura, AggiornaFattura) = False Then
                Throw New Exception("er_InserisciGruppoImballiRigaFattura")
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Edits one component in its own transaction on a single connection, with no separate read
    ''' connection. It commits on success and rolls back on any exception.
    ''' </summary>
    Public Function ModificaComponenteImballoRigaFattura(ChiaveComponenteImballo As Integer, QuantitaImballi As Decimal,
                                                        ScaricoComponente As FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi, TipoComponente As FunzioniAnagrafiche.TipoComponenteGruppoImballi) As Boolean
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            If ModificaComponenteImballoRigaFattura(DBdata, DBdataTran, ChiaveComponenteImballo, QuantitaImballi, ScaricoComponente, TipoComponente) = False Then
                Throw New Exception("er_ModificaComponenteImballoRigaFattura")
            End If

            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Changes a component's package count, discharge mode and type. The component's ChiaveImballo
    ''' is used as the group key to find the parent, whose assigned quantity gives the new capacity.
    ''' If the row has a linked stock movement, the movement's quantity is updated first, and then
    ''' the row itself is updated. A component whose group key is not positive is rejected.
    ''' </summary>
    Public Function ModificaComponenteImballoRigaFattura(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ChiaveComponenteImballo As Integer, QuantitaImballi As Decimal,
                                                        ScaricoComponente As FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi, TipoComponente As FunzioniAnagrafiche.TipoComponenteGruppoImballi) As Boolean
        Try
            Dim ComponenteImballoCorrente As ImballoRigaFattura = RecuperaComponenteImballoRigaFattura(DBdata, DBdataTran, ChiaveComponenteImballo)
            If ComponenteImballoCorrente.ChiaveImballo <= 0 Then
                Throw New Exception("er_RecuperaComponenteImballoRigaFattura")
            End If
            Dim PadreImballoRigaFattura As New ImballoRigaFattura
            Dim listcomponente As ArrayList = RecuperaListaComponentiImballoRigaFattura(DBdata, DBdataTran, ComponenteImballoCorrente.ChiaveImballo)
            For Each drComponente As Object In listcomponente
                Dim componente As FunzioniFattureVendita.ImballoRigaFattura = DirectCast(drComponente, FunzioniFattureVendita.ImballoRigaFattura)
                ' As in the insert path, the parent is the first blank-code row of the group.
                If PadreImballoRigaFattura.Chiave <= 0 AndAlso (componente.CodiceComponente & "").Trim = "" Then
                    PadreImballoRigaFattura = componente
                    Exit For
                End If
            Next
            If PadreImballoRigaFattura.Chiave <= 0 Then
                Throw New Exception("er_ComponenteGruppoImb")
            End If
            ' Capacity is recalculated from the new package count. For example, a parent assigned
            ' 100 with 4 packages gives 25. A zero count raises a division exception and returns
            ' False.
            Dim CapacitaImballi As Decimal = PadreImballoRigaFattura.QuantitaAssegnata / QuantitaImballi

            If ComponenteImballoCorrente.ChiaveMovimentoCollegato > 0 Then
                Dim FunzioniMagazzino As New FunzioniMagazzino(Login)
                Dim MovimentoMagazzino As FunzioniMagazzino.MovimentoMagazzino = FunzioniMagazzino.RecuperaMovimentoMagazzino(DBdata, DBdataTran, ComponenteImballoCorrente.ChiaveMovimentoCollegato)
                If MovimentoMagazzino.Chiave <= 0 Then
                    Throw New Exception("er_RecuperaMovimentoMagazzino")
                End If
                ' Only the quantity changes. Price, date, element code and warehouse are copied
                ' from the current movement, so those stay as they were.
                If FunzioniMagazzino.ModificaMovimentoMagazzino(DBdata, DBdataTran, ComponenteImballoCorrente.ChiaveMovimentoCollegato, QuantitaImballi, MovimentoMagazzino.Prezzo, MovimentoMagazzino.Data, MovimentoMagazzino.CodiceElemento, 0, False, MovimentoMagazzino.Magazzino) = False Then
                    Throw New Exception("er_EliminaMovimentoMagazzino")
                End If
            End If

            If ModificaComponenteImballoRigaFattura_Dati(DBdata, DBdataTran, ChiaveComponenteImballo, QuantitaImballi, CapacitaImballi, ScaricoComponente, TipoComponente) = False Then
                Throw New Exception("er_ModificaComponenteImballoRigaFattura_Dati")
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Updates user, program, timestamp, package count, capacity, discharge mode and type of one
    ''' row, identified by the key passed as ChiaveImballo. It succeeds only when exactly one row is
    ''' affected.
    ''' </summary>
    Private Function ModificaComponenteImballoRigaFattura_Dati(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ChiaveImballo As Integer, QuantitaImballi As Decimal, CapacitaImballo As Decimal, ScaricoComponente As FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi, TipoComponente As FunzioniAnagrafiche.TipoComponenteGruppoImballi) As Boolean
        Try
            Dim SQLString As String = "UPDATE dt_fatven_rows_imb"
            SQLString += " SET PWDATA=CURRENT_TIMESTAMP,"
            SQLString += " PWUTENTE=?,"
            SQLString += " PWPROGRAMMA=?,"
            ' Here quantities are rounded to 4 decimals, not the 6 used on insert. For example,
            ' 2.123456 is stored as 2.1235.
            SQLString += " QUANTITAIMBALLI=" & Decimal.Round(QuantitaImballi, 4).ToString.Replace(",", ".") & ","
            SQLString += " CAPACITAIMBALLO=" & Decimal.Round(CapacitaImballo, 4).ToString.Replace(",", ".") & ","
            Select Case ScaricoComponente
                Case FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi.NonGestito
                    SQLString += " SCARICOCOMPONENTE='N',"
                Case FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi.Versamento
                    SQLString += " SCARICOCOMPONENTE='V',"
                Case FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi.Spedizione
                    SQLString += " SCARICOCOMPONENTE='S',"
            End Select
            ' No comma follows the type assignment because it is the last SET item before WHERE.
            Select Case TipoComponente
                Case FunzioniAnagrafiche.TipoComponenteGruppoImballi.NonGestito
                    SQLString += " TIPOCOMPONENTE='N'"
                Case FunzioniAnagrafiche.TipoComponenteGruppoImballi.Esterno
                    SQLString += " TIPOCOMPONENTE='E'"
                Case FunzioniAnagrafiche.TipoComponenteGruppoImballi.Interno
                    SQLString += " TIPOCOMPONENTE='I'"
            End Select
            SQLString += " WHERE CHIAVE=" & ChiaveImballo
            Dim cmd1 As New Odbc.OdbcCommand(SQLString, DBdata, DBdataTran)
            ' Only two positional parameters, user then program, matching the two ? marks in SET.
            cmd1.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
            cmd1.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            If cmd1.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_ModificaComponenteImballoRigaDDT_Dati")
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Deletes a group in its own transaction. It commits on success and rolls back on any
    ''' exception.
    ''' </summary>
    Public Function EliminaGruppoImballiRigaFattura(ChiaveGruppoImballi As Integer, AggiornaRigaFattura As Boolean, AggiornaFattura As Boolean) As Boolean
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            If EliminaGruppoImballiRigaFattura(DBdata, DBdataTran, ChiaveGruppoImballi, AggiornaRigaFattura, AggiornaFattura) = False Then
                Throw New Exception("er_EliminaGruppoImballiRigaFattura")
            End If

            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Deletes every row of a group within the caller's transaction, then optionally recalculates
    ''' the invoice line's package count and the invoice header. Both use the invoice line and
    ''' invoice keys of the group's parent row.
    ''' </summary>
    Public Function EliminaGruppoImballiRigaFattura(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ChiaveGruppoImballi As Integer, AggiornaRigaFattura As Boolean, AggiornaFattura As Boolean) As Boolean
        Try
            Dim PadreImballoRigaFattura As New ImballoRigaFattura
            Dim listcomponente As ArrayList = RecuperaListaComponentiImballoRigaFattura(DBdata, DBdataTran, ChiaveGruppoImballi)
            For Each drComponente As Object In listcomponente
                Dim componente As FunzioniFattureVendita.ImballoRigaFattura = DirectCast(drComponente, FunzioniFattureVendita.ImballoRigaFattura)
                ' Unlike the other parent lookups, there is neither a key check nor Exit For here,
                ' so each blank-code row overwrites the parent and the last one found is kept.
                If (componente.CodiceComponente & "").Trim = "" Then
                    PadreImballoRigaFattura = componente
                End If
                ' Each deletion also removes the row's linked stock movement. The first failure
                ' stops the loop, and the caller's rollback restores earlier deletions.
                If EliminaComponenteImballoRigaFattura(DBdata, DBdataTran, componente.Chiave) = False Then
                    Throw New Exception("er_EliminaComponenteImballoRigaFattura")
                End If
            Next


            '3.	Aggiorna eventuale riga Fattura Vendita Padre
            If AggiornaRigaFattura Then
                If AggiornaColliRigaFatturaVendita(DBdata, DBdataTran, PadreImballoRigaFattura.ChiaveRigaFattura) = False Then
                    Throw New Exception("er_AggiornaColliRigaFatturaVendita")
                End If
            End If

            '4.	Aggiorna eventuale Testata Fattura Vendita
            If AggiornaFattura Then
                If AggiornaTestataFatturaVendita(DBdata, DBdataTran, PadreImballoRigaFattura.ChiaveFattura, True, "eliminagruppoimballi", True, True, True, False) = False Then
                    Throw New Exception("er_AggiornaTestataFatturaVendita")
                End If
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Deletes one packaging row in its own transaction. It commits on success and rolls back on
    ''' any exception.
    ''' </summary>
    Public Function EliminaComponenteImballoRigaFattura(ChiaveComponenteImballo As Integer) As Boolean
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            If EliminaComponenteImballoRigaFattura(DBdata, DBdataTran, ChiaveComponenteImballo) = False Then
                Throw New Exception("er_EliminaComponenteImballoRigaFattura")
            End If

            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Deletes one row within the caller's transaction. The row is read first to learn its linked
    ''' stock movement, the movement is deleted, and then the row is deleted by key. If either step
    ''' fails, the method returns False after logging, and the caller's rollback undoes any partial
    ''' work.
    ''' </summary>
    Public Function EliminaComponenteImballoRigaFattura(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ChiaveComponenteImballo As Integer) As Boolean
        Dim CampiChiave As StringCollection
        Try
            ' Legge i dati del record
            Dim ImballoRigaFattura As ImballoRigaFattura = RecuperaComponenteImballoRigaFattura(DBdata, DBdataTran, ChiaveComponenteImballo)
            If ImballoRigaFattura.Chiave <= 0 Then
                Throw New Exception("er_RecuperaComponenteImballoRigaFattura")
            End If

            ' The linked movement goes before the row. If the row were deleted first, its movement
            ' key would be lost and the stock movement would remain.
            If ImballoRigaFattura.ChiaveMovimentoCollegato > 0 Then
                Dim FunzioniMagazzino As New FunzioniMagazzino(Login)
                If FunzioniMagazzino.EliminaMovimentoMagazzino(DBdata, DBdataTran, ImballoRigaFattura.ChiaveMovimentoCollegato, True, False, "") = False Then
                    Throw New Exception("er_EliminaMovimentoMagazzino")
                End If
            End If

            CampiChiave = New StringCollection
            ' The key condition is passed as a single "CHIAVE=n" entry. Success requires exactly
            ' one row deleted.
            CampiChiave.Add("CHIAVE=" & ChiaveComponenteImballo)
            If Utility.DeleteRecord(DBdata, DBdataTran, "dt_fatven_rows_imb", CampiChiave, True) <> 1 Then
                Throw New Exception("er_EliminaImballoRigaDDT")
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
        End Try
    End Function

End Class
