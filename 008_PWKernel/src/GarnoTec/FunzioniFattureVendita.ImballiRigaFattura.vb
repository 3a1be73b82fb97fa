' Reads and writes the packaging rows stored in dt_fatven_rows_imb for sales-invoice lines, where
' each package group is one parent row plus one row per component, all sharing a CHIAVEIMBALLO.
' Each public operation has an overload that opens its own connection from Login.DBAziendaString
' and delegates to an overload that takes a caller's connection and optional transaction. Reads
' map each DataTable row to an ImballoRigaFattura through RiempiStrutturaImballoRigaFattura.
' Writes use two connections: one holding the transaction for inserts and updates, and one outside
' it for reading master data. Failures are logged and reported as Nothing, False or -1 rather than
' thrown.
Imports PWKernel
Imports System.Data.Odbc

Namespace Global.PWKernel
Partial Public Class FunzioniFattureVendita


    ''' <summary>
    ''' Riempie struttura di un imballo riga fattura, traducendo le relative chiavi in descrizioni, se richiesto
    ''' </summary>
    ''' <param name="RigheDati">Dati dell'imballo riga fatture</param>
    Private Function RiempiStrutturaImballoRigaFattura(ByVal RigheDati As System.Collections.IEnumerator) As ImballoRigaFattura

        ' Expects the enumerator to be positioned on a DataRow by a prior MoveNext, since Current
        ' is indexed by column name. Any exception during the mapping is logged and Nothing is
        ' returned, so the lists built by callers can contain Nothing entries.
        Try
            Dim Ris As New ImballoRigaFattura
            Ris.Chiave = RigheDati.Current("CHIAVE")
            Ris.ChiaveRigaFattura = RigheDati.Current("CHIAVERIGAFATTURA")
            Ris.ChiaveFattura = RigheDati.Current("CHIAVEFATTURA")
            Ris.ChiaveImballo = RigheDati.Current("CHIAVEIMBALLO")
            Ris.CodiceGruppoImballi = RigheDati.Current("CODICEGRUPPOIMBALLI")
            Ris.CodiceComponente = RigheDati.Current("CODICECOMPONENTE")
            Ris.Magazzino = RigheDati.Current("MAGAZZINO")
            Ris.UM = RigheDati.Current("UM")
            Ris.CapacitaImballo = RigheDati.Current("CAPACITAIMBALLO")
            Ris.QuantitaImballi = RigheDati.Current("QUANTITAIMBALLI")
            Ris.QuantitaAssegnata = RigheDati.Current("QUANTITAASSEGNATA")

            ' Concatenating with "" gives Trim a string to work on; "V", "S" and "N" are the only
            ' stored codes recognised, and any other value, blank included, falls back to
            ' NonGestito.
            Select Case (RigheDati.Current("SCARICOCOMPONENTE") & "").trim
                Case "V"
                    Ris.ScaricoComponente = FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi.Versamento
                Case "S"
                    Ris.ScaricoComponente = FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi.Spedizione
                Case "N"
                    Ris.ScaricoComponente = FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi.NonGestito
                Case Else
                    Ris.ScaricoComponente = FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi.NonGestito
            End Select

            Ris.MultiploArrotondamento = RigheDati.Current("MULTIPLOARROTONDAMENTO")

            ' Same decoding pattern as the unload mode: "E" external, "I" internal, anything else
            ' including blank becomes NonGestito.
            Select Case (RigheDati.Current("TIPOCOMPONENTE") & "").trim
                Case "E"
                    Ris.TipoComponente = FunzioniAnagrafiche.TipoComponenteGruppoImballi.Esterno
                Case "I"
                    Ris.TipoComponente = FunzioniAnagrafiche.TipoComponenteGruppoImballi.Interno
                Case "N"
                    Ris.TipoComponente = FunzioniAnagrafiche.TipoComponenteGruppoImballi.NonGestito
                Case Else
                    Ris.TipoComponente = FunzioniAnagrafiche.TipoComponenteGruppoImballi.NonGestito
            End Select

            Ris.ChiaveMovimentoCollegato = RigheDati.Current("CHIAVEMOVIMENTOCOLLEGATO")

            Return Ris
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Restituisce gli imballi utilizzati dalla riga fattura
    ''' </summary>
    Public Function RecuperaImballiRigaFattura(ByVal ChiaveRiga As Integer) As System.Collections.ArrayList
        ' The connection is owned here: opened, passed to the transactionless overload, and closed
        ' both on success and in Finally, so it is never left open even when the query fails.
        Dim DBDataobj As New OdbcConnection
        Try
            DBDataobj.ConnectionString = Login.DBAziendaString
            DBDataobj.Open()
            ' Nothing on failure from the inner call is passed through unchanged, while an empty
            ' list means the line has no packaging rows; callers need to tell the two apart.
            Dim Ris As System.Collections.ArrayList = RecuperaImballiRigaFattura(DBDataobj, Nothing, ChiaveRiga)
            DBDataobj.Close()
            Return Ris
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBDataobj.State <> ConnectionState.Closed Then DBDataobj.Close()
        End Try
    End Function

    ''' <summary>
    ''' Uses a caller-owned connection that must already be open; it is neither opened nor closed
    ''' here.
    ''' </summary>
    Public Function RecuperaImballiRigaFattura(ByRef DBdata As OdbcConnection, ByVal ChiaveRiga As Integer) As System.Collections.ArrayList

        Try
            Return RecuperaImballiRigaFattura(DBdata, Nothing, ChiaveRiga)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Core query for the rows of one invoice line. When a transaction is supplied the command is
    ''' enlisted in it, which ADO.NET requires for commands run on a connection that has a pending
    ''' local transaction, and which also lets the query see uncommitted inserts made in that
    ''' transaction.
    ''' </summary>
    Public Function RecuperaImballiRigaFattura(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRiga As Integer) As System.Collections.ArrayList

        Try
            Dim Ris As New System.Collections.ArrayList

            ' ChiaveRiga is an Integer, so concatenating it into the SQL text can only produce a
            ' number.
            Dim SQL As String = "SELECT * FROM dt_fatven_rows_imb WHERE CHIAVERIGAFATTURA=" & ChiaveRiga

            ' Sorting by CHIAVEIMBALLO then CHIAVE keeps each package group's rows together and in
            ' key order.
            SQL += " ORDER BY CHIAVEIMBALLO,CHIAVE"

            Dim DBCom As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                DBCom = New OdbcCommand(SQL, DBdata)
            Else
                DBCom = New OdbcCommand(SQL, DBdata, DBdataTran)
            End If
            Dim odbcAdapt As New OdbcDataAdapter(DBCom)
            Dim DSTmp As New DataTable
            odbcAdapt.Fill(DSTmp)
            ' Each row is converted in turn; a row whose mapping fails adds a Nothing element
            ' instead of aborting the whole list.
            Dim RigheDati As IEnumerator = DSTmp.Rows.GetEnumerator
            While RigheDati.MoveNext
                Ris.Add(RiempiStrutturaImballoRigaFattura(RigheDati))
            End While

            Return Ris
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function RecuperaComponenteImballoRigaFattura(ByVal ChiaveComponenteImballo As Integer) As ImballoRigaFattura
        ' Same ownership pattern as the line-level read: a private connection closed on every
        ' path.
        Dim DBDataobj As New OdbcConnection

        Try
            DBDataobj.ConnectionString = Login.DBAziendaString
            DBDataobj.Open()
            Dim Ris As ImballoRigaFattura = RecuperaComponenteImballoRigaFattura(DBDataobj, Nothing, ChiaveComponenteImballo)
            DBDataobj.Close()
            Return Ris
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBDataobj.State <> ConnectionState.Closed Then DBDataobj.Close()
        End Try
    End Function

    ''' <summary>
    ''' Caller-owned, already-open connection without a transaction.
    ''' </summary>
    Public Function RecuperaComponenteImballoRigaFattura(ByRef DBdata As OdbcConnection, ByVal ChiaveComponenteImballo As Integer) As ImballoRigaFattura

        Try
            Return RecuperaComponenteImballoRigaFattura(DBdata, Nothing, ChiaveComponenteImballo)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Looks up one packaging row by its own CHIAVE. If no row matches, the freshly constructed
    ''' empty ImballoRigaFattura is returned, not Nothing; Nothing is returned only when an
    ''' exception occurs or the row mapping fails.
    ''' </summary>
    Public Function RecuperaComponenteImballoRigaFattura(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveComponenteImballo As Integer) As ImballoRigaFattura

        Try
            Dim Ris As New ImballoRigaFattura

            Dim SQL As String = "SELECT * FROM dt_fatven_rows_imb WHERE CHIAVE=" & ChiaveComponenteImballo

            Dim DBCom As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                DBCom = New OdbcCommand(SQL, DBdata)
            Else
                DBCom = New OdbcCommand(SQL, DBdata, DBdataTran)
            End If
            Dim odbcAdapt As New OdbcDataAdapter(DBCom)
            Dim DSTmp As New DataTable
            odbcAdapt.Fill(DSTmp)
            Dim RigheDati As IEnumerator = DSTmp.Rows.GetEnumerator
            ' If more than one row matched, each iteration overwrites Ris, so the last row read is
            ' the one returned.
            While RigheDati.MoveNext
                Ris = RiempiStrutturaImballoRigaFattura(RigheDati)
            End While

            Return Ris
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Restituisce la lista di tutti i componenti dell'imballo.
    ''' </summary>
    ''' <param name="ChiaveImballo">chiave dell'imballo</param>
    Public Function RecuperaListaComponentiImballoRigaFattura(ByVal ChiaveImballo As Integer) As System.Collections.ArrayList
        ' Opens and closes its own connection around the transactionless overload.
        Dim DBDataobj As New OdbcConnection
        Try
            DBDataobj.ConnectionString = Login.DBAziendaString
            DBDataobj.Open()
            Dim Ris As System.Collections.ArrayList = RecuperaListaComponentiImballoRigaFattura(DBDataobj, Nothing, ChiaveImballo)
            DBDataobj.Close()
            Return Ris
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBDataobj.State <> ConnectionState.Closed Then DBDataobj.Close()
        End Try
    End Function
    ''' <summary>
    ''' Caller-owned, already-open connection without a transaction.
    ''' </summary>
    Public Function RecuperaListaComponentiImballoRigaFattura(ByRef DBdata As OdbcConnection, ByVal ChiaveImballo As Integer) As System.Collections.ArrayList

        Try
            Return RecuperaListaComponentiImballoRigaFattura(DBdata, Nothing, ChiaveImballo)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns every row sharing one CHIAVEIMBALLO, that is the group's parent row together with
    ''' its component rows, in CHIAVE order.
    ''' </summary>
    Public Function RecuperaListaComponentiImballoRigaFattura(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveImballo As Integer) As System.Collections.ArrayList

        Try
            Dim Ris As New System.Collections.ArrayList

            Dim SQL As String = "SELECT * FROM dt_fatven_rows_imb WHERE CHIAVEIMBALLO=" & ChiaveImballo

            SQL += " ORDER BY CHIAVEIMBALLO,CHIAVE"

            Dim DBCom As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                DBCom = New OdbcCommand(SQL, DBdata)
            Else
                DBCom = New OdbcCommand(SQL, DBdata, DBdataTran)
            End If
            Dim odbcAdapt As New OdbcDataAdapter(DBCom)
            Dim DSTmp As New DataTable
            odbcAdapt.Fill(DSTmp)
            Dim RigheDati As IEnumerator = DSTmp.Rows.GetEnumerator
            While RigheDati.MoveNext
                Ris.Add(RiempiStrutturaImballoRigaFattura(RigheDati))
            End While

            Return Ris
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Ricalcola il gruppo imballi di default sulla riga fattura.
    ''' </summary>
    ''' <param name="ChiaveRigaFattura">Riga della fattura su cui inserire il gruppo imballi</param>
    ''' <param name="AggiornaRigaFattura">Se true aggiorna la quantita imballate sulla riga fattura</param>
    Public Function RicalcolaGruppoImballiRigaFattura(ByVal ChiaveRigaFattura As Integer, ByVal AggiornaRigaFattura As Boolean, ByVal AggiornaFattura As Boolean) As Boolean
        ' DBdataobj carries the transaction for every write, while DBdataRead is a second,
        ' independent connection used only for master-data lookups outside that transaction.
        Dim DBdataobj As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Dim DBdataRead As New OdbcConnection
        Try
            DBdataobj.ConnectionString = Login.DBAziendaString
            DBdataobj.Open()
            DBdataTran = DBdataobj.BeginTransaction()

            DBdataRead.ConnectionString = Login.DBAziendaString
            DBdataRead.Open()

            ' A False from the inner overload is turned into an exception so that the Catch block
            ' rolls back everything written so far; the commit is reached only on full success.
            If Not RicalcolaGruppoImballiRigaFattura(DBdataRead, DBdataobj, DBdataTran, ChiaveRigaFattura, AggiornaRigaFattura, AggiornaFattura) Then Throw New Exception("er_RicalcolaGruppoImballiRigaFattura")

            DBdataTran.Commit()
            DBdataobj.Close()
            DBdataRead.Close()
            Return True
        Catch ex As Exception
            ' DBdataTran stays Nothing if opening the connection or starting the transaction
            ' failed, in which case there is nothing to roll back.
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdataobj.State <> ConnectionState.Closed Then DBdataobj.Close()
            If DBdataRead.State <> ConnectionState.Closed Then DBdataRead.Close()
        End Try
    End Function

    ''' <summary>
    ''' Ricalcola il gruppo imballi di default sulla riga fattura.
    ''' </summary>
    ''' <param name="ChiaveRigaFattura">Riga della fattura su cui inserire il gruppo imballi</param>
    ''' <param name="AggiornaRigaFattura">Se true aggiorna la quantita imballate sulla riga fattura</param>
    Public Function RicalcolaGruppoImballiRigaFattura(ByRef dbDataRead As OdbcConnection, ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRigaFattura As Integer, ByVal AggiornaRigaFattura As Boolean, ByVal AggiornaFattura As Boolean) As Boolean

        ' Picks a default package group for an invoice line from the product's packaging settings
        ' and inserts it for the line's whole quantity. This overload neither commits nor rolls
        ' back; a caller passing its own transaction must undo it when False is returned.
        Try
            Dim MyAnagrafica As New FunzioniProdotti(Login)
            ' The line is read through the transactional connection so that uncommitted changes in
            ' the same transaction are visible; a Chiave of zero or less is treated as line not
            ' found.
            Dim RigaFatt As RigaFattura = RecuperaRigaFatturaVendita(DBdata, DBdataTran, ChiaveRigaFattura, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
            If RigaFatt.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaFatturaVendita")

            Dim QuantitaResidua As Decimal = RigaFatt.Quantita
            Dim InserioGruppoDefault As Boolean = False
            ' The product's packaging list is read through the separate read connection, keyed by
            ' product and invoice holder code.
            Dim ListaImballiProdotto As System.Collections.ArrayList = MyAnagrafica.RecuperaImballiProdotto(dbDataRead, RigaFatt.Prodotto, RigaFatt.CodiceIntestatario, False)
            For Each r As FunzioniProdotti.ImballoProdotto In ListaImballiProdotto
                ' Only the first entry whose usage mode is for sale, for sale and production, or
                ' for all, and which names a non-blank group, is used; Exit For stops after it. If
                ' no entry qualifies, nothing is inserted and True is still returned.
                If (r.ModalitaUtilizzo = FunzioniProdotti.ModalitaUtilizzoImballo.PerVendita OrElse r.ModalitaUtilizzo = FunzioniProdotti.ModalitaUtilizzoImballo.PerVenditaProduz OrElse r.ModalitaUtilizzo = FunzioniProdotti.ModalitaUtilizzoImballo.PerAll) AndAlso (r.GruppoImballo & "").Trim <> "" Then
                    ' The forced quantity is 0, so the number of packages is derived from the line
                    ' quantity and the group capacity.
                    If Not InserisciGruppoImballiRigaFattura(dbDataRead, DBdata, DBdataTran, ChiaveRigaFattura, RigaFatt.ChiaveFattura, r.GruppoImballo, QuantitaResidua, 0, RigaFatt.NumeroFattura, RigaFatt.DataFattura, RigaFatt.CodiceIntestatario, AggiornaRigaFattura, AggiornaFattura) Then Throw New Exception("er_InserisciGruppoImballiRigaFattura")
                    InserioGruppoDefault = True
                    Exit For
                End If
            Next

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Inserisce i gruppi imballo per una quantita delle fatture di vendita viene inserito
    ''' </summary>
    ''' <param name="ChiaveRigaFattura">Riga della fattura su cui inserire il gruppo imballi</param>
    ''' <param name="ChiaveFattura">Chiave della fattura</param>
    ''' <param name="CodiceGruppoImballi">Codice del gruppo imballi da inserire</param>
    ''' <param name="QuantitaAssegnata">Quantita da imballare</param>
    ''' <param name="ForzaQuantitaGruppoImballi">Se maggiori di 0 forza la quantita degli imballi di tipo esterno. Normalmente è 0 e quindi la quantita viene ricavata automaticamente</param>
    Public Function InserisciGruppoImballiRigaFattura(ByVal ChiaveRigaFattura As Integer, ByVal ChiaveFattura As Integer, ByVal CodiceGruppoImballi As String, ByVal QuantitaAssegnata As Decimal, ByVal ForzaQuantitaGruppoImballi As Decimal, ByVal NumeroFattura As String, ByVal DataFattura As Integer, ByVal CodiceIntestatario As String, ByVal AggiornaRigaFattura As Boolean, ByVal AggiornaFattura As Boolean) As Boolean
        Dim DBdataobj As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Dim DBdataRead As New OdbcConnection
        Try
            DBdataobj.ConnectionString = Login.DBAziendaString
            DBdataobj.Open()
            DBdataTran = DBdataobj.BeginTransaction()

            DBdataRead.ConnectionString = Login.DBAziendaString
            DBdataRead.Open()

            If Not InserisciGruppoImballiRigaFattura(DBdataRead, DBdataobj, DBdataTran, ChiaveRigaFattura, ChiaveFattura, CodiceGruppoImballi, QuantitaAssegnata, ForzaQuantitaGruppoImballi, NumeroFattura, DataFattura, CodiceIntestatario, AggiornaRigaFattura, AggiornaFattura) Then Throw New Exception("er_InserisciGruppoImballiRigaFattura")

            DBdataTran.Commit()
            DBdataobj.Close()
            DBdataRead.Close()
            Return True
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdataobj.State <> ConnectionState.Closed Then DBdataobj.Close()
            If DBdataRead.State <> ConnectionState.Closed Then DBdataRead.Close()
        End Try
    End Function

    ''' <summary>
    ''' Inserisce i gruppi imballo per una quantita delle fatture di vendita viene inserito
    ''' </summary>
    ''' <param name="ChiaveRigaFattura">Riga della fattura su cui inserire il gruppo imballi</param>
    ''' <param name="ChiaveFattura">Chiave della fattura</param>
    ''' <param name="CodiceGruppoImballi">Codice del gruppo imballi da inserire</param>
    ''' <param name="QuantitaAssegnata">Quantita da imballare</param>
    ''' <param name="ForzaQuantitaGruppoImballi">Se maggiori di 0 forza la quantita degli imballi di tipo esterno. Normalmente è 0 e quindi la quantita viene ricavata automaticamente</param>
    Public Function InserisciGruppoImballiRigaFattura(ByRef dbDataRead As OdbcConnection, ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRigaFattura As Integer, ByVal ChiaveFattura As Integer, ByVal CodiceGruppoImballi As String, ByVal QuantitaAssegnata As Decimal, ByVal ForzaQuantitaGruppoImballi As Decimal, ByVal NumeroFattura As String, ByVal DataFattura As Integer, ByVal CodiceIntestatario As String, ByVal AggiornaRigaFattura As Boolean, ByVal AggiornaFattura As Boolean) As Boolean

        Try
            ' Inserts one complete package group: a parent row for the group, then one row per
            ' component of the group, all under a newly allocated CHIAVEIMBALLO, followed by
            ' optional refreshes of the line and the invoice header. Every step throws on failure,
            ' so a single failed insert makes the whole call return False.
            Dim MyAnagrafica As New FunzioniAnagrafiche(Login)
            Dim myGruppoImballi As FunzioniAnagrafiche.GruppoImballi
            Dim ChaveImballoNuovo As Integer = 1
            ' The new group key is the highest CHIAVEIMBALLO in the whole table plus one, read
            ' inside the transaction; an empty table makes MAX return NULL, the string stays blank
            ' and the key stays 1. Example: a current maximum of 41 gives 42.
            Dim SQL As String = "SELECT MAX(CHIAVEIMBALLO) FROM dt_fatven_rows_imb"
            Dim DBCom As New OdbcCommand(SQL, DBdata, DBdataTran)
            Dim StrResult As String = DBCom.ExecuteScalar & ""
            If StrResult.Trim <> "" Then ChaveImballoNuovo = Integer.Parse(StrResult) + 1

            'Recupera il codice gruppo imballi
            myGruppoImballi = MyAnagrafica.RecuperaGruppoImballi(dbDataRead, CodiceGruppoImballi)
            ' A blank Codice on the returned group is taken to mean that the code does not exist.
            If (myGruppoImballi.Codice & "").Trim = "" Then Throw New Exception("er_RecuperaGruppoImballi")
            ' Packages needed are the quantity over the group capacity rounded up: 250 over a
            ' capacity of 40 is 6.25, giving 7.
            Dim QuantitaGruppoImballi As Decimal = System.Math.Ceiling(QuantitaAssegnata / myGruppoImballi.Capacita)
            ' A positive forced quantity replaces the computed one; zero or negative keeps the
            ' computed value.
            If ForzaQuantitaGruppoImballi > 0 Then QuantitaGruppoImballi = ForzaQuantitaGruppoImballi

            'Inserisce il gruppo imballi vero e proprio, senza componente e senza scarico
            Dim IDRigaImballoParent As Integer = InserisciImballoRigaFattura(dbDataRead, DBdata, DBdataTran, ChiaveRigaFattura, ChiaveFattura, ChaveImballoNuovo, myGruppoImballi.Codice, "", QuantitaGruppoImballi, myGruppoImballi.Capacita, QuantitaAssegnata, FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi.NonGestito, 0, FunzioniAnagrafiche.TipoComponenteGruppoImballi.NonGestito, NumeroFattura, DataFattura, CodiceIntestatario, 0)
            If IDRigaImballoParent <= 0 Then Throw New Exception("er_InserisciImballoRigaFattura")

            ' Components are read through the transactional connection, not through the read
            ' connection used for the group itself.
            Dim MyComponentiGruppiImballi As System.Collections.ArrayList = MyAnagrafica.RecuperaListaComponentiGruppoImballi(DBdata, DBdataTran, myGruppoImballi.Codice)
            For Each rComponenteGruppoImballi As FunzioniAnagrafiche.ComponenteGruppoImballi In MyComponentiGruppiImballi
                ' Components are not rounded up by default: 250 over a component capacity of 40
                ' stays 6.25 unless a rounding multiple applies.
                Dim QuantitaComponenti As Decimal = QuantitaAssegnata / rComponenteGruppoImballi.CapacitaComponente

                'Arrotonda al multiplo superiore corretto
                If rComponenteGruppoImballi.MultiploArrotondamento > 0 Then
                    ' Rounds up to the next multiple only when there is a remainder. With 6.25 and
                    ' multiple 1 the remainder is 0.25, so Truncate(6.25)*1+1 gives 7; with
                    ' multiple 5 the remainder is 1.25, so Truncate(1.25)*5+5 gives 10; an exact
                    ' 10 with multiple 5 stays 10.
                    If QuantitaComponenti Mod rComponenteGruppoImballi.MultiploArrotondamento > 0 Then
                        QuantitaComponenti = System.Math.Truncate(QuantitaComponenti / rComponenteGruppoImballi.MultiploArrotondamento) * rComponenteGruppoImballi.MultiploArrotondamento + rComponenteGruppoImballi.MultiploArrotondamento
                    Else
                        QuantitaComponenti = System.Math.Truncate(QuantitaComponenti / rComponenteGruppoImballi.MultiploArrotondamento) * rComponenteGruppoImballi.MultiploArrotondamento
                    End If
                End If

                'caso anomalo (retro compatibilita). ForzaQuantitaGruppoImballi e capacita uguali, componente esterno
                If ForzaQuantitaGruppoImballi > 0 AndAlso myGruppoImballi.Capacita = rComponenteGruppoImballi.CapacitaComponente AndAlso rComponenteGruppoImballi.TipoComponente = FunzioniAnagrafiche.TipoComponenteGruppoImballi.Esterno Then
                    QuantitaComponenti = QuantitaGruppoImballi 'forzata in precedenza
                End If

                ' Every component row reuses ChaveImballoNuovo, which is what links it to the
                ' parent row inserted above, and stores the same full assigned quantity.
                Dim IDRigaImballo As Integer = InserisciImballoRigaFattura(dbDataRead, DBdata, DBdataTran, ChiaveRigaFattura, ChiaveFattura, ChaveImballoNuovo, rComponenteGruppoImballi.CodiceGruppoImballi, rComponenteGruppoImballi.Componente, QuantitaComponenti, rComponenteGruppoImballi.CapacitaComponente, QuantitaAssegnata, rComponenteGruppoImballi.ScaricoComponente, rComponenteGruppoImballi.MultiploArrotondamento, rComponenteGruppoImballi.TipoComponente, NumeroFattura, DataFattura, CodiceIntestatario, 0)
                If IDRigaImballo <= 0 Then Throw New Exception("er_InserisciImballoRigaFattura")

            Next

            ' The line's package totals are refreshed only after all rows exist, so the refresh
            ' sees the complete group within the same transaction.
            If AggiornaRigaFattura Then
                If Not AggiornaColliRigaFatturaVendita(DBdata, DBdataTran, ChiaveRigaFattura) Then Throw New Exception("er_AggiornaColliRigaFatturaVendita")
            End If
            If AggiornaFattura Then
                ' The header update runs last, after the line update, and inside the same
                ' transaction, so it is rolled back together with the inserts if anything later
                ' fails.
                If Not AggiornaTestataFatturaVendita(DBdata, DBdataTran, ChiaveFattura, True, "inseriscigruppoimballi", True, True, True, False) Then Throw New Exception("er_AggiornaTestataFatturaVendita")
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    Public Function InserisciComponenteImballoRigaFattura(ByVal ChiaveGruppoImballi As Integer, ByVal CodiceComponente As String, ByVal QuantitaComponenteImb As Decimal, ByVal ScaricoComponente As FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi, ByVal TipoComponente As FunzioniAnagrafiche.TipoComponenteGruppoImballi) As Integer
        ' Adds a single component row to an existing package group inside its own transaction,
        ' returning the new row's ID or -1.
        Dim DBdataobj As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Dim DBdataRead As New OdbcConnection
        Try
            DBdataobj.ConnectionString = Login.DBAziendaString
            DBdataobj.Open()
            DBdataTran = DBdataobj.BeginTransaction()

            DBdataRead.ConnectionString = Login.DBAziendaString
            DBdataRead.Open()

            ' A non-positive ID from the inner overload is treated as failure and triggers the
            ' rollback below.
            Dim IDNuovo As Integer = InserisciComponenteImballoRigaFattura(DBdataRead, DBdataobj, DBdataTran, ChiaveGruppoImballi, CodiceComponente, QuantitaComponenteImb, ScaricoComponente, TipoComponente)
            If IDNuovo <= 0 Then Throw New Exception("er_InserisciComponenteImballoRigaFattura")

            DBdataTran.Commit()
            DBdataobj.Close()
            DBdataRead.Close()
            Return IDNuovo
        Catch ex As Exception
            ' On any failure the transaction, if it was started, is rolled back and -1 is
            ' returned, matching the inner overload's failure convention.
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        Finally
            If DBdataobj.State <> ConnectionState.Closed Then DBdataobj.Close()
            If DBdataRead.State <> ConnectionState.Closed Then DBdataRead.Close()
        End Try
    End Function

End Class
End Namespace
