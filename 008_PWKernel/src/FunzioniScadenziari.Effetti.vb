' Turns due-date rows of dt_scad (scadenze) into effects stored in dt_scad_eff, and edits those
' effects later. InserisciEffettiDaScadenze first calls CalcolaEffettiDaScadenze, which builds
' Effetto objects in memory, one per scadenza or one per group. It then inserts each effect
' through InserisciEffetto under a number taken from the yearly counter, optionally registers it
' in PegasoWeb accounting, and writes the new key back into the source scadenze as CHIAVEEFFETTO.
' Several operations come in pairs: one opens its own connection and transaction and commits or
' rolls back, while the other works on a caller's connection and optional transaction and leaves
' the outcome to the caller. Errors are logged and reported through the return value, and
' comma-separated key lists become positional ? parameters through AggiungiParametriChiavi.
Imports TelnoVan
Imports PWPasswordManager

Partial Public Class FunzioniScadenziari

    ''' <summary>
    ''' Builds the effect list without writing anything to the database. It returns False if a query
    ''' fails or any computed amount is negative; in that case ListaEffetti still holds the effects
    ''' built so far, including the offending one.
    ''' </summary>
    Public Function CalcolaEffettiDaScadenze(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByRef ListaEffetti As ArrayList, ChiaviScadenze As String,
                                             ByVal DataEffetti As Integer, ByVal PortafoglioRIBA As String, ByVal RaggruppaEffetti As FunzioniScadenziari.ModalitaRaggruppamentoScad) As Boolean

        Dim DRscadenze As Odbc.OdbcDataReader = Nothing
        Dim DRchiaviScadenze As Odbc.OdbcDataReader = Nothing
        Try
            ' The ByRef list is always replaced, never appended to, so the caller receives a fresh
            ' list whatever it passed in.
            ListaEffetti = New ArrayList
            Dim Effetto As New FunzioniScadenziari.Effetto
            Dim SQLString As String = ""
            Dim LeggiDatiScad As Odbc.OdbcCommand = Nothing
            ' In grouped modes, ANT rows count negatively. For example, selected rows of the same
            ' holder, currency and customer bank worth 100 and 50, plus an ANT row of 30, give one
            ' effect of 100 + 50 - 30 = 120. Rows that differ only in BANCAAPPOGGIO still merge,
            ' and the highest value is kept.
            If RaggruppaEffetti <> FunzioniScadenziari.ModalitaRaggruppamentoScad.Singola Then
                SQLString = "SELECT "
                SQLString = SQLString & " SUM(CASE WHEN CAUSALE='ANT' THEN -IMPORTO ELSE IMPORTO END) AS IMPORTO"
                SQLString = SQLString & ",INTESTATARIO,VALUTA,MAX(BANCAAPPOGGIO) AS BANCAAPPOGGIO,BANCACLIENTE,"
                If RaggruppaEffetti = FunzioniScadenziari.ModalitaRaggruppamentoScad.IntestatarioValutaBancaClie Then
                    ' Here the due date is not a grouping column, so each group's effect takes the
                    ' latest due date among its rows.
                    SQLString = SQLString & "MAX(DATASCADENZA) AS DATASCADENZA "
                ElseIf RaggruppaEffetti = FunzioniScadenziari.ModalitaRaggruppamentoScad.IntestatarioValutaBancaClieDataScad Then
                    ' Due date joins the grouping columns, so each distinct due date of the same
                    ' holder, currency and bank yields its own effect.
                    SQLString = SQLString & "DATASCADENZA "
                End If
            Else
                ' Single mode reads whole rows so that CHIAVE is available later to link each
                ' effect to its one scadenza.
                SQLString = "SELECT * "
            End If
            ' An OdbcCommand on a connection with a pending transaction has to be bound to that
            ' transaction, hence the two constructors used throughout the file.
            If DBdataTran Is Nothing Then
                LeggiDatiScad = New Odbc.OdbcCommand("", DBdata)
            Else
                LeggiDatiScad = New Odbc.OdbcCommand("", DBdata, DBdataTran)
            End If
            ' Rows must belong to the current company or to none (DITTA null or empty). The key
            ' markers' parameters are added to LeggiDatiScad here, before any other parameter,
            ' which matches their position in the text.
            SQLString = SQLString & " FROM dt_scad WHERE (DITTA Is NULL Or DITTA='' OR DITTA='" & Login.Azienda & "') AND CHIAVE IN (" & AggiungiParametriChiavi(LeggiDatiScad, ChiaviScadenze) & ")"
            If RaggruppaEffetti <> FunzioniScadenziari.ModalitaRaggruppamentoScad.Singola Then
                SQLString = SQLString & " GROUP BY INTESTATARIO,VALUTA,BANCACLIENTE"
                If RaggruppaEffetti = FunzioniScadenziari.ModalitaRaggruppamentoScad.IntestatarioValutaBancaClieDataScad Then
                    SQLString = SQLString & ",DATASCADENZA"
                End If
            End If
            LeggiDatiScad.CommandText = SQLString
            DRscadenze = LeggiDatiScad.ExecuteReader
            While DRscadenze.Read
                Effetto = New FunzioniScadenziari.Effetto
                Effetto.Cliente = DRscadenze("INTESTATARIO")
                Effetto.Valuta = DRscadenze("VALUTA")
                Effetto.Importo = DRscadenze("IMPORTO")
                Effetto.BancaAppoggio = DRscadenze("BANCAAPPOGGIO")
                Effetto.BancaCliente = DRscadenze("BANCACLIENTE")
                Effetto.DataScadenza = DRscadenze("DATASCADENZA")
                ' DataRegistrazione starts at 0 and NumeroDoc empty. InserisciEffettiDaScadenze
                ' passes the counter value as the document number instead of this field.
                Effetto.DataRegistrazione = 0
                Effetto.DataDoc = DataEffetti
                Effetto.NumeroDoc = ""
                Effetto.Nota = ""
                Effetto.Inviato = FunzioniScadenziari.StatoInvioContabilita.NonInviato
                Effetto.PortafoglioRiba = PortafoglioRIBA
                ' A negative amount is possible when ANT rows outweigh the others in a group. The
                ' flag set here makes the check after ListaEffetti.Add throw, so the whole
                ' calculation fails.
                If DRscadenze("IMPORTO") < 0 Then
                    Effetto.StrErrore = "at_valorescadperelemento"
                End If
                ' For a group, a second query finds which scadenze make it up, so they can later
                ' be linked to the new effect and updated together.
                If RaggruppaEffetti <> FunzioniScadenziari.ModalitaRaggruppamentoScad.Singola Then
                    ' Se raggruppo recupero le chiavi delle scadenze considerate
                    If DBdataTran Is Nothing Then
                        ' A new command is created with an empty parameter list, while the outer
                        ' reader DRscadenze stays open on the same connection.
                        LeggiDatiScad = New Odbc.OdbcCommand("", DBdata)
                    Else
                        LeggiDatiScad = New Odbc.OdbcCommand("", DBdata, DBdataTran)
                    End If
                    SQLString = " SELECT CHIAVE FROM dt_scad"
                    ' The key markers come first in the text, so their parameters are added first.
                    ' The holder, currency and bank parameters follow in the order of their ?
                    ' markers, because ODBC binds by position, not by name.
                    SQLString = SQLString & " WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND CHIAVE IN (" & AggiungiParametriChiavi(LeggiDatiScad, ChiaviScadenze) & ")"
                    SQLString = SQLString & " AND INTESTATARIO=?" &
                                            " AND VALUTA=?" &
                                            " AND BANCACLIENTE=?"
                    LeggiDatiScad.Parameters.AddWithValue("@Intestatario", DRscadenze("INTESTATARIO"))
                    LeggiDatiScad.Parameters.AddWithValue("@Valuta", DRscadenze("VALUTA"))
                    LeggiDatiScad.Parameters.AddWithValue("@BancaCliente", DRscadenze("BANCACLIENTE"))
                    If RaggruppaEffetti = FunzioniScadenziari.ModalitaRaggruppamentoScad.IntestatarioValutaBancaClieDataScad Then
                        SQLString = SQLString & " AND DATASCADENZA=?"
                        ' Added last because its marker is appended last.
                        LeggiDatiScad.Parameters.AddWithValue("@DataScadenza", DRscadenze("DATASCADENZA"))
                    End If
                    LeggiDatiScad.CommandText = SQLString
                    DRchiaviScadenze = LeggiDatiScad.ExecuteReader
                    While DRchiaviScadenze.Read
                        ' Keys accumulate as a comma-separated list such as 10,11,12, the same
                        ' format that AggiungiParametriChiavi splits later.
                        Effetto.ChiaviScadenzeDaAgg &= DRchiaviScadenze("CHIAVE") & ","
                    End While
                    ' Tolgo la virgola finale
                    If Effetto.ChiaviScadenzeDaAgg.EndsWith(",") Then
                        Effetto.ChiaviScadenzeDaAgg = Effetto.ChiaviScadenzeDaAgg.TrimEnd(","c)
                    End If
                    DRchiaviScadenze.Close()
                Else
                    ' In single mode the effect covers exactly the scadenza read in this row.
                    Effetto.ChiaviScadenzeDaAgg = DRscadenze("CHIAVE")
                End If
                ListaEffetti.Add(Effetto)
                If Effetto.StrErrore <> "" Then
                    Throw New Exception("er_Effetto_" & DRscadenze("INTESTATARIO"))
                End If
            End While
            DRscadenze.Close()
            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' Closes readers that an exception left open; the IsClosed test avoids closing one a
            ' second time.
            If Not DRchiaviScadenze Is Nothing AndAlso Not DRchiaviScadenze.IsClosed Then DRchiaviScadenze.Close()
            If Not DRscadenze Is Nothing AndAlso Not DRscadenze.IsClosed Then DRscadenze.Close()
        End Try
    End Function
    ''' <summary>
    ''' Runs the whole generation in one new transaction on DBData, plus a separate read connection
    ''' with no transaction that is passed on to the accounting step. The commit happens only if
    ''' every effect was inserted, registered and linked; otherwise the rollback undoes effects,
    ''' counter updates and scadenza links together.
    ''' </summary>
    Public Function InserisciEffettiDaScadenze(ByVal ChiaviScadenze As String, ByVal DataEffetti As Integer, ByVal PortafoglioRIBA As String, ByVal RaggruppaEffetti As FunzioniScadenziari.ModalitaRaggruppamentoScad,
                                               ByVal SoftwareCont As FunzioniContabilita.SoftwareContabilita, Optional ByRef ListaChiaviEffetti As ArrayList = Nothing) As Boolean
        Dim DBData As New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing
        Dim DBDataRead As New Odbc.OdbcConnection

        Try
            DBDataRead.ConnectionString = Login.DBAziendaString
            DBDataRead.Open()
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            ' Delegates to the overload that takes both connections.
            If Not InserisciEffettiDaScadenze(DBData, DBDataTran, DBDataRead, ChiaviScadenze, DataEffetti, PortafoglioRIBA, RaggruppaEffetti, SoftwareCont, ListaChiaviEffetti) Then
                Throw New Exception("er_InserisciEffettiDaScadenze_" & ChiaviScadenze)
            End If

            DBDataTran.Commit()
            DBData.Close()
            DBDataRead.Close()
            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If Not DBDataTran Is Nothing Then
                DBDataTran.Rollback()
            End If
            Return False
        Finally
            If Not DBDataRead.State = ConnectionState.Closed Then DBDataRead.Close()
            If Not DBData.State = ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Variant for callers that already hold a connection and optional transaction. Only the read
    ''' connection is opened and closed here; committing or rolling back stays with the caller, even
    ''' when False is returned.
    ''' </summary>
    Public Function InserisciEffettiDaScadenze(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaviScadenze As String, ByVal DataEffetti As Integer, ByVal PortafoglioRIBA As String, ByVal RaggruppaEffetti As FunzioniScadenziari.ModalitaRaggruppamentoScad,
                                               ByVal SoftwareCont As FunzioniContabilita.SoftwareContabilita, Optional ByRef ListaChiaviEffetti As ArrayList = Nothing) As Boolean
        Dim DBDataRead As New Odbc.OdbcConnection

        Try
            DBDataRead.ConnectionString = Login.DBAziendaString
            DBDataRead.Open()

            If Not InserisciEffettiDaScadenze(DBdata, DBdataTran, DBDataRead, ChiaviScadenze, DataEffetti, PortafoglioRIBA, RaggruppaEffetti, SoftwareCont, ListaChiaviEffetti) Then
                Throw New Exception("er_InserisciEffettiDaScadenze_" & ChiaviScadenze)
            End If

            DBDataRead.Close()
            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If Not DBDataRead.State = ConnectionState.Closed Then DBDataRead.Close()
        End Try
    End Function
    ''' <summary>
    ''' Calculates the effects, then handles each one in turn: it takes a number, inserts the
    ''' effect, optionally registers it in accounting, links its scadenze and marks the number as
    ''' used. The first failure stops the loop and returns False, leaving the writes already made to
    ''' the caller's transaction.
    ''' </summary>
    Public Function InserisciEffettiDaScadenze(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByRef DBdataRead As Odbc.OdbcConnection,
                                               ByVal ChiaviScadenze As String, ByVal DataEffetti As Integer, ByVal PortafoglioRIBA As String, ByVal RaggruppaEffetti As FunzioniScadenziari.ModalitaRaggruppamentoScad,
                                               ByVal SoftwareCont As FunzioniContabilita.SoftwareContabilita, Optional ByRef ListaChiaviEffetti As ArrayList = Nothing) As Boolean
        Try
            Dim FunzioniContabilita As New FunzioniContabilita(Login)
            Dim ContatoreNumEffetti As String = ""
            Dim ChiaveEffetto As Integer = 0
            Dim SQLString As String = ""
            Dim SettaChiaveEffetto As Odbc.OdbcCommand = Nothing
            Dim ListaEffetti As New ArrayList

            If Not CalcolaEffettiDaScadenze(DBdata, DBdataTran, ListaEffetti, ChiaviScadenze, DataEffetti, PortafoglioRIBA, RaggruppaEffetti) Then
                Throw New Exception("er_CalcolaEffettiDaScadenze_" & ChiaviScadenze)
            End If

            For Each Effetto As FunzioniScadenziari.Effetto In ListaEffetti
                ' Recupero il contatore Numero Eff X l'anno DataEffetti
                ContatoreNumEffetti = RecuperaProssimoContatoreNumeroEffetti(DBdata, DBdataTran, DataEffetti.ToString.Substring(0, 4))
                ' A blank counter value is treated as a failure rather than used as a document
                ' number.
                If Trim(ContatoreNumEffetti) = "" Then
                    Throw New Exception("er_RecuperaProssimoContatoreNumeroEffetti_" & DataEffetti)
                End If
                ' Inserisco l'effetto
                ChiaveEffetto = InserisciEffetto(DBdata, DBdataTran, Effetto.DataRegistrazione, Effetto.DataDoc, ContatoreNumEffetti, Effetto.Cliente, _
                                                    Effetto.Valuta, Effetto.Importo, Effetto.BancaAppoggio, Effetto.BancaCliente, Effetto.DataScadenza, _
                                                    Effetto.ChiaveTestataPagamento, Effetto.Nota, Effetto.PortafoglioRiba, FunzioniScadenziari.StatoInvioContabilita.NonInviato)
                ' InserisciEffetto reports failure as -1, so any non-positive key aborts the loop.
                If ChiaveEffetto <= 0 Then
                    Throw New Exception("er_InserisciEffetto_" & Effetto.Cliente)
                End If
                ' The optional list collects the new keys in insertion order; passing Nothing
                ' skips this.
                If Not ListaChiaviEffetti Is Nothing Then
                    ListaChiaviEffetti.Add(ChiaveEffetto)
                End If
                ' Only PegasoWeb triggers an accounting registration here. With any other
                ' SoftwareCont value the effect is just stored, with status NonInviato.
                If SoftwareCont = FunzioniContabilita.SoftwareContabilita.PegasoWeb Then
                    If Not FunzioniContabilita.PegasoWeb_InserisciRegEffetto(DBdata, DBdataTran, DBdataRead, ChiaveEffetto, DataEffetti, Effetto.ChiaviScadenzeDaAgg) Then
                        Throw New Exception("er_registraEffetto_" & Effetto.Chiave)
                    End If
                End If

                ' Aggiorno le scadenze considerate aggiungendo il riferimento all'effetto generato
                SQLString = "UPDATE dt_scad SET "
                ' Every scadenza the effect covers gets the new CHIAVEEFFETTO and PAGAMENTO 'Z',
                ' using the same company filter as the reads.
                SQLString = SQLString & " PWDATA=CURRENT_TIMESTAMP, "
                SQLString = SQLString & " PWUTENTE='" & Login.Utente & "',"
                SQLString = SQLString & " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
                SQLString = SQLString & " PAGAMENTO='Z',"
                SQLString = SQLString & " CHIAVEEFFETTO=" & ChiaveEffetto
                If DBdataTran Is Nothing Then
                    SettaChiaveEffetto = New Odbc.OdbcCommand("", DBdata)
                Else
                    SettaChiaveEffetto = New Odbc.OdbcCommand("", DBdata, DBdataTran)
                End If
                ' All other values are literals and the markers are appended last, so the key
                ' parameters are the only ones on this command.
                SQLString = SQLString & " WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND CHIAVE IN (" & AggiungiParametriChiavi(SettaChiaveEffetto, Effetto.ChiaviScadenzeDaAgg) & ")"
                SettaChiaveEffetto.CommandText = SQLString
                ' At least one scadenza must be updated; zero rows aborts the whole generation.
                If Not SettaChiaveEffetto.ExecuteNonQuery > 0 Then
                    Throw New Exception("er_SetChiaveEffetto_" & Effetto.ChiaviScadenzeDaAgg)
                End If

                'Setto ora com utilizzato il nuov numero asdoperare dai prossimi effetti
                If Not SettaContatoreNumeroEffetti(DBdata, DBdataTran, ContatoreNumEffetti, True) Then
                    Throw New Exception("er_SettaContatoreNumeroEffetti_" & ContatoreNumEffetti)
                End If

            Next

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Standalone insert in its own transaction. It returns the new key, or -1 with a rollback on
    ''' any failure.
    ''' </summary>
    Public Function InserisciEffetto(ByVal DataRegistrazione As Integer, ByVal DataDoc As Integer, ByVal NumeroDoc As String, ByVal Cliente As String, ByVal Valuta As String, ByVal Importo As Decimal, ByVal BancaAppoggio As String, ByVal BancaCliente As String, ByVal DataScadenza As Integer, _
                                     ByVal ChiaveTestataPagamento As Integer, ByVal Nota As String, ByVal PortafoglioRiba As String, ByVal InviatoContabilita As FunzioniScadenziari.StatoInvioContabilita) As Integer

        Dim DBData As New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            Dim ChiaveRegEff As Integer = InserisciEffetto(DBData, DBDataTran, DataRegistrazione, DataDoc, NumeroDoc, Cliente, Valuta, Importo, BancaAppoggio, BancaCliente, DataScadenza, _
                                                           ChiaveTestataPagamento, Nota, PortafoglioRiba, InviatoContabilita)
            If ChiaveRegEff <= 0 Then
                Throw New Exception("er_InserisciEffetto")
            End If

            DBDataTran.Commit()
            DBData.Close()
            Return ChiaveRegEff

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If Not DBDataTran Is Nothing Then
                DBDataTran.Rollback()
            End If
            Return -1
        Finally
            If Not DBData.State = ConnectionState.Closed Then DBData.Close()
        End Try

    End Function
    ''' <summary>
    ''' Inserts one row into dt_scad_eff and returns its key, or -1 on failure. Any caller
    ''' transaction is neither committed nor rolled back here.
    ''' </summary>
    Public Function InserisciEffetto(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal DataRegistrazione As Integer, ByVal DataDoc As Integer, ByVal NumeroDoc As String, ByVal Cliente As String, ByVal Valuta As String, ByVal Importo As Decimal, _
                                     ByVal BancaAppoggio As String, ByVal BancaCliente As String, ByVal DataScadenza As Integer, ByVal ChiaveTestataPagamento As Integer, _
                                     ByVal Nota As String, ByVal PortafoglioRiba As String, ByVal InviatoContabilita As FunzioniScadenziari.StatoInvioContabilita) As Integer
        Try
            Dim InserisciEff As Odbc.OdbcCommand = Nothing
            ' The key defaults to 1 for an empty table, where MAX gives NULL and the concatenation
            ' with "" yields an empty string. Otherwise it is the current maximum plus one: a
            ' maximum of 41 gives 42.
            Dim ChiaveRegEff As Integer = 1
            Dim SQLString As String = "SELECT MAX(CHIAVE) FROM dt_scad_eff"
            If DBDataTran Is Nothing Then
                InserisciEff = New Odbc.OdbcCommand(SQLString, DBData)
            Else
                InserisciEff = New Odbc.OdbcCommand(SQLString, DBData, DBDataTran)
            End If
            Dim IDNumerico As String = InserisciEff.ExecuteScalar & ""
            If IDNumerico <> "" Then
                ChiaveRegEff = Integer.Parse(IDNumerico) + 1
            End If
            SQLString = "INSERT INTO dt_scad_eff (STATO,DITTA,INUSE,USERINUSE,PRGINUSE,PWUTENTE,PWPROGRAMMA,"
            SQLString = SQLString & "CHIAVE,DATAREGISTRAZIONE,DATADOC,NUMERODOC,CLIENTE,VALUTA,IMPORTO,BANCAAPPOGGIO,BANCACLIENTE,DATASCADENZA,CHIAVETESTATAPAGAMENTO,NOTA,INVIATO,PORTAFOGLIORIBA,KREGCONT) VALUES"
            ' Fixed values: empty STATO, the current company, INUSE 0 with empty lock user and
            ' program, and empty PWUTENTE and PWPROGRAMMA. KREGCONT is 0, appended at the end.
            SQLString = SQLString & "('','" & Login.Azienda & "',0,'','','','',"
            SQLString = SQLString & ChiaveRegEff & ","
            SQLString = SQLString & DataRegistrazione & ","
            SQLString = SQLString & DataDoc & ","
            SQLString = SQLString & "'" & Utility.ValidateString(NumeroDoc, TelnoVan.TelnoVan.MatchType.bNumeric_Alpha) & "',"
            SQLString = SQLString & "'" & Utility.ValidateString(Cliente, TelnoVan.TelnoVan.MatchType.bNumeric_Alpha) & "',"
            SQLString = SQLString & "'" & Utility.ValidateString(Valuta, TelnoVan.TelnoVan.MatchType.bNumeric_Alpha) & "',"
            ' Math.Round rounds half to even, and the comma replacement turns a comma decimal
            ' separator into the dot SQL expects. For example, 1234.565 becomes 1234.56, written
            ' as 1234.56 even where the culture prints 1234,56.
            SQLString = SQLString & Math.Round(Importo, 2).ToString.Replace(",", ".") & ","
            SQLString = SQLString & "'" & Utility.ValidateString(BancaAppoggio, TelnoVan.TelnoVan.MatchType.bNumeric_Alpha) & "',"
            SQLString = SQLString & "'" & Utility.ValidateString(BancaCliente, TelnoVan.TelnoVan.MatchType.bNumeric_Alpha) & "',"
            SQLString = SQLString & DataScadenza & ","
            SQLString = SQLString & ChiaveTestataPagamento & ","
            SQLString = SQLString & "'" & Utility.ValidateString(Nota, TelnoVan.TelnoVan.MatchType.bNumeric_Alpha) & "',"
            ' The sending status is stored as the enum's integer value.
            SQLString = SQLString & CInt(InviatoContabilita) & ","
            SQLString = SQLString & "'" & Utility.ValidateString(PortafoglioRiba, TelnoVan.TelnoVan.MatchType.bNumeric_Alpha) & "',"
            SQLString = SQLString & "0)"
            If DBDataTran Is Nothing Then
                InserisciEff = New Odbc.OdbcCommand(SQLString, DBData)
            Else
                InserisciEff = New Odbc.OdbcCommand(SQLString, DBData, DBDataTran)
            End If
            ' Any result other than at least one inserted row is turned into an exception, so the
            ' method returns -1.
            If Not InserisciEff.ExecuteNonQuery > 0 Then
                Throw New Exception("er_Inserisci_dt_scad_eff")
            End If
            Return ChiaveRegEff

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function
    ''' <summary>
    ''' Chiave arrives as a string and is converted to Integer when passed to the overload below. A
    ''' non-numeric value raises inside the Try, so the transaction is rolled back and False is
    ''' returned.
    ''' </summary>
    Public Function ModificaEffetto(ByVal Chiave As String, ByVal DataRegistrazione As Integer, ByVal DataDoc As Integer, ByVal NumeroDoc As String, ByVal Cliente As String, ByVal Valuta As String, ByVal Importo As Decimal, ByVal BancaAppoggio As String, ByVal BancaCliente As String, ByVal DataScadenza As Integer, _
                                     ByVal ChiaveTestataPagamento As Integer, ByVal Nota As String, ByVal PortafoglioRiba As String) As Boolean

        Dim DBData As New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            ' The overload returns Integer: success gives True, which becomes -1, and failure
            ' gives 0. Not turns -1 into 0 and 0 into -1, so the test still works as a Boolean
            ' check.
            If Not ModificaEffetto(DBData, DBDataTran, Chiave, DataRegistrazione, DataDoc, NumeroDoc, Cliente, Valuta, Importo, BancaAppoggio, BancaCliente, DataScadenza, _
                             ChiaveTestataPagamento, Nota, PortafoglioRiba) Then
                Throw New Exception("er_ModificaEffetto_" & Chiave)
            End If

            DBDataTran.Commit()
            DBData.Close()
            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If Not DBDataTran Is Nothing Then
                DBDataTran.Rollback()
            End If
            Return False
        Finally
            If Not DBData.State = ConnectionState.Closed Then DBData.Close()
        End Try

    End Function
    ''' <summary>
    ''' Overwrites every editable column of one effect, found by numeric key, and stamps the change
    ''' user and program. STATO, INVIATO and KREGCONT are left as they are, and exactly one row must
    ''' change or the method returns 0.
    ''' </summary>
    Public Function ModificaEffetto(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Chiave As Integer, ByVal DataRegistrazione As Integer, ByVal DataDoc As Integer, ByVal NumeroDoc As String, ByVal Cliente As String, ByVal Valuta As String, ByVal Importo As Decimal, ByVal BancaAppoggio As String, ByVal BancaCliente As String, ByVal DataScadenza As Integer, _
                                    ByVal ChiaveTestataPagamento As Integer, ByVal Nota As String, ByVal PortafoglioRiba As String) As Integer
        Try
            Dim SQLString As String = "UPDATE dt_scad_eff SET"
            SQLString = SQLString & " PWDATA=CURRENT_TIMESTAMP,"
            SQLString = SQLString & " PWUTENTE='" & Login.Utente & "',"
            SQLString = SQLString & " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            SQLString = SQLString & " DATAREGISTRAZIONE=" & DataRegistrazione & ","
            SQLString = SQLString & " DATADOC=" & DataDoc & ","
            SQLString = SQLString & " NUMERODOC='" & Utility.ValidateString(NumeroDoc, TelnoVan.TelnoVan.MatchType.bNumeric_Alpha) & "',"
            SQLString = SQLString & " CLIENTE='" & Utility.ValidateString(Cliente, TelnoVan.TelnoVan.MatchType.bNumeric_Alpha) & "',"
            SQLString = SQLString & " VALUTA='" & Utility.ValidateString(Valuta, TelnoVan.TelnoVan.MatchType.bNumeric_Alpha) & "',"
            SQLString = SQLString & " IMPORTO=" & Math.Round(Importo, 2).ToString.Replace(",", ".") & ","
            SQLString = SQLString & " BANCAAPPOGGIO='" & Utility.ValidateString(BancaAppoggio, TelnoVan.TelnoVan.MatchType.bNumeric_Alpha) & "',"
            SQLString = SQLString & " BANCACLIENTE='" & Utility.ValidateString(BancaCliente, TelnoVan.TelnoVan.MatchType.bNumeric_Alpha) & "',"
            SQLString = SQLString & " DATASCADENZA=" & DataScadenza & ","
            SQLString = SQLString & " CHIAVETESTATAPAGAMENTO=" & ChiaveTestataPagamento & ","
            SQLString = SQLString & " NOTA='" & Utility.ValidateString(Nota, TelnoVan.TelnoVan.MatchType.bNumeric_Alpha) & "',"
            SQLString = SQLString & " PORTAFOGLIORIBA='" & Utility.ValidateString(PortafoglioRiba, TelnoVan.TelnoVan.MatchType.bNumeric_Alpha) & "'"
            SQLString = SQLString & " WHERE CHIAVE=" & Chiave
            Dim AggiornaEff As Odbc.OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                AggiornaEff = New Odbc.OdbcCommand(SQLString, DBdata)
            Else
                AggiornaEff = New Odbc.OdbcCommand(SQLString, DBdata, DBdataTran)
            End If
            If Not AggiornaEff.ExecuteNonQuery = 1 Then
                Throw New Exception()
            End If
            ' True is converted here to the Integer -1, which the wrapper above reads as success.
            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return 0
        End Try
    End Function
    ''' <summary>
    ''' Opens its own transaction, delegates to the overload below, and commits only if both the
    ''' effect and any linked scadenza were updated as required.
    ''' </summary>
    Public Function ModificaDataScadEffetto(ByVal Chiave As String, ByVal DataScadenza As Integer) As Boolean

        Dim DBData As New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            If Not ModificaDataScadEffetto(DBData, DBDataTran, Chiave, DataScadenza) Then
                Throw New Exception("er_ModificaDataScadEffetto_" & Chiave)
            End If

            DBDataTran.Commit()
            DBData.Close()
            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If Not DBDataTran Is Nothing Then
                DBDataTran.Rollback()
            End If
            Return False
        Finally
            If Not DBData.State = ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Moves an effect's due date. When the effect covers exactly one of this company's scadenze
    ''' with empty STATO, that scadenza's due date moves too; effects built from several such
    ''' scadenze leave them unchanged.
    ''' </summary>
    Public Function ModificaDataScadEffetto(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Chiave As String, ByVal DataScadenza As Integer) As Boolean
        Try
            Dim SQLString As String = "UPDATE dt_scad_eff SET"
            SQLString = SQLString & " PWDATA=CURRENT_TIMESTAMP,"
            SQLString = SQLString & " PWUTENTE='" & Login.Utente & "',"
            SQLString = SQLString & " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            SQLString = SQLString & " DATASCADENZA=" & DataScadenza
            ' The key is bound as a parameter, while the due date goes in as a literal integer.
            SQLString = SQLString & " WHERE CHIAVE=?"
            Dim AggiornaEff As Odbc.OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                AggiornaEff = New Odbc.OdbcCommand(SQLString, DBdata)
            Else
                AggiornaEff = New Odbc.OdbcCommand(SQLString, DBdata, DBdataTran)
            End If
            AggiornaEff.Parameters.AddWithValue("@Chiave", Chiave)
            If Not AggiornaEff.ExecuteNonQuery = 1 Then
                Throw New Exception("er_ModificaDataScadEffetto_" & Chiave)
            End If

            ' Anche la data di scadenza della Riba non sta qui applicare la modifica se la riba non è stata inviata
            SQLString = "SELECT COUNT(*) FROM dt_scad WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND (STATO IS NULL OR STATO='')"
            SQLString = SQLString & " AND CHIAVEEFFETTO=?"
            If Not DBdataTran Is Nothing Then
                AggiornaEff = New Odbc.OdbcCommand(SQLString, DBdata, DBdataTran)
            Else
                AggiornaEff = New Odbc.OdbcCommand(SQLString, DBdata)
            End If
            AggiornaEff.Parameters.AddWithValue("@Chiave", Chiave)
            ' Exactly one matching scadenza is required. With zero or several, only the effect's
            ' date changes and True is still returned.
            If AggiornaEff.ExecuteScalar = 1 Then
                SQLString = "UPDATE dt_scad SET"
                SQLString = SQLString & " PWDATA=CURRENT_TIMESTAMP,"
                SQLString = SQLString & " PWUTENTE='" & Login.Utente & "',"
                SQLString = SQLString & " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
                SQLString = SQLString & " DATASCADENZA=" & DataScadenza
                ' This update matches on CHIAVEEFFETTO alone and must affect exactly one row.
                ' Otherwise the method returns False, and the wrapper rolls back the effect's date
                ' change as well.
                SQLString = SQLString & " WHERE CHIAVEEFFETTO=?"
                If DBdataTran Is Nothing Then
                    AggiornaEff = New Odbc.OdbcCommand(SQLString, DBdata)
                Else
                    AggiornaEff = New Odbc.OdbcCommand(SQLString, DBdata, DBdataTran)
                End If
                AggiornaEff.Parameters.AddWithValue("@Chiave", Chiave)
                If Not AggiornaEff.ExecuteNonQuery = 1 Then
                    Throw New Exception("er_ModificaDataScad_KEFFETTO_" & Chiave)
                End If
            End If
            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Opens its own transaction, delegates to the connection-taking overload of the same name, and
    ''' commits only if that succeeds.
    ''' </summary>
    Public Function SettaFlagInviatoEffetto(ByVal ChiaveEffetto As Integer, ByVal FlagSentContabilita As FunzioniScadenziari.StatoInvioContabilita) As Boolean

        Dim DBData As New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            If Not SettaFlagInviatoEffetto(DBData, DBDataTran, ChiaveEffetto, FlagSentContabilita) Then
                Throw New Exception("er_SettaFlagInviatoEffetto_" & ChiaveEffetto)
            End If

            DBDataTran.Commit()
            DBData.Close()
            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If Not DBDataTran Is Nothing Then
                DBDataTran.Rollback()
            End If
            Return False
        Finally
            If Not DBData.State = ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Splits a comma-separated key list and adds one trimmed parameter per key to Comando,
    ''' returning the matching markers. For example, "5, 7,9" gives "?,?,?" with values 5, 7 and 9.
    ''' An empty list still yields one marker bound to an empty string.
    ''' </summary>
    Private Function AggiungiParametriChiavi(ByVal Comando As Odbc.OdbcCommand, ByVal Chiavi As String) As String
        Dim Segnaposti As String = ""
        For Each ChiaveLista As String In Chiavi.Split(","c)
            If Segnaposti <> "" Then Segnaposti &= ","
            Segnaposti &= "?"
            ' Names only keep parameters distinct. Because Count is read before each Add,
            ' numbering continues after any existing parameters (for example @Chiave3). Since ODBC
            ' binds by position, the returned markers must sit in the SQL where this parameter
            ' order expects them.
            Comando.Parameters.AddWithValue("@Chiave" & Comando.Parameters.Count, ChiaveLista.Trim())
        Next
        Return Segnaposti
    End Function

End Class
