' Copies the rows of a source price list into either a newly created price list or an existing
' one, recalculating each row on the way. Rows are selected from vl_listin_prod by company, source
' key, a validity value that must fall inside each row's range, optional product attribute filters
' and an optional comma-separated list of product codes. For each selected row the unit price goes
' through CalcolaVariazionePrezzo, the discounts and commissions are either added to or replaced,
' and the row is inserted under the target key. The row's notes are copied too, and its
' alternative commissions when asked. The overloads that take a connection and a transaction leave
' commit and rollback to their caller, while the CopiaListino wrapper opens its own connection and
' transaction and commits only on a positive key. Failures are logged and reported as False, -1 or
' an error string rather than thrown.
Imports System.Data.Odbc
Imports System.IO
Imports FileManager

Imports Siberix.ReportWriter

Imports OfficeOpenXml
Imports OfficeOpenXml.Style

Partial Public Class FunzioniListini

    ''' <summary>
    ''' Copies matching rows into a price list that already exists (ChiaveNuovoListino) using the
    ''' caller's open connection and transaction. Returns True when every selected row, note and
    ''' alternative commission was inserted, and False after logging on the first failure. Rows
    ''' inserted before a failure stay in the caller's transaction, so the caller must roll back.
    ''' </summary>
    Public Function CopiaListinoInListinoEsistente(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, _
                                                   ByVal ChiaveListinoOrigine As Integer, ByVal Validita As Integer, _
                                                   ByVal ClasseMerceologica As String, ByVal Marca As String, ByVal FamigliaProd As String, _
                                                   ByVal GruppoProd As String, ByVal DescProdotto As String, _
                                                   ByVal ChiaveNuovoListino As Integer, _
                                                   ByVal VariazionePrezzo As Decimal, ByVal TipoVariazionePrezzo As FunzioniListini.TipoVariazionePrezzo, ByVal Arrotondamento As FunzioniListini.Arrotondamento, ByVal PosizioneDecimaleArrotondamento As Integer, _
                                                   ByVal VarSconto1 As Decimal, ByVal VarSconto2 As Decimal, ByVal VarSconto3 As Decimal, ByVal TipoVarSconto As FunzioniListini.TipoVariazioneSconti, _
                                                   ByVal VarProvvigioneAgente As Decimal, ByVal VarProvvigioneCapozona As Decimal, ByVal VarProvvigioneNegozio As Decimal, ByVal TipoVarProvvigioni As FunzioniListini.TipoVariazioneSconti, _
                                                   ByVal IfCopiaProvvigioniAlternative As Boolean, ByVal CodiciProdotti As String) As Boolean
        Try
            Dim CommandocercaElementiSQL As String
            ' Keeps rows with no company or with the logged-in company, and only rows whose
            ' validity range contains Validita. For example, with Validita 5 a row valid from 3 to
            ' 7 is copied and a row valid from 6 to 9 is not.
            CommandocercaElementiSQL = "SELECT * FROM vl_listin_prod WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND CHIAVELISTINO=" & ChiaveListinoOrigine
            CommandocercaElementiSQL = CommandocercaElementiSQL & " AND VALIDITADA<=" & Validita
            CommandocercaElementiSQL = CommandocercaElementiSQL & " AND VALIDITAA>=" & Validita
            ' Each optional filter is added only when its trimmed value is non-empty. The value is
            ' passed through Utility.ValidateString in SQL mode and embedded between quotes.
            If (ClasseMerceologica & "").Trim <> "" Then CommandocercaElementiSQL = CommandocercaElementiSQL & " AND CLASSEMERCEOLOGICA='" & Utility.ValidateString((ClasseMerceologica & "").Trim, TelnoVan.TelnoVan.MatchType.SQL) & "'"
            If (Marca & "").Trim <> "" Then CommandocercaElementiSQL = CommandocercaElementiSQL & " AND MARCA='" & Utility.ValidateString((Marca & "").Trim, TelnoVan.TelnoVan.MatchType.SQL) & "'"
            If (FamigliaProd & "").Trim <> "" Then CommandocercaElementiSQL = CommandocercaElementiSQL & " AND FAMIGLIA='" & Utility.ValidateString((FamigliaProd & "").Trim, TelnoVan.TelnoVan.MatchType.SQL) & "'"
            If (GruppoProd & "").Trim <> "" Then CommandocercaElementiSQL = CommandocercaElementiSQL & " AND GRUPPO='" & Utility.ValidateString((GruppoProd & "").Trim, TelnoVan.TelnoVan.MatchType.SQL) & "'"
            ' The description filter is a substring match, because the value is wrapped in % on
            ' both sides.
            If (DescProdotto & "").Trim <> "" Then CommandocercaElementiSQL = CommandocercaElementiSQL & " AND DESCPROD like '%" & Utility.ValidateString((DescProdotto & "").Trim, TelnoVan.TelnoVan.MatchType.SQL) & "%'"
            If (CodiciProdotti & "").Trim <> "" Then
                ' One positional ? per comma-separated code, so "A,B,C" produces "PRODOTTO IN
                ' (?,?,?)".
                CommandocercaElementiSQL = CommandocercaElementiSQL & " AND PRODOTTO IN (" & String.Join(",", Enumerable.Repeat("?", CodiciProdotti.Split(","c).Length)) & ")"
            End If

            Dim cmdElementi As New OdbcCommand(CommandocercaElementiSQL, DBdata, DBdataTran)
            ' ODBC binds parameters by position, not by name, so the company parameter must be
            ' added first, matching the first ? in the text. The product codes follow in the same
            ' order as the IN list.
            cmdElementi.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            If (CodiciProdotti & "").Trim <> "" Then
                ' Each piece is bound exactly as split, without trimming, so the number of
                ' parameters always equals the number of placeholders built above.
                For Each CodiceProdotto As String In CodiciProdotti.Split(","c)
                    cmdElementi.Parameters.AddWithValue("@PRODOTTO", CodiceProdotto)
                Next
            End If
            Dim daElementi As New OdbcDataAdapter(cmdElementi)
            Dim dtElementi As New DataTable()
            ' Enlisting the command in the caller's transaction lets the read see rows written
            ' earlier in that same transaction.
            daElementi.Fill(dtElementi)

            For Each DaCopiare As DataRow In dtElementi.Rows
                ' CalcolaVariazionePrezzo signals failure by returning -1, so any result of
                ' exactly -1 aborts the whole copy.
                Dim NuovoPrezzoUnitario As Decimal = CalcolaVariazionePrezzo(TipoVariazionePrezzo, Arrotondamento, CType(DaCopiare.Item("PREZZOUNITARIO"), Decimal), VariazionePrezzo, PosizioneDecimaleArrotondamento)
                If NuovoPrezzoUnitario = -1 Then Throw New Exception("er_CalcolaVariazionePrezzo")

                Dim NuovoSconto1 As Decimal = 0
                Dim NuovoSconto2 As Decimal = 0
                Dim NuovoSconto3 As Decimal = 0
                ' The target's information is fetched once per copied row. If no row is selected
                ' this lookup never runs, and the method returns True even when the target key
                ' does not exist.
                Dim InfoListinoTarget As Listino = RecuperaInformazioniListino(DBdata, DBdataTran, ChiaveNuovoListino)
                If InfoListinoTarget.Chiave <= 0 Then Throw New Exception("er_recuperaInformaziniListinoTarget")
                ' When the target list uses a minimum selling price, the three cascaded discounts
                ' are folded into the price and the new row's discounts stay 0. For example, price
                ' 100 with discounts 10, 5 and 0 becomes 100 × 0.90 × 0.95 × 1 = 85.5.
                If InfoListinoTarget.PrezzoMinimoVendita Then
                    NuovoPrezzoUnitario = NuovoPrezzoUnitario * (1 - (Decimal.Parse(DaCopiare!SCONTO1) / 100)) * (1 - (Decimal.Parse(DaCopiare!SCONTO2) / 100)) * (1 - (Decimal.Parse(DaCopiare!SCONTO3) / 100))
                Else
                    ' Aggiungi adds the variation to the source discount (10 + 5 = 15), and
                    ' Sostituisci replaces it (5 whatever the source had). Any other value leaves
                    ' the discounts at 0.
                    Select Case TipoVarSconto
                        Case FunzioniListini.TipoVariazioneSconti.Aggiungi
                            NuovoSconto1 = Decimal.Parse(DaCopiare!SCONTO1) + VarSconto1
                            NuovoSconto2 = Decimal.Parse(DaCopiare!SCONTO2) + VarSconto2
                            NuovoSconto3 = Decimal.Parse(DaCopiare!SCONTO3) + VarSconto3
                        Case FunzioniListini.TipoVariazioneSconti.Sostituisci
                            NuovoSconto1 = VarSconto1
                            NuovoSconto2 = VarSconto2
                            NuovoSconto3 = VarSconto3
                    End Select
                End If
                Dim NuovaProvvAgente As Decimal = 0
                Dim NuovaProvvCapozona As Decimal = 0
                Dim NuovaProvvNegozio As Decimal = 0
                ' Commissions follow the same add-or-replace rule and reuse the discount enum.
                ' They are applied whether or not the target uses a minimum selling price, and any
                ' other value leaves them at 0.
                Select Case TipoVarProvvigioni
                    Case FunzioniListini.TipoVariazioneSconti.Aggiungi
                        NuovaProvvAgente = Decimal.Parse(DaCopiare!PROVVIGIONEAGENTE) + VarProvvigioneAgente
                        NuovaProvvCapozona = Decimal.Parse(DaCopiare!PROVVIGIONECAPOZONA) + VarProvvigioneCapozona
                        NuovaProvvNegozio = Decimal.Parse(DaCopiare!PROVVIGIONENEGOZIO) + VarProvvigioneNegozio
                    Case FunzioniListini.TipoVariazioneSconti.Sostituisci
                        NuovaProvvAgente = VarProvvigioneAgente
                        NuovaProvvCapozona = VarProvvigioneCapozona
                        NuovaProvvNegozio = VarProvvigioneNegozio
                End Select
                ' Product, validity range, unit of measure and price-break data are copied
                ' unchanged; only price, discounts and commissions are recalculated. A key of 0 or
                ' less means the insert failed.
                Dim chiaveRigaInserita As Integer = InserisciRiga_Dati(DBdata, DBdataTran, ChiaveNuovoListino, _
                        DaCopiare!PRODOTTO, DaCopiare!VALIDITADA, DaCopiare!VALIDITAA, DaCopiare!UNITAMISURA, _
                        DaCopiare!NUMEROSCAGLIONE, DaCopiare!QUANTITASCAGLIONE, _
                        NuovoPrezzoUnitario, NuovoSconto1, NuovoSconto2, NuovoSconto3, NuovaProvvAgente, NuovaProvvCapozona, NuovaProvvNegozio, DaCopiare!SCONTOINCONDIZIONATO, DaCopiare!NONCONSIDERARESCONTOINCONDIZIONATO)
                If chiaveRigaInserita <= 0 Then Throw New Exception("er_InserisciRiga_Dati")

                ' Notes are read from the source row's key in Html mode and attached to the newly
                ' inserted row's key.
                Dim Note As ArrayList = RecuperaNoteRigaListino(DBdata, DBdataTran, DaCopiare!CHIAVE, FunzioniCommenti.ModalitaRestituzioneNota.Html)
                For Each n As FunzioniCommenti.Nota In Note
                    If Not InserisciNotaRiga(DBdata, DBdataTran, chiaveRigaInserita, n.Nota) Then Throw New Exception("er_InserisciNotaRiga")
                Next

                ' se si deve copiare le provvigioni alternative
                If IfCopiaProvvigioniAlternative Then
                    ' Alternative commissions are linked to both the target list key and the new
                    ' row key, so the new row needs to exist first.
                    Dim ProvvigioniAlternative As ArrayList = RecuperaProvvigioniAlternative(DBdata, DBdataTran, DaCopiare!CHIAVE)
                    For Each pa As ProvvigioneRiga In ProvvigioniAlternative
                        If Not InserisciProvvigioneRiga(DBdata, DBdataTran, ChiaveNuovoListino, chiaveRigaInserita, pa.Sconto, pa.ProvvigioneAgente, pa.ProvvigioneCapozona, pa.ProvvigioneNegozio) Then Throw New Exception("er_InserisciProvvigioneRiga")
                    Next
                End If

            Next
            ' Reached only when every row succeeded, including the case where no row matched the
            ' filters.
            Return True

        Catch ex As Exception
            ' Logs the error against the current user. No rollback happens here, because the
            ' transaction belongs to the caller.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Standalone entry point that owns the connection and transaction. Committing only on a
    ''' positive key means a failure anywhere in the copy leaves behind neither the new list header
    ''' nor any of its rows. Returns the new list key, or -1.
    ''' </summary>
    Public Function CopiaListino(ByVal ChiaveListinoOrigine As Integer, ByVal NuovoCodice As String, ByVal NuovaDescrizione As String, ByVal NuovoTipoElemento As String, ByVal NuovoCategoriaElemento As String, ByVal NuovoCodiceElemento As String, ByVal NuovoValuta As String, ByVal NuovoCodiceAssociazione As String, ByVal NuovoCodiceConsorzio As String, ByVal NuovoCodiceFaseLavorazione As String, ByVal newSpeciale As Boolean, ByVal NewMagazzino As String, ByVal NuovoPrezzoMinimoVendita As Boolean, _
                                 ByVal VariazionePrezzo As Decimal, ByVal TipoVariazionePrezzo As FunzioniListini.TipoVariazionePrezzo, ByVal Arrotondamento As FunzioniListini.Arrotondamento, ByVal PosizioneDecimaleArrotondamento As Integer, _
                                 ByVal Validita As Integer, ByVal ClasseMerceologica As String, ByVal Marca As String, ByVal FamigliaProd As String, ByVal GruppoProd As String, ByVal DescProdotto As String, _
                                 ByVal VarSconto1 As Decimal, ByVal VarSconto2 As Decimal, ByVal VarSconto3 As Decimal, ByVal TipoVarSconto As FunzioniListini.TipoVariazioneSconti, _
                                 ByVal VarProvvigioneAgente As Decimal, ByVal VarProvvigioneCapozona As Decimal, ByVal VarProvvigioneNegozio As Decimal, ByVal TipoVarProvvigioni As FunzioniListini.TipoVariazioneSconti, _
                                 ByVal IfCopiaProvvigioniAlternative As Boolean, ByVal CodiciProdotti As String) As Integer
        Dim MyPWDataNuovo As New OdbcConnection
        Dim DBdataNuovoTran As OdbcTransaction = Nothing
        Try
            MyPWDataNuovo.ConnectionString = Login.DBAziendaString
            MyPWDataNuovo.Open()
            ' The header creation and every row insert run in this single transaction.
            DBdataNuovoTran = MyPWDataNuovo.BeginTransaction

            ' Passing the connection and transaction first selects the transactional overload,
            ' which returns -1 on its own errors instead of throwing.
            Dim ChiaveNuovoListino As Integer = CopiaListino(MyPWDataNuovo, DBdataNuovoTran, ChiaveListinoOrigine, NuovoCodice, NuovaDescrizione, NuovoTipoElemento, NuovoCategoriaElemento, NuovoCodiceElemento, NuovoValuta, NuovoCodiceAssociazione, NuovoCodiceConsorzio, NuovoCodiceFaseLavorazione, newSpeciale, NewMagazzino, NuovoPrezzoMinimoVendita, VariazionePrezzo, TipoVariazionePrezzo, Arrotondamento, PosizioneDecimaleArrotondamento, Validita, ClasseMerceologica, Marca, FamigliaProd, GruppoProd, DescProdotto, VarSconto1, VarSconto2, VarSconto3, TipoVarSconto, VarProvvigioneAgente, VarProvvigioneCapozona, VarProvvigioneNegozio, TipoVarProvvigioni, IfCopiaProvvigioniAlternative, CodiciProdotti)
            If ChiaveNuovoListino <= 0 Then
                DBdataNuovoTran.Rollback()
            Else
                DBdataNuovoTran.Commit()
            End If

            ' Closed here on success; the Finally block checks the state, so it does not close the
            ' connection a second time.
            MyPWDataNuovo.Close()

            Return ChiaveNuovoListino

        Catch ex As Exception
            ' The transaction is Nothing when opening the connection failed, and then there is
            ' nothing to roll back.
            If DBdataNuovoTran IsNot Nothing Then DBdataNuovoTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        Finally
            If MyPWDataNuovo.State <> ConnectionState.Closed Then MyPWDataNuovo.Close()
        End Try
    End Function

    ''' <summary>
    ''' Creates the new list header with CreaListino, then copies and recalculates the rows as
    ''' CopiaListinoInListinoEsistente does. The minimum-price choice comes from
    ''' NuovoPrezzoMinimoVendita instead of being read from the target. Returns the new key or -1,
    ''' and leaves commit or rollback to the caller.
    ''' </summary>
    Public Function CopiaListino(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveListinoOrigine As Integer, ByVal NuovoCodice As String, ByVal NuovaDescrizione As String, ByVal NuovoTipoElemento As String, ByVal NuovoCategoriaElemento As String, ByVal NuovoCodiceElemento As String, ByVal NuovoValuta As String, ByVal NuovoCodiceAssociazione As String, ByVal NuovoCodiceConsorzio As String, ByVal NuovoCodiceFaseLavorazione As String, ByVal newSpeciale As Boolean, ByVal NewMagazzino As String, ByVal NuovoPrezzoMinimoVendita As Boolean, _
                                 ByVal VariazionePrezzo As Decimal, ByVal TipoVariazionePrezzo As FunzioniListini.TipoVariazionePrezzo, ByVal Arrotondamento As FunzioniListini.Arrotondamento, ByVal PosizioneDecimaleArrotondamento As Integer, _
                                 ByVal Validita As Integer, ByVal ClasseMerceologica As String, ByVal Marca As String, ByVal FamigliaProd As String, ByVal GruppoProd As String, ByVal DescProdotto As String, _
                                 ByVal VarSconto1 As Decimal, ByVal VarSconto2 As Decimal, ByVal VarSconto3 As Decimal, ByVal TipoVarSconto As FunzioniListini.TipoVariazioneSconti, _
                                 ByVal VarProvvigioneAgente As Decimal, ByVal VarProvvigioneCapozona As Decimal, ByVal VarProvvigioneNegozio As Decimal, ByVal TipoVarProvvigioni As FunzioniListini.TipoVariazioneSconti, _
                                 ByVal IfCopiaProvvigioniAlternative As Boolean, ByVal CodiciProdotti As String) As Integer
        Try
            ' These are declared outside the loop, so they are reset explicitly for each row
            ' further down.
            Dim NuovoPrezzoUnitario As Decimal = 0
            Dim Sconto1 As Decimal = 0
            Dim Sconto2 As Decimal = 0
            Dim Sconto3 As Decimal = 0

            Dim chiaveNuovoListino As Integer = CreaListino(DBdata, DBdataTran, NuovoCodice, NuovaDescrizione, NuovoTipoElemento, NuovoCategoriaElemento, NuovoCodiceElemento, NuovoValuta, NuovoCodiceAssociazione, NuovoCodiceConsorzio, NuovoCodiceFaseLavorazione, newSpeciale, NewMagazzino, NuovoPrezzoMinimoVendita)
            ' The header has to exist before any row, because every inserted row and alternative
            ' commission refers to its key.
            If chiaveNuovoListino <= 0 Then Throw New Exception("er_CreaListino")

            ' lettura righe listino di origine
            Dim CommandocercaElementiSQL As String
            ' Same row selection as the existing-list copy: company, source key, validity
            ' containment, then optional attribute filters.
            CommandocercaElementiSQL = "SELECT * FROM vl_listin_prod WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND CHIAVELISTINO=" & ChiaveListinoOrigine
            CommandocercaElementiSQL = CommandocercaElementiSQL & " AND VALIDITADA<=" & Validita
            CommandocercaElementiSQL = CommandocercaElementiSQL & " AND VALIDITAA>=" & Validita
            If (ClasseMerceologica & "").Trim <> "" Then CommandocercaElementiSQL = CommandocercaElementiSQL & " AND CLASSEMERCEOLOGICA='" & Utility.ValidateString((ClasseMerceologica & "").Trim, TelnoVan.TelnoVan.MatchType.SQL) & "'"
            If (Marca & "").Trim <> "" Then CommandocercaElementiSQL = CommandocercaElementiSQL & " AND MARCA='" & Utility.ValidateString((Marca & "").Trim, TelnoVan.TelnoVan.MatchType.SQL) & "'"
            If (FamigliaProd & "").Trim <> "" Then CommandocercaElementiSQL = CommandocercaElementiSQL & " AND FAMIGLIA='" & Utility.ValidateString((FamigliaProd & "").Trim, TelnoVan.TelnoVan.MatchType.SQL) & "'"
            If (GruppoProd & "").Trim <> "" Then CommandocercaElementiSQL = CommandocercaElementiSQL & " AND GRUPPO='" & Utility.ValidateString((GruppoProd & "").Trim, TelnoVan.TelnoVan.MatchType.SQL) & "'"
            If (DescProdotto & "").Trim <> "" Then CommandocercaElementiSQL = CommandocercaElementiSQL & " AND DESCPROD like '%" & Utility.ValidateString((DescProdotto & "").Trim, TelnoVan.TelnoVan.MatchType.SQL) & "%'"
            If (CodiciProdotti & "").Trim <> "" Then
                ' The placeholder count follows the number of comma-separated pieces, and the loop
                ' below binds one value per piece in the same order.
                CommandocercaElementiSQL = CommandocercaElementiSQL & " AND PRODOTTO IN (" & String.Join(",", Enumerable.Repeat("?", CodiciProdotti.Split(","c).Length)) & ")"
            End If

            Dim cmdElementi As New OdbcCommand(CommandocercaElementiSQL, DBdata, DBdataTran)
            ' The company value binds to the first ? because ODBC parameters are positional.
            cmdElementi.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            If (CodiciProdotti & "").Trim <> "" Then
                For Each CodiceProdotto As String In CodiciProdotti.Split(","c)
                    cmdElementi.Parameters.AddWithValue("@PRODOTTO", CodiceProdotto)
                Next
            End If
            Dim daElementi As New OdbcDataAdapter(cmdElementi)
            Dim dtElementi As New DataTable()
            daElementi.Fill(dtElementi)

            For Each DaCopiare As DataRow In dtElementi.Rows
                ' A return value of -1 from CalcolaVariazionePrezzo is treated as a failure and
                ' aborts the copy.
                NuovoPrezzoUnitario = CalcolaVariazionePrezzo(TipoVariazionePrezzo, Arrotondamento, CType(DaCopiare.Item("PREZZOUNITARIO"), Decimal), VariazionePrezzo, PosizioneDecimaleArrotondamento)
                If NuovoPrezzoUnitario = -1 Then
                    Throw New Exception("er_CalcolaVariazionePrezzo")
                End If

                ' Resetting per row stops a previous row's discounts from carrying over when
                ' TipoVarSconto matches neither case.
                Sconto1 = 0
                Sconto2 = 0
                Sconto3 = 0
                ' This is the same flag that was just given to CreaListino for the new header, so
                ' the discounts are folded into the price exactly when the new list uses a minimum
                ' selling price. For example, 200 with discounts 20, 0 and 0 gives 160.
                If NuovoPrezzoMinimoVendita Then
                    NuovoPrezzoUnitario = NuovoPrezzoUnitario * (1 - (Decimal.Parse(DaCopiare!SCONTO1) / 100)) * (1 - (Decimal.Parse(DaCopiare!SCONTO2) / 100)) * (1 - (Decimal.Parse(DaCopiare!SCONTO3) / 100))
                Else
                    Select Case TipoVarSconto
                        Case FunzioniListini.TipoVariazioneSconti.Aggiungi
                            Sconto1 = Decimal.Parse(DaCopiare!SCONTO1) + VarSconto1
                            Sconto2 = Decimal.Parse(DaCopiare!SCONTO2) + VarSconto2
                            Sconto3 = Decimal.Parse(DaCopiare!SCONTO3) + VarSconto3
                        Case FunzioniListini.TipoVariazioneSconti.Sostituisci
                            Sconto1 = VarSconto1
                            Sconto2 = VarSconto2
                            Sconto3 = VarSconto3
                    End Select
                End If
                Dim NuovaProvvAgente As Decimal = 0
                Dim NuovaProvvCapozona As Decimal = 0
                Dim NuovaProvvNegozio As Decimal = 0
                ' Commissions are added to or replaced in every row, independently of the
                ' minimum-price flag; an unmatched type leaves them at 0.
                Select Case TipoVarProvvigioni
                    Case FunzioniListini.TipoVariazioneSconti.Aggiungi
                        NuovaProvvAgente = Decimal.Parse(DaCopiare!PROVVIGIONEAGENTE) + VarProvvigioneAgente
                        NuovaProvvCapozona = Decimal.Parse(DaCopiare!PROVVIGIONECAPOZONA) + VarProvvigioneCapozona
                        NuovaProvvNegozio = Decimal.Parse(DaCopiare!PROVVIGIONENEGOZIO) + VarProvvigioneNegozio
                    Case FunzioniListini.TipoVariazioneSconti.Sostituisci
                        NuovaProvvAgente = VarProvvigioneAgente
                        NuovaProvvCapozona = VarProvvigioneCapozona
                        NuovaProvvNegozio = VarProvvigioneNegozio
                End Select
                ' Every row goes under the key just created, keeping the source row's product,
                ' validity, unit and price-break values.
                Dim chiaveRigaInserita As Integer = InserisciRiga_Dati(DBdata, DBdataTran, chiaveNuovoListino, _
                        DaCopiare!PRODOTTO, DaCopiare!VALIDITADA, DaCopiare!VALIDITAA, DaCopiare!UNITAMISURA, _
                        DaCopiare!NUMEROSCAGLIONE, DaCopiare!QUANTITASCAGLIONE, _
                        NuovoPrezzoUnitario, Sconto1, Sconto2, Sconto3, NuovaProvvAgente, NuovaProvvCapozona, NuovaProvvNegozio, DaCopiare!SCONTOINCONDIZIONATO, DaCopiare!NONCONSIDERARESCONTOINCONDIZIONATO)
                If chiaveRigaInserita <= 0 Then Throw New Exception("er_InserisciRiga_Dati")

                ' Notes are looked up by the source row's CHIAVE and written to the new row's key.
                Dim Note As ArrayList = RecuperaNoteRigaListino(DBdata, DBdataTran, DaCopiare!CHIAVE, FunzioniCommenti.ModalitaRestituzioneNota.Html)
                For Each n As FunzioniCommenti.Nota In Note
                    If Not InserisciNotaRiga(DBdata, DBdataTran, chiaveRigaInserita, n.Nota) Then Throw New Exception("er_InserisciNotaRiga")
                Next

                ' se si deve copiare le provvigioni alternative
                If IfCopiaProvvigioniAlternative Then
                    ' Only runs when the caller asks for it; otherwise the new rows have no
                    ' alternative commissions.
                    Dim ProvvigioniAlternative As ArrayList = RecuperaProvvigioniAlternative(DBdata, DBdataTran, DaCopiare!CHIAVE)
                    For Each pa As ProvvigioneRiga In ProvvigioniAlternative
                        If Not InserisciProvvigioneRiga(DBdata, DBdataTran, chiaveNuovoListino, chiaveRigaInserita, pa.Sconto, pa.ProvvigioneAgente, pa.ProvvigioneCapozona, pa.ProvvigioneNegozio) Then Throw New Exception("er_InserisciProvvigioneRiga")
                    Next
                End If

            Next
            ' Returning the key without committing lets the caller group further work into the
            ' same transaction.
            Return chiaveNuovoListino
        Catch ex As Exception
            ' On any error the header and the rows already inserted are still pending in the
            ' caller's transaction, and it is the caller's rollback that removes them.
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Opens two connections on the company database and delegates to the overload that takes
    ''' connections, passing every filter plus ChiaveTask and Count through unchanged. Returns that
    ''' overload's string, or "er_ControllaSpostaValidita" after logging an exception.
    ''' </summary>
    Public Function ControllaSpostaValidita(ByVal ChiaveListino As Integer, ByVal Validita As Integer, ByVal NuovaValiditaDa As Integer, ByVal NuovaValiditaA As Integer, ByVal ClasseMerceologica As String, ByVal Marca As String, ByVal FamigliaProd As String, ByVal GruppoProd As String, ByVal DescProdotto As String, ByVal CodiciProdotti As String, ByVal ChiaveTask As Integer, ByRef Count As Integer) As String
        Dim MyPWData As New OdbcConnection
        Dim MyPWDataTemp As New OdbcConnection
        Try
            MyPWData.ConnectionString = Login.DBAziendaString
            MyPWData.Open()
            MyPWDataTemp.ConnectionString = Login.DBAziendaString
            MyPWDataTemp.Open()

            ' Passed as Nothing; no transaction is opened here, and this wrapper neither commits
            ' nor rolls back.
            Dim DBdataTran As OdbcTransaction = Nothing
            ' Count is ByRef in both signatures, so whatever the overload assigns reaches this
            ' method's caller.
            Dim RitornoFunzione As String = ControllaSpostaValidita(MyPWData, MyPWDataTemp, DBdataTran, ChiaveListino, Validita, NuovaValiditaDa, NuovaValiditaA, ClasseMerceologica, Marca, FamigliaProd, GruppoProd, DescProdotto, CodiciProdotti, ChiaveTask, Count)

            MyPWDataTemp.Close()
            MyPWData.Close()

            Return RitornoFunzione

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "er_ControllaSpostaValidita"
        Finally
            ' Closes whichever connection is still open when an exception skipped the normal
            ' closes above.
            If MyPWDataTemp.State <> ConnectionState.Closed Then MyPWDataTemp.Close()
            If MyPWData.State <> ConnectionState.Closed Then MyPWData.Close()
        End Try
    End Function
End Class
