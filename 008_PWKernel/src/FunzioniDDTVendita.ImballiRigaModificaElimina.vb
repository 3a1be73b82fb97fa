' Maintains the packaging records that hang off sales delivery-note rows in table
' dt_ddtven_rows_imb. It can add a component to an existing packaging group, change a group's
' quantity or a single component, and delete a group or a component. Each edit and delete comes in
' two overloads: the public one opens its own connection and transaction, calls the overload that
' takes an open connection and transaction, then commits on success or rolls back on failure; the
' inner overloads can therefore be chained inside a caller's transaction. A group's own record is
' the entry with a blank component code among those listed by
' RecuperaListaComponentiImballoRigaDDT. Components discharged on shipment get a linked warehouse
' movement, which later edits and deletes update or remove first. Every method logs errors and
' reports them as -1 or False instead of throwing.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Imports PWKernel.FunzioniAnagrafiche

Partial Public Class FunzioniDDTVendita

#Region "Attributi"

#End Region

#Region "Righe DDT - Imballi"


#Region "Componenti"

    ''' <summary>
    ''' Inserimento componente imballo
    ''' </summary>
    Public Function InserisciComponenteImballoRigaDDT(ByRef dbDataRead As OdbcConnection, ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveGruppoImballi As Integer, ByVal CodiceComponente As String, ByVal QuantitaComponenteImb As Decimal, ByVal ScaricoComponente As ModalitaScaricoComponenteGruppoImballi, ByVal TipoComponente As TipoComponenteGruppoImballi) As Integer
        ' Adds one component under an existing group. It takes the row key, DDT key, packaging
        ' key, group code and assigned quantity from the group's own record, and the DDT number,
        ' date and holder from the DDT row. It then hands the work to InserisciImballoRigaDDT and
        ' returns the new record key, or -1.
        Try
            'Recupero informaziniomballo
            Dim r_ImballoRigaDDT As New ImballoRigaDDT

            ' The list holds every record of the group. The group record is the first entry whose
            ' component code is blank.
            Dim lista As ArrayList = RecuperaListaComponentiImballoRigaDDT(DBdata, DBdataTran, ChiaveGruppoImballi)
            For Each x As ImballoRigaDDT In lista
                ' The Chiave test and Exit For together keep only the first blank-code record when
                ' there is more than one.
                If r_ImballoRigaDDT.Chiave <= 0 AndAlso (x.CodiceComponente & "").Trim = "" Then 'Controllo fatto cosi per recuperare il record con quantita variabile
                    r_ImballoRigaDDT = x
                    Exit For
                End If
            Next

            ' A key not above zero means no group record was found, so nothing is written.
            If r_ImballoRigaDDT.Chiave <= 0 Then
                Throw New Exception("er_ComponenteGruppoImb")
            End If

            'Recupero dati rigaDDT
            Dim r_Riga As RigaDDT = Me.RecuperaRigaDDTVendita(DBdata, DBdataTran, r_ImballoRigaDDT.ChiaveRigaDDT, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
            ' The DDT row is read inside the same transaction. It supplies the number, date and
            ' holder that the warehouse movement needs.
            If r_Riga.Chiave <= 0 Then
                Throw New Exception("er_RecuperaRigaDDTVendita")
            End If

            'Calcolo quantita imballi
            Dim QuantitaImballi As Decimal = r_ImballoRigaDDT.QuantitaAssegnata / QuantitaComponenteImb

            'Inserimento dati
            Dim ret As Integer = Me.InserisciImballoRigaDDT(dbDataRead, DBdata, DBdataTran, r_ImballoRigaDDT.ChiaveRigaDDT, r_ImballoRigaDDT.ChiaveDDT, r_ImballoRigaDDT.ChiaveImballo, r_ImballoRigaDDT.CodiceGruppoImballi, CodiceComponente, QuantitaComponenteImb, QuantitaImballi, r_ImballoRigaDDT.QuantitaAssegnata, ScaricoComponente, 1, TipoComponente, r_Riga.NumeroDDT, r_Riga.DataDDT, r_Riga.CodiceIntestatario)
            ' QuantitaComponenteImb goes into the QuantitaImballi parameter, and the quotient goes
            ' into CapacitaImballo. For example, an assigned quantity of 120 with a component
            ' quantity of 12 stores a capacity of 10. A zero component quantity makes the division
            ' throw, which is caught and returns -1. The rounding multiple is fixed at 1.
            If ret <= 0 Then
                Throw New Exception("er_InserisciImballoRigaAllestimento_Dati")
            End If

            Return ret

        Catch ex As Exception
            ' Any failure, including one from a nested call, is logged under the current user and
            ' reduced to -1. The caller's transaction is left for the caller to roll back.
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Inserisce un imbalo dentro riga allestimento
    ''' </summary>
    Public Function InserisciImballoRigaDDT(ByRef dbDataRead As OdbcConnection, ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRigaDDT As Integer, ByVal ChiaveDDT As Integer, ByVal ChiaveImballo As Integer, ByVal CodiceGruppoImballi As String, ByVal CodiceComponente As String, ByVal QuantitaImballi As Decimal, ByVal CapacitaImballo As Decimal, ByVal QuantitaAssegnata As Decimal, ByVal ScaricoComponente As ModalitaScaricoComponenteGruppoImballi, ByVal MultiploArrotondamento As Integer, ByVal TipoComponente As TipoComponenteGruppoImballi, ByVal NumeroDDT As String, ByVal DataDDT As Integer, ByVal CodiceIntestatario As String) As Integer
        ' Inserts either a group record, which has a blank component code, or a component record.
        ' For a component it looks up the product to get the unit of measure and the source
        ' warehouse, and it posts a discharge movement when the mode is Spedizione. It then writes
        ' the record with the key of that movement, or 0 when there is none.
        Try

            ' Zero means "no linked movement". The edit and delete methods touch a movement only
            ' when this key is above zero.
            Dim ChiaveMovimentoCollegato As Integer = 0

            ' For group records the warehouse and unit stay empty and are stored that way.
            Dim Magazzino As String = ""
            Dim UnitaMisura As String = ""

            'Se ho inserito un componente devo scaricare dal magazzino
            If (CodiceComponente & "").Trim <> "" Then

                'Recupero informazioni prodotto
                Dim FunzProdotti As New FunzioniProdotti(Login)
                ' The product is read on the separate read connection, outside the write
                ' transaction.
                Dim r_Prodotto As FunzioniProdotti.Prodotto = FunzProdotti.PrelevaProdotto(dbDataRead, CodiceComponente, False, False)
                ' A blank product code in the result is treated as "product not found".
                If (r_Prodotto.Codice & "").Trim = "" Then
                    Throw New Exception("er_PrelevaProdotto")
                End If

                'Determino unita di misura
                UnitaMisura = r_Prodotto.UnitaMisura

                'Determino magazzino di prelievo
                If (r_Prodotto.MagazzinoPrelievoDefault & "").Trim <> "" Then
                    ' Warehouse choice: first the product's default picking warehouse, then the
                    ' company parameter MAGAZZINOPRINCIPALE. If neither is set, the insert fails.
                    Magazzino = r_Prodotto.MagazzinoPrelievoDefault

                ElseIf Login.ParametriAziendali.ContainsKey("MAGAZZINOPRINCIPALE") AndAlso (Login.ParametriAziendali("MAGAZZINOPRINCIPALE") & "").trim <> "" Then
                    Magazzino = CType(Login.ParametriAziendali("MAGAZZINOPRINCIPALE"), String)

                Else
                    Throw New Exception("er_MAGAZZINOPRINCIPALE")
                End If

            End If

            ' Only components with mode Spedizione create a movement. Versamento and NonGestito
            ' components are stored without one.
            If (CodiceComponente & "").Trim <> "" AndAlso ScaricoComponente = ModalitaScaricoComponenteGruppoImballi.Spedizione Then

                ' A new FunzioniMagazzino is built with the same Login, so movements are recorded
                ' under the same user and company.
                Dim FunzMagazzino As New FunzioniMagazzino(Login)

                'Recupero informazioni magazzino
                Dim r_Magazzino As FunzioniMagazzino.Magazzino = FunzMagazzino.RecuperaInformazioniMazzino(DBdata, DBdataTran, Magazzino)
                ' The warehouse is read inside the transaction. A blank code means it does not
                ' exist, and the error text carries the requested warehouse code.
                If (r_Magazzino.Codice & "").trim = "" Then
                    Throw New Exception("er_RecuperaInformazioniMazzino" & Magazzino)
                End If

                'Scarico magazzino
                ChiaveMovimentoCollegato = FunzMagazzino.InserisciMovimentoMagazzinoConComportamentoCausale(dbDataRead, DBdata, DBdataTran, r_Magazzino, CodiceComponente, FunzioniMagazzino.ComportamentoCausale.ScaricoImballiVendita, UnitaMisura, QuantitaImballi, 0, DataDDT, "CLIENTE", CodiceIntestatario, ChiaveDDT, 0, NumeroDDT, DataDDT, TipoDDT.DDTVendita, 0, 0, "", 0, TipoOrdine.NonDefinito, 0, 0, TipoFattura.NonDefinito, "", 0, "", 0, 0, "", 0, 0, 0, 0, "", Magazzino, r_Magazzino.UbicazioneDefaultSpedizione, 0)
                ' The movement discharges QuantitaImballi units of the component in its unit of
                ' measure. It is dated on the DDT date, references the customer, DDT key and
                ' number, and uses the warehouse's default shipping location. A key not above zero
                ' means it was not created.
                If ChiaveMovimentoCollegato <= 0 Then
                    Throw New Exception("er_InserisciMovimentoMagazzinoConComportamentoCausale")
                End If

            End If

            'Inserisco imballo dentro riga DDT
            Dim ret As Integer = InserisciImballoRigaDDT_Dati(DBdata, DBdataTran, ChiaveRigaDDT, ChiaveDDT, ChiaveImballo, CodiceGruppoImballi, CodiceComponente, Magazzino, UnitaMisura, QuantitaImballi, CapacitaImballo, QuantitaAssegnata, ScaricoComponente, MultiploArrotondamento, TipoComponente, ChiaveMovimentoCollegato)
            ' The record is written only after the movement exists, so it can store the movement
            ' key.
            If ret <= 0 Then
                Throw New Exception("er_InserisciImballoRigaDDT_Dati")
            End If

            Return ret

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function
    ''' <summary>
    ''' Writes one dt_ddtven_rows_imb record in the caller's transaction and returns its new key, or
    ''' -1.
    ''' </summary>
    Private Function InserisciImballoRigaDDT_Dati(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRigaDDT As Integer, ByVal ChiaveDDT As Integer, ByVal ChiaveImballo As Integer, ByVal CodiceGruppoImballi As String, ByVal CodiceComponente As String, ByVal Magazzino As String, ByVal UM As String, ByVal QuantitaImballi As Decimal, ByVal CapacitaImballo As Decimal, ByVal QuantitaAssegnata As Decimal, ByVal ScaricoComponente As ModalitaScaricoComponenteGruppoImballi, ByVal MultiploArrotondamento As Integer, ByVal TipoComponente As TipoComponenteGruppoImballi, ByVal ChiaveMovimentoCollegato As Integer) As Integer
        Try
            'Determino chiave
            Dim Chiave As Integer = 1
            ' The new key is the table maximum plus one, read inside the transaction. For example,
            ' a maximum of 57 gives 58. When the query yields nothing, the key stays 1.
            Dim strsql As String = "SELECT MAX(CHIAVE) FROM dt_ddtven_rows_imb"
            Dim cmd As New OdbcCommand(strsql, DBdata, DBdataTran)
            Dim MaxChiave As String = cmd.ExecuteScalar() & ""
            If MaxChiave.Trim <> "" Then Chiave = Integer.Parse(MaxChiave) + 1

            'Inserisco imballo
            strsql = "INSERT INTO dt_ddtven_rows_imb (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,"
            strsql &= "CHIAVE,CHIAVERIGADDT,CHIAVEDDT,CHIAVEIMBALLO,CODICEGRUPPOIMBALLI,CODICECOMPONENTE,MAGAZZINO,UM,"
            strsql &= "QUANTITAIMBALLI,CAPACITAIMBALLO,QUANTITAASSEGNATA,SCARICOCOMPONENTE,MULTIPLOARROTONDAMENTO,TIPOCOMPONENTE,CHIAVEMOVIMENTOCOLLEGATO)"
            ' The first three columns record that the row is not in use, the current timestamp,
            ' and an empty status. The ? placeholders are positional ODBC parameters, filled in
            ' the order they are added below.
            strsql &= " VALUES(0,'','',CURRENT_TIMESTAMP,?,?,?,'',"
            strsql &= Chiave & ","
            strsql &= ChiaveRigaDDT & ","
            strsql &= ChiaveDDT & ","
            strsql &= ChiaveImballo & ","
            strsql &= "?,"
            strsql &= "?,"
            strsql &= "?,"
            strsql &= "?,"
            ' Decimals are rounded to 6 places, and any comma separator is turned into a dot so
            ' the literal is valid SQL under a comma-decimal culture. For example, 2,5 becomes
            ' 2.5.
            strsql &= Math.Round(QuantitaImballi, 6).ToString.Replace(",", ".") & ","
            strsql &= Math.Round(CapacitaImballo, 6).ToString.Replace(",", ".") & ","
            strsql &= Math.Round(QuantitaAssegnata, 6).ToString.Replace(",", ".") & ","

            ' The discharge mode is stored as a single letter: N for not managed, V for
            ' Versamento, S for Spedizione.
            Select Case ScaricoComponente
                Case ModalitaScaricoComponenteGruppoImballi.NonGestito
                    strsql &= "'" & "N" & "',"
                Case ModalitaScaricoComponenteGruppoImballi.Versamento
                    strsql &= "'" & "V" & "',"
                Case ModalitaScaricoComponenteGruppoImballi.Spedizione
                    strsql &= "'" & "S" & "',"
            End Select
            strsql &= MultiploArrotondamento & ","

            Select Case TipoComponente
                Case TipoComponenteGruppoImballi.NonGestito
                    strsql &= "'" & "N" & "',"
                Case TipoComponenteGruppoImballi.Esterno
                    strsql &= "'" & "E" & "',"
                Case TipoComponenteGruppoImballi.Interno
                    strsql &= "'" & "I" & "',"
            End Select

            ' The linked movement key closes the VALUES list. It is 0 for records without a
            ' movement.
            strsql &= ChiaveMovimentoCollegato & ")"
            cmd = New OdbcCommand(strsql, DBdata, DBdataTran)
            ' ODBC ignores the parameter names. What counts is the order: user, program, company,
            ' group code, component, warehouse, unit, matching the placeholders left to right.
            cmd.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
            cmd.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            cmd.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            cmd.Parameters.AddWithValue("@CODICEGRUPPOIMBALLI", CodiceGruppoImballi & "")
            cmd.Parameters.AddWithValue("@CODICECOMPONENTE", CodiceComponente & "")
            cmd.Parameters.AddWithValue("@MAGAZZINO", Magazzino & "")
            cmd.Parameters.AddWithValue("@UM", UM & "")
            ' Exactly one inserted row counts as success.
            If cmd.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_InserisciImballoRigaDDT_Dati")
            End If

            Return Chiave

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    '''  Modifica quantità gruppo imballi e ricalcola le quantita dei componenti
    ''' </summary>
    Public Function ModificaGruppoImballiRigaDDT(ByVal ChiaveGruppoImballi As Integer, ByVal QuantitaAssegnata As Decimal, ByVal ForzaQuantitaGruppoImballi As Decimal, ByVal AggiornaRigaDDT As Boolean, ByVal AggiornaDDT As Boolean, ByVal aggFlagStampato As Boolean) As Boolean
        ' Uses two connections to the company database. DBdata carries the transaction for all
        ' writes, and dbDataRead is passed on for the product lookups. Only DBdata is committed or
        ' rolled back.
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Dim dbDataRead As New OdbcConnection

        Try
            DBdata.ConnectionString = Me.Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()

            dbDataRead.ConnectionString = Me.Login.DBAziendaString
            dbDataRead.Open()


            ' The inner overload does all the work in this transaction. A False result is turned
            ' into an exception so the rollback path runs.
            If Not Me.ModificaGruppoImballiRigaDDT(dbDataRead, DBdata, DBdataTran, ChiaveGruppoImballi, QuantitaAssegnata, ForzaQuantitaGruppoImballi, AggiornaRigaDDT, AggiornaDDT, aggFlagStampato) Then
                Throw New Exception("er_ModificaGruppoImballiRigaDDT")
            End If

            DBdataTran.Commit()
            DBdata.Close()
            dbDataRead.Close()
            Return True

        Catch ex As Exception
            ' DBdataTran is still Nothing if opening the connection failed, so rollback happens
            ' only when a transaction was started.
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        Finally
            ' Finally closes whichever connection the success path did not already close.
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
            If dbDataRead.State <> ConnectionState.Closed Then dbDataRead.Close()
        End Try
    End Function

    ''' <summary>
    '''  Modifica quantità gruppo imballi e ricalcola le quantita dei componenti
    ''' </summary>
    Public Function ModificaGruppoImballiRigaDDT(ByRef dbDataRead As OdbcConnection, ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveGruppoImballi As Integer, ByVal QuantitaAssegnata As Decimal, ByVal ForzaQuantitaGruppoImballi As Decimal, ByVal AggiornaRigaDDT As Boolean, ByVal AggiornaDDT As Boolean, ByVal aggFlagStampato As Boolean) As Boolean
        ' Rebuilds a group with a new quantity. It deletes every record of the group through
        ' EliminaComponenteImballoRigaDDT, which also removes linked movements, while keeping an
        ' in-memory copy of the group record. It then recreates the group through
        ' InserisciGruppoImballiRigaDDT from that copy, passing the new assigned quantity and the
        ' forced group quantity.
        Try
            'Recupero informaziniomballo
            Dim r_ImballoRigaDDT As New ImballoRigaDDT

            Dim lista As ArrayList = RecuperaListaComponentiImballoRigaDDT(DBdata, DBdataTran, ChiaveGruppoImballi)

            For Each x As ImballoRigaDDT In lista
                ' There is no Exit For here because the loop must also delete every record. The
                ' Chiave test keeps only the first blank-code record.
                If r_ImballoRigaDDT.Chiave <= 0 AndAlso (x.CodiceComponente & "").Trim = "" Then 'Controllo fatto cosi per recuperare il record con quantita variabile
                    r_ImballoRigaDDT = x
                End If

                ' The group record is captured before its row is deleted. The copy stays usable
                ' for the re-insertion.
                If Not Me.EliminaComponenteImballoRigaDDT(DBdata, DBdataTran, x.Chiave) Then
                    Throw New Exception("er_EliminaComponenteImballoRigaDDT")
                End If

            Next

            'Recupero dati rigaDDT
            Dim r_Riga As RigaDDT = Me.RecuperaRigaDDTVendita(DBdata, DBdataTran, r_ImballoRigaDDT.ChiaveRigaDDT, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
            ' The row is read after the deletions, using the row key taken from the captured group
            ' record.
            If r_Riga.Chiave <= 0 Then
                Throw New Exception("er_RecuperaRigaDDTVendita")
            End If

            'Re-inserisco dati
            Dim ret As Integer = InserisciGruppoImballiRigaDDT(dbDataRead, DBdata, DBdataTran, r_ImballoRigaDDT.ChiaveRigaDDT, r_ImballoRigaDDT.ChiaveDDT, r_ImballoRigaDDT.CodiceGruppoImballi, QuantitaAssegnata, ForzaQuantitaGruppoImballi, r_Riga.NumeroDDT, r_Riga.DataDDT, r_Riga.CodiceIntestatario, AggiornaRigaDDT, AggiornaDDT, aggFlagStampato)
            ' The re-insertion must return a key above zero, otherwise the whole change fails and
            ' the standalone overload rolls back.
            If ret <= 0 Then
                Throw New Exception("er_InserisciGruppoImballiRigaDDT")
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    '''  Modifica componente imballo
    ''' </summary>
    Public Function ModificaComponenteImballoRigaDDT(ByVal ChiaveComponenteImballo As Integer, ByVal QuantitaImballi As Decimal, ByVal ScaricoComponente As ModalitaScaricoComponenteGruppoImballi, ByVal TipoComponente As TipoComponenteGruppoImballi) As Boolean
        ' Uses only one connection, because the inner overload does no product lookups.
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Me.Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()

            If Not Me.ModificaComponenteImballoRigaDDT(DBdata, DBdataTran, ChiaveComponenteImballo, QuantitaImballi, ScaricoComponente, TipoComponente) Then
                Throw New Exception("er_ModificaComponenteImballoRigaDDT")
            End If

            DBdataTran.Commit()
            DBdata.Close()
            Return True

        Catch ex As Exception
            ' Rollback undoes both the movement change and the record update made by the inner
            ' overload.
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    '''  Modifica componente imballo
    ''' </summary>
    Public Function ModificaComponenteImballoRigaDDT(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveComponenteImballo As Integer, ByVal QuantitaImballi As Decimal, ByVal ScaricoComponente As ModalitaScaricoComponenteGruppoImballi, ByVal TipoComponente As TipoComponenteGruppoImballi) As Boolean
        ' Changes one component's quantity and modes. It recomputes the capacity from the group's
        ' assigned quantity, updates the quantity of any linked movement, then rewrites the
        ' record.
        Try
            'Recupero informazioni imballo
            Dim r_Imballo As ImballoRigaDDT = Me.RecuperaComponenteImballoRigaDDT(DBdata, DBdataTran, ChiaveComponenteImballo)
            ' The record counts as found when its ChiaveImballo is above zero, since that key is
            ' needed to list the group.
            If r_Imballo.ChiaveImballo <= 0 Then
                Throw New Exception("er_RecuperaComponenteImballoRigaDDT")
            End If

            'Recupero informazioni imballo 
            Dim r_ImballoPadre As New ImballoRigaDDT

            ' The component's ChiaveImballo is used as the group key to list its siblings. The
            ' blank-code record among them supplies the assigned quantity.
            Dim lista As ArrayList = RecuperaListaComponentiImballoRigaDDT(DBdata, DBdataTran, r_Imballo.ChiaveImballo)
            For Each x As ImballoRigaDDT In lista
                If r_ImballoPadre.Chiave <= 0 AndAlso (x.CodiceComponente & "").Trim = "" Then 'Controllo fatto cosi per recuperare il record con quantita variabile
                    r_ImballoPadre = x
                    Exit For
                End If
            Next

            ' Once the group is found, capacity is recomputed as assigned quantity divided by the
            ' new component quantity, for example 120 / 8 = 15. A zero quantity throws and returns
            ' False.
            If r_ImballoPadre.Chiave <= 0 Then
                Throw New Exception("er_ComponenteGruppoImb")
            End If

            'Calcolo quantita imballi
            Dim QuantitaImballi_Calcolo As Decimal = r_ImballoPadre.QuantitaAssegnata / QuantitaImballi

            'Modifico movimento collegato
            If r_Imballo.ChiaveMovimentoCollegato > 0 Then
                ' Only an existing linked movement is updated. This method never creates or
                ' removes a movement, whatever ScaricoComponente becomes.
                Dim FunzMagazzino As New FunzioniMagazzino(Login)

                ' The movement is read first so its price, date, element and warehouse can be
                ' passed back unchanged. Only the quantity changes.
                Dim r_MovimentoMagazzino As FunzioniMagazzino.MovimentoMagazzino = FunzMagazzino.RecuperaMovimentoMagazzino(DBdata, DBdataTran, r_Imballo.ChiaveMovimentoCollegato)
                If r_MovimentoMagazzino.Chiave <= 0 Then
                    Throw New Exception("er_RecuperaMovimentoMagazzino")
                End If

                If Not FunzMagazzino.ModificaMovimentoMagazzino(DBdata, DBdataTran, r_Imballo.ChiaveMovimentoCollegato, QuantitaImballi, r_MovimentoMagazzino.Prezzo, r_MovimentoMagazzino.Data, r_MovimentoMagazzino.CodiceElemento, 0, False, r_MovimentoMagazzino.Magazzino) Then
                    Throw New Exception("er_EliminaMovimentoMagazzino")
                End If
            End If


            'Modifico imballo dentro riga DDT
            If Not Me.ModificaComponenteImballoRigaDDT_Dati(DBdata, DBdataTran, ChiaveComponenteImballo, QuantitaImballi, QuantitaImballi_Calcolo, ScaricoComponente, TipoComponente) Then
                ' The record update comes after the movement update, inside the same transaction.
                Throw New Exception("er_ModificaComponenteImballoRigaDDT_Dati")
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Updates one record by its own CHIAVE. It sets the audit fields, quantity, capacity and the
    ''' two mode letters.
    ''' </summary>
    Private Function ModificaComponenteImballoRigaDDT_Dati(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveImballo As Integer, ByVal QuantitaImballi As Decimal, ByVal CapacitaImballo As Decimal, ByVal ScaricoComponente As ModalitaScaricoComponenteGruppoImballi, ByVal TipoComponente As TipoComponenteGruppoImballi) As Boolean
        Try

            Dim str As String = "UPDATE dt_ddtven_rows_imb"
            str &= " SET PWDATA=CURRENT_TIMESTAMP,"
            str &= " PWUTENTE=?,"
            str &= " PWPROGRAMMA=?,"
            ' Here values are rounded to 4 places, not the 6 used on insert. For example, 120 / 7
            ' is stored as 17.1429.
            str &= " QUANTITAIMBALLI=" & Math.Round(QuantitaImballi, 4).ToString.Replace(",", ".") & ","
            str &= " CAPACITAIMBALLO=" & Math.Round(CapacitaImballo, 4).ToString.Replace(",", ".") & ","

            Select Case ScaricoComponente
                Case ModalitaScaricoComponenteGruppoImballi.NonGestito
                    str &= " SCARICOCOMPONENTE='N',"
                Case ModalitaScaricoComponenteGruppoImballi.Versamento
                    str &= " SCARICOCOMPONENTE='V',"
                Case ModalitaScaricoComponenteGruppoImballi.Spedizione
                    str &= " SCARICOCOMPONENTE='S',"
            End Select

            ' The type clause ends the SET list, so it carries no trailing comma before WHERE.
            Select Case TipoComponente
                Case TipoComponenteGruppoImballi.NonGestito
                    str &= " TIPOCOMPONENTE='N'"
                Case TipoComponenteGruppoImballi.Esterno
                    str &= " TIPOCOMPONENTE='E'"
                Case TipoComponenteGruppoImballi.Interno
                    str &= " TIPOCOMPONENTE='I'"
            End Select

            ' ChiaveImballo here receives the component record's own key from the caller, not a
            ' packaging key.
            str &= " WHERE CHIAVE=" & ChiaveImballo
            Dim cmd As New OdbcCommand(str, DBdata, DBdataTran)
            cmd.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
            cmd.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            ' Exactly one updated row counts as success. Zero rows means the key did not match.
            If cmd.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_ModificaRigaOrdineVendita")
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Elimino migballo dentro riga DDT 
    ''' </summary>
    Public Function EliminaGruppoImballiRigaDDT(ByVal ChiaveGruppoImballi As Integer, ByVal AggiornaRigaDDT As Boolean, ByVal AggiornaDDT As Boolean, ByVal aggFlagStampato As Boolean) As Boolean
        ' Single-connection wrapper. A failure in any component deletion or refresh rolls back the
        ' whole group removal.
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Me.Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()

            If Not Me.EliminaGruppoImballiRigaDDT(DBdata, DBdataTran, ChiaveGruppoImballi, AggiornaRigaDDT, AggiornaDDT, aggFlagStampato) Then
                Throw New Exception("er_EliminaGruppoImballiRigaDDT")
            End If

            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Elimino migballo dentro riga DDT 
    ''' </summary>
    Public Function EliminaGruppoImballiRigaDDT(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveGruppoImballi As Integer, ByVal AggiornaRigaDDT As Boolean, ByVal AggiornaDDT As Boolean, ByVal aggFlagStampato As Boolean) As Boolean
        ' Deletes every record of the group, together with their movements. It then optionally
        ' refreshes the DDT row and the DDT header, using keys captured from the group record
        ' before it was deleted.
        Try

            Dim r_gruppoImballi As New ImballoRigaDDT

            Dim lista As ArrayList = RecuperaListaComponentiImballoRigaDDT(DBdata, DBdataTran, ChiaveGruppoImballi)
            For Each x As ImballoRigaDDT In lista
                ' With no Chiave guard, the last blank-code record in the list is the one whose
                ' keys are used.
                If (x.CodiceComponente & "").Trim = "" Then
                    r_gruppoImballi = x
                End If

                ' Each deletion also removes that record's linked movement. The first failure
                ' stops the loop.
                If Not Me.EliminaComponenteImballoRigaDDT(DBdata, DBdataTran, x.Chiave) Then
                    Throw New Exception("er_EliminaComponenteImballoRigaDDT")
                End If

            Next

            ' Runs after the deletions, in the same transaction, with the row key taken from the
            ' captured group record.
            If AggiornaRigaDDT Then
                If Not Me.AggiornaColliRigaDDTVendita(DBdata, DBdataTran, r_gruppoImballi.ChiaveRigaDDT) Then
                    Throw New Exception("er_AggiornaColliRigaDDTVendita")
                End If
            End If

            If AggiornaDDT Then
                ' The header refresh gets the DDT key from the same captured record, passes True,
                ' and forwards aggFlagStampato unchanged.
                If Not Me.AggiornaTestataDDTVendita(DBdata, DBdataTran, r_gruppoImballi.ChiaveDDT, True, aggFlagStampato) Then
                    Throw New Exception("er_AggiornaTestataDDTVendita")
                End If
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Elimina componente imballo
    ''' </summary>
    Public Function EliminaComponenteImballoRigaDDT(ByVal ChiaveComponenteImballo As Integer) As Boolean
        ' Single-connection wrapper. Rollback undoes the movement deletion if the record deletion
        ' fails.
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Me.Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()

            If Not Me.EliminaComponenteImballoRigaDDT(DBdata, DBdataTran, ChiaveComponenteImballo) Then
                Throw New Exception("er_EliminaComponenteImballoRigaDDT")
            End If

            DBdataTran.Commit()
            DBdata.Close()
            Return True

        Catch ex As Exception
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Elimina componente imballo
    ''' </summary>
    Public Function EliminaComponenteImballoRigaDDT(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveComponenteImballo As Integer) As Boolean
        ' Removes the linked warehouse movement first and the record second, both on the caller's
        ' transaction, so the caller's rollback undoes both.
        Try
            'Recupero informazioni imballo
            Dim r_Imballo As ImballoRigaDDT = Me.RecuperaComponenteImballoRigaDDT(DBdata, DBdataTran, ChiaveComponenteImballo)
            ' Unlike the edit path, existence is judged here by the record's own Chiave.
            If r_Imballo.Chiave <= 0 Then
                Throw New Exception("er_RecuperaComponenteImballoRigaDDT")
            End If

            'Elimino movimento collegato
            If r_Imballo.ChiaveMovimentoCollegato > 0 Then
                Dim FunzMagazzino As New FunzioniMagazzino(Login)
                ' The movement is deleted in the warehouse stored on the record.
                If Not FunzMagazzino.EliminaMovimentoMagazzino(DBdata, DBdataTran, r_Imballo.ChiaveMovimentoCollegato, True, False, r_Imballo.Magazzino) Then
                    Throw New Exception("er_EliminaMovimentoMagazzino")
                End If
            End If

            'Elimino imballo dentro riga DDT
            Dim listWhere As New System.Collections.Specialized.StringCollection
            ' The filter matches the record by its own key, so at most one row can match.
            listWhere.Add("CHIAVE=" & ChiaveComponenteImballo)

            ' Exactly one deleted row counts as success. Any other count fails and leaves the
            ' rollback to the caller.
            If Utility.DeleteRecord(DBdata, DBdataTran, "dt_ddtven_rows_imb", listWhere, True) <> 1 Then
                Throw New Exception("er_EliminaImballoRigaDDT")
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        End Try
    End Function

#End Region


#End Region

End Class
