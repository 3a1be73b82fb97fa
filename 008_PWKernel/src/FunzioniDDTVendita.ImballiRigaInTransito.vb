Option Strict Off
Option Explicit On
Imports System.Data.Odbc

Partial Public Class FunzioniDDTVendita


#Region "Gestione Gruppi imballi"

    ''' <summary>
    ''' Recupera la struttura della riga RigaDDTInTransito partendo da una riga di RecordSet in transito
    ''' </summary>
    ''' <param name="RigheDati">Recordset da convertire</param>
    ''' <returns>Una struttura di tipo RigaDDTInTransito</returns>
    ''' <remarks></remarks>
    Private Function RiempiStrutturaImballoRigaDDTInTransito(ByVal RigheDati As IEnumerator) As ImballoRigaDDTInTransito
        ' Converts the current row of the enumerator into a structure and does not advance it. The
        ' caller must have called MoveNext first.
        Try
            Dim RigaImballo As New ImballoRigaDDTInTransito

            ' Values are assigned from the row without conversion checks. A DBNull or mismatched
            ' column raises an exception, which is logged and turns into a Nothing result.
            RigaImballo.Chiave = RigheDati.Current("CHIAVE")
            RigaImballo.ChiaveRigaDDT = RigheDati.Current("CHIAVERIGADDT")
            RigaImballo.ChiaveImballo = RigheDati.Current("CHIAVEIMBALLO")
            RigaImballo.CodiceGruppoImballi = RigheDati.Current("CODICEGRUPPOIMBALLI")
            RigaImballo.CodiceComponente = RigheDati.Current("CODICECOMPONENTE")
            RigaImballo.Magazzino = RigheDati.Current("MAGAZZINO")
            RigaImballo.UM = RigheDati.Current("UM")
            RigaImballo.CapacitaImballo = RigheDati.Current("CAPACITAIMBALLO")
            RigaImballo.QuantitaImballi = RigheDati.Current("QUANTITAIMBALLI")
            RigaImballo.QuantitaAssegnata = RigheDati.Current("QUANTITAASSEGNATA")
            ' Appending "" makes DBNull an empty string before Trim. Blank or unknown codes map to
            ' NonGestito, the same as "N".
            Select Case (RigheDati.Current("SCARICOCOMPONENTE") & "").trim
                Case "V"
                    RigaImballo.ScaricoComponente = FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi.Versamento
                Case "S"
                    RigaImballo.ScaricoComponente = FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi.Spedizione
                Case "N"
                    RigaImballo.ScaricoComponente = FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi.NonGestito
                Case Else
                    RigaImballo.ScaricoComponente = FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi.NonGestito
            End Select
            RigaImballo.MultiploArrotondamento = RigheDati.Current("MULTIPLOARROTONDAMENTO")
            Select Case (RigheDati.Current("TIPOCOMPONENTE") & "").trim
                Case "E"
                    RigaImballo.TipoComponente = FunzioniAnagrafiche.TipoComponenteGruppoImballi.Esterno
                Case "I"
                    RigaImballo.TipoComponente = FunzioniAnagrafiche.TipoComponenteGruppoImballi.Interno
                Case "N"
                    RigaImballo.TipoComponente = FunzioniAnagrafiche.TipoComponenteGruppoImballi.NonGestito
                Case Else
                    RigaImballo.TipoComponente = FunzioniAnagrafiche.TipoComponenteGruppoImballi.NonGestito
            End Select

            Return RigaImballo
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Recupera l'elenco degli imballi riferiti ad una riga DDT
    ''' </summary>
    ''' <param name="ChiaveRiga">Riga di cui si vogliono recuperare i gruppi imballi</param>
    ''' <returns>ArrayList contenente la lista di gruppi imballi utilizzati</returns>
    ''' <remarks></remarks>
    Public Overloads Function RecuperaImballiRigaDDTInTransito(ByVal ChiaveRiga As Integer) As ArrayList
        Dim DBData As New OdbcConnection

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            ' Without a transaction, the read runs on the bare connection opened here.
            Dim Result As ArrayList = Me.RecuperaImballiRigaDDTInTransito(DBData, Nothing, ChiaveRiga)
            DBData.Close()

            Return Result
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            ' State is converted to Boolean because Option Strict is Off. Closed is 0 and so
            ' False, while Open is non-zero, so the connection is closed only if it is still open
            ' after an early return or an exception.
            If (DBData.State) Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Recupera l'elenco degli imballi riferiti ad una riga DDT
    ''' </summary>
    ''' <param name="DBdata"></param>
    ''' <param name="ChiaveRiga">Riga di cui si vogliono recuperare i gruppi imballi</param>
    ''' <returns>ArrayList contenente la lista di gruppi imballi utilizzati</returns>
    ''' <remarks></remarks>
    Public Overloads Function RecuperaImballiRigaDDTInTransito(ByRef DBdata As OdbcConnection, ByVal ChiaveRiga As Integer) As ArrayList
        Try
            Return Me.RecuperaImballiRigaDDTInTransito(DBdata, Nothing, ChiaveRiga)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Recupera l'elenco degli imballi riferiti ad una riga DDT
    ''' </summary>
    ''' <param name="DBdata"></param>
    ''' <param name="ChiaveRiga">Riga di cui si vogliono recuperare i gruppi imballi</param>
    ''' <returns>ArrayList contenente la lista di gruppi imballi utilizzati</returns>
    ''' <remarks></remarks>
    Public Overloads Function RecuperaImballiRigaDDTInTransito(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRiga As Integer) As ArrayList
        Try
            Dim ListaImballi As New ArrayList
            Dim Sql As String = "SELECT * " & _
                                "FROM dt_ddtven_tran_imb " & _
                                "WHERE CHIAVERIGADDT=" & ChiaveRiga
            Dim DBCommand As OdbcCommand

            ' When a transaction is open on the connection, ADO.NET requires each command to be
            ' enlisted in it. The transaction is attached only when one is supplied.
            If (DBdataTran Is Nothing) Then
                DBCommand = New OdbcCommand(Sql, DBdata)
            Else
                DBCommand = New OdbcCommand(Sql, DBdata, DBdataTran)
            End If
            Dim DBRecord As New OdbcDataAdapter(DBCommand)
            Dim DBTable As New DataTable
            DBRecord.Fill(DBTable)

            Dim ObjFields As IEnumerator
            ObjFields = DBTable.Rows.GetEnumerator
            Dim Riga As ImballoRigaDDTInTransito
            While ObjFields.MoveNext
                ' Each converted row is added as returned, so a row that failed conversion is
                ' added as Nothing.
                Riga = RiempiStrutturaImballoRigaDDTInTransito(ObjFields)
                ListaImballi.Add(Riga)
            End While

            Return ListaImballi
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Recupera la struttura di un imballo interessato da una riga DDT
    ''' </summary>
    ''' <param name="ChiaveImballo">Chiave dell'imballo da recuperare</param>
    ''' <returns>Struttura che descrive l'imballo se esiste, vuota altrimenti</returns>
    ''' <remarks></remarks>
    Public Overloads Function RecuperaImballoRigaDDTInTransito(ByVal ChiaveImballo As Integer) As ImballoRigaDDTInTransito
        Dim DBData As New OdbcConnection

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim Result As ImballoRigaDDTInTransito = Me.RecuperaImballoRigaDDTInTransito(DBData, Nothing, ChiaveImballo)
            DBData.Close()

            Return Result
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If (DBData.State) Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Recupera la struttura di un imballo interessato da una riga DDT
    ''' </summary>
    ''' <param name="DBdata"></param>
    ''' <param name="ChiaveImballo">Chiave dell'imballo da recuperare</param>
    ''' <returns>Struttura che descrive l'imballo se esiste, vuota altrimenti</returns>
    ''' <remarks></remarks>
    Public Overloads Function RecuperaImballoRigaDDTInTransito(ByRef DBdata As OdbcConnection, ByVal ChiaveImballo As Integer) As ImballoRigaDDTInTransito
        Try
            Return Me.RecuperaImballoRigaDDTInTransito(DBdata, Nothing, ChiaveImballo)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Recupera la struttura di un imballo interessato da una riga DDT
    ''' </summary>
    ''' <param name="DBdata"></param>
    ''' <param name="ChiaveImballo">Chiave dell'imballo da recuperare</param>
    ''' <returns>Struttura che descrive l'imballo se esiste, vuota altrimenti</returns>
    ''' <remarks></remarks>
    Public Overloads Function RecuperaImballoRigaDDTInTransito(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveImballo As Integer) As ImballoRigaDDTInTransito
        Try
            Dim Riga As New ImballoRigaDDTInTransito

            Dim Sql As String = "SELECT * " & _
                                "FROM dt_ddtven_tran_imb " & _
                                "WHERE CHIAVE=" & ChiaveImballo
            Dim DBCommand As OdbcCommand
            If (DBdataTran Is Nothing) Then DBCommand = New OdbcCommand(Sql, DBdata) Else DBCommand = New OdbcCommand(Sql, DBdata, DBdataTran)
            Dim DBRecord As New OdbcDataAdapter(DBCommand)
            Dim DBTable As New DataTable
            DBRecord.Fill(DBTable)

            Dim ObjFields As IEnumerator
            ObjFields = DBTable.Rows.GetEnumerator
            ' If no row has this key, the empty structure created above is returned. If several
            ' matched, the last one would be kept.
            While ObjFields.MoveNext
                Riga = RiempiStrutturaImballoRigaDDTInTransito(ObjFields)
            End While

            Return Riga
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Ricalcola il gruppo imballi per una riga indicata
    ''' </summary>
    ''' <param name="ChiaveRigaDDT">Riga da ricalcolare</param>
    ''' <returns>True se la riga è stata ricalcolata</returns>
    ''' <remarks></remarks>
    Public Overloads Function RicalcolaGruppoImballiRigaDDTInTransito(ByVal ChiaveRigaDDT As Integer, ByVal AggiornaRigaInTransito As Boolean) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBTran = DBData.BeginTransaction

            ' The inner overload reports failure by returning False. Throwing here sends that case
            ' to the Catch, which rolls back.
            If (Not Me.RicalcolaGruppoImballiRigaDDTInTransito(DBData, DBTran, ChiaveRigaDDT, AggiornaRigaInTransito)) Then Throw New Exception("er_RicalcolaGruppoImballiRigaDDTInTransito")

            DBTran.Commit()
            DBData.Close()

            Return True
        Catch ex As Exception
            ' Any failure rolls back everything done on this transaction, including group and
            ' component rows already inserted.
            If (DBTran IsNot Nothing) Then DBTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If (DBData.State) Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Ricalcola il gruppo imballi per una riga indicata
    ''' </summary>
    ''' <param name="DBdata"></param>
    ''' <param name="DBdataTran"></param>
    ''' <param name="ChiaveRigaDDT">Riga da ricalcolare</param>
    ''' <returns>True se la riga è stata ricalcolata</returns>
    ''' <remarks></remarks>
    Public Overloads Function RicalcolaGruppoImballiRigaDDTInTransito(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, _
                                                                      ByVal ChiaveRigaDDT As Integer, Optional ByVal AggiornaRigaInTransito As Boolean = True) As Boolean
        Try
            Dim FunzioniPR As New FunzioniProdotti(Login)
            Dim FunzioniAN As New FunzioniAnagrafiche(Login)

            'Carico la riga in transito
            Dim Riga As RigaDDTInTransito = RecuperaRigaDDTVendita_InTransito(DBdata, DBdataTran, ChiaveRigaDDT, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
            ' A key of zero or less means the line in transit was not found, so there is nothing
            ' to recalculate.
            If (Riga.Chiave <= 0) Then Throw New Exception("er_RecuperaRigaDDTVendita_InTransito")

            ' The whole line quantity is assigned to the group, and the package count is derived
            ' from it by the group capacity.
            Dim TotaleQuantitaBase As Decimal = Riga.Quantita
            Dim ImballoAssegnato As Boolean = False

            Dim ListaImballiProdotto As ArrayList = FunzioniPR.RecuperaImballiProdotto(DBdata, DBdataTran, Riga.Prodotto, Riga.CodiceIntestatario, False)
            ' Only the first product packaging with a usable mode (0, sales/production, or all)
            ' and a non-blank group code is applied. The rest are ignored. If none qualifies,
            ' nothing is inserted and the method still returns True.
            For Each ImballoProdotto As FunzioniProdotti.ImballoProdotto In ListaImballiProdotto
                If (ImballoProdotto.ModalitaUtilizzo = 0 OrElse _
                    ImballoProdotto.ModalitaUtilizzo = FunzioniProdotti.ModalitaUtilizzoImballo.PerVenditaProduz OrElse _
                    ImballoProdotto.ModalitaUtilizzo = FunzioniProdotti.ModalitaUtilizzoImballo.PerAll) Then
                    If ((ImballoProdotto.GruppoImballo & "").Trim <> "") Then
                        ' A forced quantity of 0 lets the package count come from the capacity.
                        ' Passing False leaves the line's packages to the update below.
                        If (Not Me.InserisciGruppoImballiRigaDDTInTransito(DBdata, DBdataTran, Riga.Chiave, ImballoProdotto.GruppoImballo, TotaleQuantitaBase, 0, False)) Then Throw New Exception("er_InserisciGruppoImballiRigaDDTInTransito")
                        ImballoAssegnato = True
                        Exit For
                    End If
                End If
            Next

            If (AggiornaRigaInTransito) Then
                If (Not Me.AggiornaColliRigaDDTVenditaInTransito(DBdata, DBdataTran, ChiaveRigaDDT)) Then Throw New Exception("er_AggiornaColliRigaDDTVenditaInTransito")
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Inserisce uno specifico gruppo imballi ad una riga DDT
    ''' Se il gruppo ha dei componenti il sistema li inserisce a loro volta
    ''' </summary>
    ''' <param name="ChiaveRigaDDT">Chiave della riga DDT</param>
    ''' <param name="CodiceGruppoImballi">Codice del gruppo da inserire</param>
    ''' <param name="QuantitaAssegnata">Quantita assegnata sul gruppo selezionato</param>
    ''' <param name="ForzaQuantitaGruppoImballi">Forza la quantità del gruppo da impegnare</param>
    ''' <returns>True se viene eseguito, False altrimenti</returns>
    ''' <remarks></remarks>
    Public Overloads Function InserisciGruppoImballiRigaDDTInTransito(ByVal ChiaveRigaDDT As Integer, ByVal CodiceGruppoImballi As String, _
                                                            ByVal QuantitaAssegnata As Decimal, _
                                                            ByVal ForzaQuantitaGruppoImballi As Decimal, _
                                                            ByVal AggiornaRigaInTransito As Boolean) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBTran = DBData.BeginTransaction

            If (Not Me.InserisciGruppoImballiRigaDDTInTransito(DBData, DBTran, ChiaveRigaDDT, CodiceGruppoImballi, QuantitaAssegnata, ForzaQuantitaGruppoImballi, AggiornaRigaInTransito)) Then Throw New Exception("er_InserisciGruppoImballiRigaDDTInTransito")

            DBTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            If (DBTran IsNot Nothing) Then DBTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If (DBData.State) Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Inserisce uno specifico gruppo imballi ad una riga DDT
    ''' </summary>
    ''' <param name="DBdata"></param>
    ''' <param name="DBdataTran"></param>
    ''' <param name="ChiaveRigaDDT">Chiave della riga DDT</param>
    ''' <param name="CodiceGruppoImballi">Codice del gruppo da inserire</param>
    ''' <param name="QuantitaAssegnata">Quantita assegnata sul gruppo selezionato</param>
    ''' <returns>True se viene eseguito, False altrimenti</returns>
    ''' <remarks></remarks>
    Public Overloads Function InserisciGruppoImballiRigaDDTInTransito(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, _
                                                                      ByVal ChiaveRigaDDT As Integer, ByVal CodiceGruppoImballi As String, _
                                                                      ByVal QuantitaAssegnata As Decimal, _
                                                                      ByVal ForzaQuantitaGruppoImballi As Decimal, _
                                                                      ByVal AggiornaRigaInTransito As Boolean) As Boolean
        Try
            Dim FunzioniAN As New FunzioniAnagrafiche(Login)
            Dim FunzioniPR As New FunzioniProdotti(Login)

            'Recupero il magazzino principale per inserire le righe se da componenti
            Dim MagazzinoPadre As String = ""
            ' A non-blank MAGAZZINOPRINCIPALE company parameter is required before anything is
            ' inserted, even when the group turns out to have no components.
            If (Login.ParametriAziendali.ContainsKey("MAGAZZINOPRINCIPALE") AndAlso (Login.ParametriAziendali("MAGAZZINOPRINCIPALE") & "").trim <> "") Then
                MagazzinoPadre = Login.ParametriAziendali("MAGAZZINOPRINCIPALE")
            Else
                Throw New Exception("er_MAGAZZINOPRINCIPALE")
            End If

            ' CHIAVEIMBALLO is shared by the group row and all its component rows, which is how
            ' they are recognised as one group. It is MAX+1 over the whole table, read FOR UPDATE
            ' inside the caller's transaction (a group inserted at the same time waits for this
            ' one and takes the next key), and stays 1 when the table is empty.
            Dim ChiaveImballoRigaDDT As Integer = 1
            Dim Sql As String = "SELECT MAX(CHIAVEIMBALLO) FROM dt_ddtven_tran_imb FOR UPDATE"
            Dim DBCommand As New OdbcCommand(Sql, DBdata, DBdataTran)
            ' On an empty table MAX returns DBNull, and appending "" turns it into an empty
            ' string, so the key stays at 1 instead of failing in Integer.Parse.
            Dim Risultato As String = DBCommand.ExecuteScalar & ""
            If (Risultato.Trim <> "") Then ChiaveImballoRigaDDT = Integer.Parse(Risultato) + 1

            'inserisco la testata
            'calcolo il numero di componenti
            Dim Imballo As FunzioniAnagrafiche.GruppoImballi = FunzioniAN.RecuperaGruppoImballi(DBdata, DBdataTran, CodiceGruppoImballi)
            If ((Imballo.Codice & "").Trim = "") Then Throw New Exception("er_RecuperaGruppoImballi")
            Dim QuantitaImballi As Decimal
            ' Number of packages is the assigned quantity divided by the group capacity, rounded
            ' up: 25 units in groups of 10 gives 3 packages. A zero capacity makes the Decimal
            ' division throw, so the method returns False and the caller's transaction rolls back.
            QuantitaImballi = System.Math.Ceiling(QuantitaAssegnata / Imballo.Capacita)
            ' A forced quantity greater than zero replaces the computed package count. Zero or a
            ' negative value keeps the computed one.
            If (ForzaQuantitaGruppoImballi > 0) Then QuantitaImballi = ForzaQuantitaGruppoImballi

            ' The group row is inserted first, with no component, warehouse or UM, NonGestito
            ' modes and a rounding multiple of 0. The component rows that follow reuse its
            ' CHIAVEIMBALLO.
            Dim Ok As Integer = Me.InserisciImballoRigaDDTInTransito_Dati(DBdata, DBdataTran, ChiaveRigaDDT, ChiaveImballoRigaDDT, Imballo.Codice, "", "", "", _
                                                                          QuantitaImballi, Imballo.Capacita, QuantitaAssegnata, FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi.NonGestito, _
                                                                          0, FunzioniAnagrafiche.TipoComponenteGruppoImballi.NonGestito)
            ' The returned CHIAVE is -1 when the insert fails, and that stops the method before
            ' any component is added.
            If (Ok <= 0) Then Throw New Exception("er_InserisciImballoRigaDDTInTransito_Dati")

            Dim ListaComponenti As ArrayList = FunzioniAN.RecuperaListaComponentiGruppoImballi(DBdata, DBdataTran, Imballo.Codice)
            For Each Componente As FunzioniAnagrafiche.ComponenteGruppoImballi In ListaComponenti
                Dim ProdottoComponente As FunzioniProdotti.Prodotto = FunzioniPR.PrelevaProdotto(DBdata, DBdataTran, Componente.Componente, False, False)
                ' A component whose product cannot be loaded aborts the whole group insert, so the
                ' group row inserted above is discarded by the caller's rollback.
                If ((ProdottoComponente.Codice & "").Trim = "") Then Throw New Exception("er_ProdottoComponente")

                'Stabilisco il magazzino da usare per il singolo componente
                Dim MagazzinoComponente As String = MagazzinoPadre
                ' A component's own default pick warehouse takes precedence over the main
                ' warehouse.
                If ((ProdottoComponente.MagazzinoPrelievoDefault & "").Trim <> "") Then MagazzinoComponente = ProdottoComponente.MagazzinoPrelievoDefault

                'Calcolo la quantita del singolo componente
                Dim QuantitaComponente As Decimal
                ' Component quantity starts as the assigned quantity divided by the component
                ' capacity and may be fractional. With a rounding multiple greater than zero it is
                ' rounded up to that multiple. For example, 25 / 4 = 6.25 with a multiple of 5
                ' gives 10, while an exact 10 stays 10. With a multiple of 0 the value 6.25 is
                ' kept.
                QuantitaComponente = QuantitaAssegnata / Componente.CapacitaComponente
                If (Componente.MultiploArrotondamento > 0) Then
                    If (QuantitaComponente Mod Componente.MultiploArrotondamento > 0) Then
                        QuantitaComponente = Math.Truncate(QuantitaComponente / Componente.MultiploArrotondamento) * Componente.MultiploArrotondamento + Componente.MultiploArrotondamento
                    Else
                        QuantitaComponente = Math.Truncate(QuantitaComponente / Componente.MultiploArrotondamento) * Componente.MultiploArrotondamento
                    End If
                End If
                ' When the package count is forced, an external component whose capacity equals
                ' the group capacity takes the forced package count instead of the rounded value,
                ' so the outer component matches the number of packages.
                If (ForzaQuantitaGruppoImballi > 0 AndAlso Imballo.Capacita = Componente.CapacitaComponente AndAlso Componente.TipoComponente = FunzioniAnagrafiche.TipoComponenteGruppoImballi.Esterno) Then QuantitaComponente = QuantitaImballi

                ' Component rows carry the component's own group code and quantities but the same
                ' CHIAVEIMBALLO and assigned quantity as the group row.
                Ok = Me.InserisciImballoRigaDDTInTransito_Dati(DBdata, DBdataTran, ChiaveRigaDDT, ChiaveImballoRigaDDT, Componente.CodiceGruppoImballi, Componente.Componente, MagazzinoComponente, ProdottoComponente.UnitaMisura, _
                                                       QuantitaComponente, Componente.CapacitaComponente, QuantitaAssegnata, Componente.ScaricoComponente, _
                                                       Componente.MultiploArrotondamento, Componente.TipoComponente)
                If (Ok <= 0) Then Throw New Exception("er_InserisciImballoRigaAllestimento_Dati")
            Next

            If (AggiornaRigaInTransito) Then
                If (Not Me.AggiornaColliRigaDDTVenditaInTransito(DBdata, DBdataTran, ChiaveRigaDDT)) Then Throw New Exception("er_AggiornaColliRigaDDTVenditaInTransito")
            End If

            ' Every failed insert has already thrown, so Ok here is the last inserted CHIAVE and
            ' the result is True.
            Return (Ok <> 0)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Inserisce uno specifico imballo per una riga nella tabella imballi DDT in transito
    ''' </summary>
    ''' <param name="ChiaveRigaDDT">Chiave della riga DDT</param>
    ''' <param name="CodiceGruppoImballi">Codice del gruppo imballi collegato</param>
    ''' <param name="CodiceComponente">Codice del componente collegato</param>
    ''' <param name="Magazzino">Magazzino su cui scaricare</param>
    ''' <param name="UM">UM di riferimento</param>
    ''' <param name="QuantitaImballi">Quantità di imballi utilizzato (indica anche il numero di componenti)</param>
    ''' <param name="CapacitaImballo">Espressione di quanto move ogni singolo componente</param>
    ''' <param name="QuantitaAssegnata">Quantita assegnata sull'unità di misura base</param>
    ''' <param name="ScaricoComponente">Modalità di scarico del componente</param>
    ''' <returns>La chiave dell'imballo, -1 se il comando non è andato a buon fine</returns>
    ''' <remarks></remarks>
    Private Function InserisciImballoRigaDDTInTransito_Dati(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, _
                                                            ByVal ChiaveRigaDDT As Integer, ByVal ChiaveImballo As Integer, ByVal CodiceGruppoImballi As String, _
                                                            ByVal CodiceComponente As String, ByVal Magazzino As String, ByVal UM As String, ByVal QuantitaImballi As Decimal, _
                                                            ByVal CapacitaImballo As Decimal, ByVal QuantitaAssegnata As Decimal, _
                                                            ByVal ScaricoComponente As FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi, _
                                                            ByVal MultiploArrotondamento As Integer, _
                                                            ByVal TipoComponente As FunzioniAnagrafiche.TipoComponenteGruppoImballi) As Integer
        Try
            'Leggo la chiave della riga
            Dim Sql As String = "SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_ddtven_tran_imb FOR UPDATE"
            Dim DBCommand As New OdbcCommand(Sql, DBdata, DBdataTran)
            Dim NewChiave As Integer = DBCommand.ExecuteScalar

            'Inserisco i dati nelle tabelle
            Sql = "INSERT INTO dt_ddtven_tran_imb (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,"
            Sql &= "CHIAVE,CHIAVERIGADDT,CHIAVEIMBALLO,CODICEGRUPPOIMBALLI,CODICECOMPONENTE,MAGAZZINO,UM,"
            Sql &= "QUANTITAIMBALLI,CAPACITAIMBALLO,QUANTITAASSEGNATA,SCARICOCOMPONENTE,MULTIPLOARROTONDAMENTO,TIPOCOMPONENTE)"
            ' ODBC parameters are positional. The AddWithValue calls below must follow the order
            ' of the ? markers (user, program, company, group, component, warehouse, UM). Their
            ' names are not used for binding.
            Sql &= " VALUES(0,'','',CURRENT_TIMESTAMP,?,?,?,'',"
            Sql &= NewChiave & ","                                 'CHIAVE
            Sql &= ChiaveRigaDDT & ","                             'CHIAVERIGADDT
            Sql &= ChiaveImballo & ","                             'CHIAVEIMBALLO
            Sql &= "?,"                                            'CODICEGRUPPOIMBALLI
            Sql &= "?,"                                            'CODICECOMPONENTE
            Sql &= "?,"                                            'MAGAZZINO
            Sql &= "?,"                                            'UM
            ' Decimal.ToString follows the current culture, which writes a comma under an Italian
            ' locale. The comma is replaced with a dot so the literal is a valid SQL number.
            ' Values are rounded to 6 decimals first.
            Sql &= Math.Round(QuantitaImballi, 6).ToString.Replace(",", ".") & ","         'QUANTITAIMBALLI
            Sql &= Math.Round(CapacitaImballo, 6).ToString.Replace(",", ".") & ","         'CAPACITAIMBALLO
            Sql &= Math.Round(QuantitaAssegnata, 6).ToString.Replace(",", ".") & ","       'QUANTITAASSEGNATA
            ' These letters must match the ones decoded in
            ' RiempiStrutturaImballoRigaDDTInTransito, so a row written here reads back as the
            ' same enum value.
            Select Case ScaricoComponente
                Case FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi.NonGestito
                    Sql &= "'N',"
                Case FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi.Versamento
                    Sql &= "'V',"
                Case FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi.Spedizione
                    Sql &= "'S',"
            End Select
            Sql &= MultiploArrotondamento & ","                    'MULTIPLOARROTONDAMENTO
            Select Case TipoComponente
                Case FunzioniAnagrafiche.TipoComponenteGruppoImballi.NonGestito
                    Sql &= "'N'"                                   'TIPOCOMPONENTE
                Case FunzioniAnagrafiche.TipoComponenteGruppoImballi.Esterno
                    Sql &= "'E'"                                   'TIPOCOMPONENTE
                Case FunzioniAnagrafiche.TipoComponenteGruppoImballi.Interno
                    Sql &= "'I'"                                   'TIPOCOMPONENTE
            End Select
            Sql &= ")"

            DBCommand = New OdbcCommand(Sql, DBdata, DBdataTran)
            DBCommand.Parameters.AddWithValue("PWUTENTE", Login.Utente & "")
            DBCommand.Parameters.AddWithValue("PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            DBCommand.Parameters.AddWithValue("DITTA", Login.Azienda & "")
            DBCommand.Parameters.AddWithValue("CODICEGRUPPOIMBALLI", CodiceGruppoImballi & "")
            DBCommand.Parameters.AddWithValue("CODICECOMPONENTE", CodiceComponente & "")
            DBCommand.Parameters.AddWithValue("MAGAZZINO", Magazzino & "")
            DBCommand.Parameters.AddWithValue("UM", UM & "")
            ' Exactly one row must be written. Any other count is treated as failure and gives -1.
            If (DBCommand.ExecuteNonQuery <> 1) Then Throw New Exception("er_InserisciImballoRigaDDT_Dati")

            Return NewChiave
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Modifica la quantità di imballi per un singolo imballo
    ''' </summary>
    ''' <param name="ChiaveImballo">Chiave dell'imballo da modificare</param>
    ''' <param name="QuantitaImballi">Quantità di imballi da impegnare</param>
    ''' <param name="QuantitaAssegnata">Quantita assegnata sull'unità di misura base</param>
    ''' <returns>True se la funzione è andata a buon fine</returns>
    ''' <remarks></remarks>
    Public Function ModificaImballoRigaDDTInTransito(ByVal ChiaveImballo As Integer, ByVal QuantitaImballi As Decimal, _
                                                     ByVal QuantitaAssegnata As Decimal, ByVal AggiornaRigaInTransito As Boolean) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBTran = DBData.BeginTransaction

            ' Runs the change and, if requested, the package update in one transaction, committed
            ' only when the inner overload succeeds.
            If (Not Me.ModificaImballoRigaDDTInTransito(DBData, DBTran, ChiaveImballo, QuantitaImballi, QuantitaAssegnata, AggiornaRigaInTransito)) Then Throw New Exception("er_ModificaImballoRigaDDTInTransito")

            DBTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            If (DBTran IsNot Nothing) Then DBTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If (DBData.State) Then
                DBData.Close()
            End If
        End Try
    End Function

#End Region

End Class
