' Stages sales invoice rows "in transit" in the table dt_fatven_tran. It inserts a row with
' hand-built SQL, deletes one row or every row for a holder and causal code, changes a row, and
' computes a row's discounted price. Most operations come as a pair of overloads. The outer one
' opens its own ODBC connection from Login.DBAziendaString, starts a transaction, calls the inner
' overload and then commits or rolls back. The inner one runs inside the caller's connection and
' transaction and reports failure by logging and returning False or -1 instead of throwing.
' Deleting a row first removes its notes and packaging records, then the row itself.
Imports PWKernel
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan

Namespace Global.PWKernel
Partial Public Class FunzioniFattureVendita

    ''' <summary>
    ''' Inserts one staging row and returns its key, 0 if the key cannot be read back, or -1 after
    ''' logging any exception. It never commits or rolls back: the caller owns DBdata and DBdataTran
    ''' and must decide what to do with the transaction when -1 comes back. Every value is spliced
    ''' into one SQL text rather than bound as a parameter, so each text value goes through
    ''' Utility.ValidateString or quote doubling before concatenation.
    ''' </summary>
    Private Function InserisciRigaFatturaVenditaInTransito_Dati(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRigaDDT As Integer _
                                                        , ByVal ChiaveDDT As Integer _
                                                        , ByVal CausaleVendita As String _
                                                        , ByVal Magazzino As String _
                                                        , ByVal Intestatario As String _
                                                        , ByVal ClienteFatturazione As String _
                                                        , ByVal ClienteSpedizione As String _
                                                        , ByVal IndirizzoAlternativo As String _
                                                        , ByVal Valuta As String _
                                                        , ByVal DataConsegnaRichiesta As Integer _
                                                        , ByVal TipoProdotto As String _
                                                        , ByVal TipoRiga As TelnoVan.TelnoVan.TipoRigaCicloAttivo _
                                                        , ByVal Prodotto As String _
                                                        , ByVal UnitaMisura As String _
                                                        , ByVal Quantita As Decimal _
                                                        , ByVal Prezzo As Decimal _
                                                        , ByVal Sconto1 As Decimal _
                                                        , ByVal Sconto2 As Decimal _
                                                        , ByVal Sconto3 As Decimal _
                                                        , ByVal Sconto4 As Decimal _
                                                        , ByVal Sconto5 As Decimal _
                                                        , ByVal Sconto6 As Decimal _
                                                        , ByVal Sconto7 As Decimal _
                                                        , ByVal Sconto8 As Decimal _
                                                        , ByVal Sconto9 As Decimal _
                                                        , ByVal ScontoNC As Decimal _
                                                        , ByVal Riferimenti As String _
                                                        , ByVal DataRiferimenti As Integer _
                                                        , ByVal ChiaveOrdineVendita As Integer _
                                                        , ByVal ChiaveRigaOrdineVendita As Integer _
                                                        , ByVal CodiceIva As String _
                                                        , ByVal Peso As Decimal _
                                                        , ByVal Colli As Decimal _
                                                        , ByVal Capozona As String _
                                                        , ByVal ProvvigioneCapozona As Decimal _
                                                        , ByVal Agente As String _
                                                        , ByVal ProvvigioneAgente As Decimal _
                                                        , ByVal Negozio As String _
                                                        , ByVal ProvvigioneNegozio As Decimal _
                                                        , ByVal Promozione As Integer _
                                                        , ByVal DistintaBase As String _
                                                        , ByVal Coupon As Integer _
                                                        , ByVal Omaggio As Boolean _
                                                        , ByVal DescProdotto As String _
                                                        , ByVal CentroDiCosto As String _
                                                        , ByVal VoceDiCosto As String _
                                                        , ByVal ContoStandard As String _
                                                        , ByVal Kkit As Integer _
                                                        , ByVal Commessa As String _
                                                        , ByVal UMVendita As String _
                                                        , ByVal QuantitaVendita As Decimal _
                                                        , ByVal PrezzoVendita As Decimal _
                                                        , ByVal MadeIn As String _
                                                        , ByVal OriPrefEu As FunzioniProdotti.OriginePreferenziale _
                                                        , ByVal ProporzionaValoreSuFatt As Decimal) As Integer
        Try
            ' Descriptive rows, including the descriptive article-header kind, always get quantity
            ' 1 whatever the caller passed. A descriptive row sent with quantity 0 or 5 is stored
            ' with 1.
            If TipoRiga = TipoRigaCicloAttivo.Descrittiva OrElse TipoRiga = TipoRigaCicloAttivo.DescrittivaIntestazioneArticolo Then
                Quantita = 1
            End If

            Dim SQLString As String
            ' The column list and the VALUES list are matched purely by position. Adding, removing
            ' or reordering a column means making the same change at the same place in the values
            ' below, or every later value shifts into the wrong column.
            SQLString = "INSERT INTO dt_fatven_tran (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,"
            SQLString = SQLString & "TIPOPRODOTTO,INTESTATARIO,CLIENTEFATTURAZIONE,CLIENTESPEDIZIONE,INDIRIZZOALTERNATIVO,VALUTA,DATACREAZIONERIGA,CAUSALE,MAGAZZINO,"
            SQLString = SQLString & "DATACONSEGNARICHIESTA,CODICEARTICOLO,DESCRIZIONEARTICOLO,TIPORIGA,UM,QUANTITA,PREZZO,"
            SQLString = SQLString & "SCONTO1,SCONTO2,SCONTO3,SCONTO4,SCONTO5,SCONTO6,SCONTO7,SCONTO8,SCONTO9,SCONTONC,"
            SQLString = SQLString & "RIFERIMENTICLIENTE,DATARIFERIMENTICLIENTE,CODICEIVA,CHIAVEORDINE,CHIAVERIGAORDINE,CHIAVEDDT,CHIAVERIGADDT,PESO,COLLI,"
            SQLString = SQLString & "CAPOZONA,PROVVIGIONECAPOZONA,AGENTE,PROVVIGIONEAGENTE,NEGOZIO,PROVVIGIONENEGOZIO,PROMOZIONE,DISTINTABASE,COUPON,OMAGGIO,CENTRODICOSTO,VOCEDICOSTO,CONTOSTANDARD,KKIT,COMMESSA,"
            SQLString = SQLString & "UMVEN,QTAVEN,PRZVEN,MADEIN,ORIPREFEU,PROPORZIONAVALORESUFATT)"
            ' The bookkeeping columns are filled from the session. INUSE is 0, USERINUSE is the
            ' session ID and PRGINUSE is empty. PWDATA is the database's CURRENT_TIMESTAMP, and
            ' user and application have single quotes doubled. USERINUSE matters beyond auditing,
            ' because the key read-back after the insert filters on it.
            SQLString = SQLString + " VALUES(0,'" & (Login.SessionID & "").Replace("'", "''") & "','',CURRENT_TIMESTAMP,'" & (Login.Utente & "").Replace("'", "''") & "','" & (Login.ApplicazioneDelTab & "").Replace("'", "''") & "',"
            SQLString = SQLString + "'" & Utility.ValidateString(Login.Azienda, MatchType.AlphanumericOnly) & "','',"
            ' The new key is worked out inside the INSERT itself as the highest existing CHIAVE
            ' plus one, or 1 when the table is empty. With a current maximum of 41 the new row
            ' gets 42. The alias NEWK lets the subquery read the same table the statement inserts
            ' into.
            SQLString = SQLString + "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_fatven_tran AS NEWK),"
            SQLString = SQLString + "'" & Utility.ValidateString(TipoProdotto, MatchType.AlphanumericOnly) & "',"
            SQLString = SQLString + "'" & Utility.ValidateString(Intestatario, MatchType.AlphanumericOnly) & "',"
            SQLString = SQLString + "'" & Utility.ValidateString(ClienteFatturazione, MatchType.AlphanumericOnly) & "',"
            SQLString = SQLString + "'" & Utility.ValidateString(ClienteSpedizione, MatchType.AlphanumericOnly) & "',"
            SQLString = SQLString + "'" & Utility.ValidateString(IndirizzoAlternativo, MatchType.AlphanumericOnly) & "',"
            SQLString = SQLString + "'" & Utility.ValidateString(Valuta, MatchType.AlphanumericOnly) & "',"
            ' The creation date comes from the application server's local clock, not the
            ' database's. It is written unquoted as an eight-digit year-month-day number, unlike
            ' PWDATA, which uses the database timestamp.
            SQLString = SQLString + Date.Now.ToString("yyyyMMdd") & ","
            SQLString = SQLString + "'" & Utility.ValidateString(CausaleVendita, MatchType.AlphanumericOnly) & "',"
            SQLString = SQLString + "'" & Utility.ValidateString(Magazzino, MatchType.AlphanumericOnly) & "',"
            SQLString = SQLString + CStr(DataConsegnaRichiesta) & ","
            SQLString = SQLString + "'" & Utility.ValidateString(Prodotto, MatchType.AlphanumericOnly) & "',"
            SQLString = SQLString + "'" & Utility.ValidateString(DescProdotto, MatchType.AlphanumericOnly) & "',"
            ' The row type enum is concatenated straight into a quoted literal, with no
            ' validation.
            SQLString = SQLString + "'" & TipoRiga & "',"
            SQLString = SQLString + "'" & Utility.ValidateString(UnitaMisura, MatchType.AlphanumericOnly) & "',"
            ' Each decimal is rounded to 6 places, and any comma in its text becomes a dot, so a
            ' comma-decimal culture still yields a valid SQL number. For example, 12.3456789
            ' rounds to 12.345679, and a culture that prints "12,345679" is rewritten to
            ' 12.345679.
            SQLString = SQLString & Math.Round(Quantita, 6).ToString.Replace(",", ".") & ","
            SQLString = SQLString & Math.Round(Prezzo, 6).ToString.Replace(",", ".") & ","
            SQLString = SQLString & Math.Round(Sconto1, 6).ToString.Replace(",", ".") & ","
            SQLString = SQLString & Math.Round(Sconto2, 6).ToString.Replace(",", ".") & ","
            SQLString = SQLString & Math.Round(Sconto3, 6).ToString.Replace(",", ".") & ","
            SQLString = SQLString & Math.Round(Sconto4, 6).ToString.Replace(",", ".") & ","
            SQLString = SQLString & Math.Round(Sconto5, 6).ToString.Replace(",", ".") & ","
            SQLString = SQLString & Math.Round(Sconto6, 6).ToString.Replace(",", ".") & ","
            SQLString = SQLString & Math.Round(Sconto7, 6).ToString.Replace(",", ".") & ","
            SQLString = SQLString & Math.Round(Sconto8, 6).ToString.Replace(",", ".") & ","
            SQLString = SQLString & Math.Round(Sconto9, 6).ToString.Replace(",", ".") & ","
            SQLString = SQLString & Math.Round(ScontoNC, 6).ToString.Replace(",", ".") & ","
            ' The customer reference is filtered with AlphabeticWithAccents, unlike the other text
            ' fields, which use AlphanumericOnly. The VAT code just below only gets its single
            ' quotes doubled.
            SQLString = SQLString + "'" + Utility.ValidateString(Riferimenti, MatchType.AlphabeticWithAccents) + "',"
            ' The reference date and the order and DDT keys below are written as plain unquoted
            ' integers. Callers pass 0 when there is no link.
            SQLString = SQLString & DataRiferimenti & ","
            SQLString = SQLString + "'" + (CodiceIva & "").Replace("'", "''") + "',"
            SQLString = SQLString & ChiaveOrdineVendita & ","
            SQLString = SQLString & ChiaveRigaOrdineVendita & ","
            SQLString = SQLString & ChiaveDDT & ","
            SQLString = SQLString & ChiaveRigaDDT & ","
            ' Weight and package count are not rounded, unlike the other decimals. Only the
            ' comma-to-dot swap is applied, so they keep full precision.
            SQLString = SQLString & Peso.ToString.Replace(",", ".") & ","
            SQLString = SQLString & Colli.ToString.Replace(",", ".") & ","
            SQLString = SQLString + "'" & Utility.ValidateString(Capozona, MatchType.AlphanumericOnly) & "',"
            SQLString = SQLString & Math.Round(ProvvigioneCapozona, 6).ToString.Replace(",", ".") & ","
            SQLString = SQLString + "'" & Utility.ValidateString(Agente, MatchType.AlphanumericOnly) & "',"
            SQLString = SQLString & Math.Round(ProvvigioneAgente, 6).ToString.Replace(",", ".") & ","
            SQLString = SQLString + "'" & Utility.ValidateString(Negozio, MatchType.AlphanumericOnly) & "',"
            ' In this one line, promotion goes in unquoted and the bill of materials code only
            ' gets its quotes doubled. Coupon, although an Integer, is written inside quotes.
            SQLString = SQLString & Math.Round(ProvvigioneNegozio, 6).ToString.Replace(",", ".") & "," & Promozione & ",'" & (DistintaBase & "").Replace("'", "''") & "','" & Coupon & "',"
            ' The gift flag is stored as the integer that Utility.Convert_BooleanToInt returns for
            ' the Boolean.
            SQLString = SQLString & Utility.Convert_BooleanToInt(Omaggio) & ","
            SQLString = SQLString + "'" & Utility.ValidateString(CentroDiCosto, MatchType.AlphanumericOnly) & "',"
            SQLString = SQLString + "'" & Utility.ValidateString(VoceDiCosto, MatchType.AlphanumericOnly) & "',"
            SQLString = SQLString + "'" & Utility.ValidateString(ContoStandard, MatchType.AlphanumericOnly) & "',"
            SQLString = SQLString & Kkit & ","
            ' Job, sales unit and origin country are trimmed before validation, so a value made
            ' only of spaces ends up empty. A Nothing value becomes empty through the & ""
            ' concatenation.
            SQLString = SQLString + "'" & Utility.ValidateString((Commessa & "").Trim(), MatchType.AlphanumericOnly) & "',"
            SQLString = SQLString + "'" & Utility.ValidateString((UMVendita & "").Trim(), MatchType.AlphanumericOnly) & "',"
            SQLString = SQLString + Math.Round(QuantitaVendita, 6).ToString.Replace(",", ".") & ","
            SQLString = SQLString + Math.Round(PrezzoVendita, 6).ToString.Replace(",", ".") & ","
            SQLString = SQLString + "'" & Utility.ValidateString((MadeIn & "").Trim(), MatchType.AlphanumericOnly) & "',"
            ' The preferential origin is stored as the enum's integer value, so renumbering that
            ' enum changes the meaning of rows already stored.
            SQLString = SQLString & CInt(OriPrefEu) & ","
            SQLString = SQLString + Math.Round(ProporzionaValoreSuFatt, 6).ToString.Replace(",", ".")
            SQLString = SQLString + ")"
            Dim MyCMD As OdbcCommand
            MyCMD = New OdbcCommand(SQLString, DBdata, DBdataTran)
            ' Exactly one affected row counts as success. Any other count is turned into an
            ' exception, so the method returns -1.
            If MyCMD.ExecuteNonQuery() <> 1 Then Throw New Exception("ER_InserisciRigaFatturaVenditaInTransito_Dati")

            Dim Chiave As Integer = 0
            ' The new key is read back as the highest CHIAVE carrying this session's ID. The query
            ' runs inside the same transaction, so it sees the row just inserted even though it is
            ' uncommitted. The result is correct only while this session's newest row has the
            ' highest key among its rows.
            SQLString = "SELECT MAX(CHIAVE) FROM dt_fatven_tran WHERE USERINUSE='" & (Login.SessionID & "").Replace("'", "''") & "'"
            MyCMD = New OdbcCommand(SQLString, DBdata, DBdataTran)
            ' A NULL or DBNull scalar concatenated with an empty string becomes an empty string,
            ' so a missing result is easy to test below.
            Dim Chia As String = MyCMD.ExecuteScalar() & ""

            ' When nothing comes back, the key stays 0. Callers therefore have to treat both 0 and
            ' -1 as failure, not only -1.
            If Chia <> "" Then Chiave = Integer.Parse(Chia)

            Return Chiave
        Catch ex As Exception
            ' The exception is logged under the current user and swallowed. The transaction stays
            ' open with whatever was already executed, and the caller must roll back.
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Deletes one staging row, with its notes and packaging, in a transaction of its own.
    ''' Everything is committed together, or nothing is if any step fails.
    ''' </summary>
    Public Function EliminaRigaFatturaVenditaInTransito(ByVal Chiave As Integer) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            ' The inner overload reports failure by returning False, not by throwing. Turning that
            ' into an exception sends control to the Catch block so the whole deletion is rolled
            ' back.
            If Not EliminaRigaFatturaVenditaInTransito(DBdata, DBdataTran, Chiave) Then Throw New Exception("er_EliminaRigaDDTVenditaInTransito")

            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            ' The transaction is Nothing when the failure happened while opening the connection or
            ' beginning the transaction, so there is nothing to roll back then.
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' The Finally block closes the connection on every path that left it open, for example
            ' when Commit throws after a successful delete. After the normal close in the Try
            ' block, the state is Closed and nothing more happens.
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Deletes one staging row inside the caller's transaction, children first. Notes come first,
    ''' then packaging records, then the row itself. Returns False after logging on the first
    ''' failure and leaves any deletions already made pending in the transaction, so the caller must
    ''' roll back to undo a partial cascade.
    ''' </summary>
    Public Function EliminaRigaFatturaVenditaInTransito(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer) As Boolean
        Try
            Dim RigaFatturaInTransito As RigaFatturaInTransito = RecuperaRigaFatturaVendita_InTransito(DBdata, DBdataTran, Chiave, True, FunzioniCommenti.ModalitaRestituzioneNota.Html)
            ' A returned object with a key of 0 or less is how the retrieval signals that no row
            ' has that key. Deleting a key that does not exist therefore fails here, before any
            ' child record is touched.
            If RigaFatturaInTransito.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaFatturaVendita_InTransito_" & Chiave)
            ' ListaNote can be Nothing, in which case no notes are deleted and the method goes
            ' straight on to packaging.
            If Not RigaFatturaInTransito.ListaNote Is Nothing Then
                For Each NotaExtended As FunzioniCommenti.Nota In RigaFatturaInTransito.ListaNote
                    If Not EliminaNotaRigaInTransito(DBdata, DBdataTran, NotaExtended.Chiave) Then Throw New Exception("er_EliminaNotaRigaInTransito_" & NotaExtended.Chiave)
                Next
            End If
            ' Packaging is looked up by the row key. An empty list skips the loop, but a failed
            ' deletion of any one packaging record stops the whole deletion.
            Dim ImballiRigaFatturaInTransito As ArrayList = RecuperaImballiRigaFatturaInTransito(DBdata, DBdataTran, Chiave)
            For Each ImballoRigaFatturaInTransito As ImballoRigaFatturaInTransito In ImballiRigaFatturaInTransito
                If Not EliminaImballoRigaFatturaInTransito(DBdata, DBdataTran, ImballoRigaFatturaInTransito.Chiave, False) Then Throw New Exception("er_EliminaImballoRigaFatturaInTransito")
            Next

            Dim Filtri As New Specialized.StringCollection
            Filtri.Add("CHIAVE=" & Chiave)
            ' The delete filters on CHIAVE alone and must report exactly one deleted row. Zero
            ' rows, for example because another session already deleted it, counts as failure.
            If Utility.DeleteRecord(DBdata, DBdataTran, "dt_fatven_tran", Filtri) <> 1 Then Throw New Exception("er_EliminaRigaFatturaVenditaInTransito")

            Return True
        Catch ex As Exception
            ' Logged and swallowed. Notes and packaging may already be deleted in the open
            ' transaction at this point.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Removes every staging row for one holder and causal code in a single transaction of its own,
    ''' so a failure on any row rolls back all of them.
    ''' </summary>
    Public Function EliminaRigheFatturaVenditaInTransito(ByVal Intestatario As String _
                                                         , ByVal Causale As String) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            ' The inner result is turned into an exception so that any row that cannot be deleted
            ' triggers a rollback of the whole batch.
            If Not EliminaRigheFatturaVenditaInTransito(DBdata, DBdataTran, Intestatario, Causale) Then Throw New Exception("er_EliminaRigheFatturaVenditaInTransito")

            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            ' Nothing is rolled back when the connection or the transaction never started.
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Lists the staging rows for the holder and causal code, then deletes each one in the caller's
    ''' transaction through the single-row overload, so each row's notes and packaging go with it.
    ''' It stops at the first failure. An empty list deletes nothing and still returns True.
    ''' </summary>
    Public Function EliminaRigheFatturaVenditaInTransito(ByRef DBdata As OdbcConnection _
                                                         , ByRef DBdataTran As OdbcTransaction _
                                                         , ByVal Intestatario As String _
                                                         , ByVal Causale As String) As Boolean
        Try
            Dim RigheFatturaVenditaInTransito As ArrayList = RecuperaRigheFattureVenditaInTransito(DBdata, DBdataTran, Intestatario, Causale, False, FunzioniCommenti.ModalitaRestituzioneNota.Html, "")
            For Each RigaFatturaVenditaInTransito As RigaFatturaInTransito In RigheFatturaVenditaInTransito
                ' Each deletion reloads its row by key before deleting it.
                If Not EliminaRigaFatturaVenditaInTransito(DBdata, DBdataTran, RigaFatturaVenditaInTransito.Chiave) Then Throw New Exception("er_EliminaRigaFatturaVenditaInTransito")
            Next

            Return True
        Catch ex As Exception
            ' Rows deleted before the failure stay deleted in the transaction until the caller
            ' rolls back.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Applies the nine discounts in cascade. Each non-zero percentage is taken off the price
    ''' already reduced by the ones before it, so discounts compound instead of adding up. Price 100
    ''' with Sconto1 = 10 and Sconto2 = 5 gives 100 → 90 → 85.5, not 85. ScontoNC is not used here.
    ''' A gift row, or a price of 0, always yields 0. A negative percentage raises the price: -10 on
    ''' 100 gives 110. On an exception, such as a Decimal overflow, it logs and returns 0, which
    ''' looks the same as a gift row.
    ''' </summary>
    Public Function CalcolaPrezzoScontatoRigaFatturaInTransito(ByVal RigaFatturaInTransito As RigaFatturaInTransito) As Decimal
        Try
            Dim PrezzoScontato As Decimal = 0
            ' Gift rows skip all the arithmetic and keep the initial value of 0, whatever their
            ' stored price.
            If Not RigaFatturaInTransito.Omaggio Then
                PrezzoScontato = RigaFatturaInTransito.Prezzo
                ' With a zero price every discount would still give zero, so the cascade is
                ' skipped.
                If PrezzoScontato <> 0 Then
                    ' Rounding is not applied between steps, so the result can carry many decimal
                    ' places. For example, 85.5 minus 3% gives 82.935.
                    If RigaFatturaInTransito.Sconto1 <> 0 Then PrezzoScontato = PrezzoScontato - (PrezzoScontato * RigaFatturaInTransito.Sconto1) / 100
                    If RigaFatturaInTransito.Sconto2 <> 0 Then PrezzoScontato = PrezzoScontato - (PrezzoScontato * RigaFatturaInTransito.Sconto2) / 100
                    If RigaFatturaInTransito.Sconto3 <> 0 Then PrezzoScontato = PrezzoScontato - (PrezzoScontato * RigaFatturaInTransito.Sconto3) / 100
                    If RigaFatturaInTransito.Sconto4 <> 0 Then PrezzoScontato = PrezzoScontato - (PrezzoScontato * RigaFatturaInTransito.Sconto4) / 100
                    If RigaFatturaInTransito.Sconto5 <> 0 Then PrezzoScontato = PrezzoScontato - (PrezzoScontato * RigaFatturaInTransito.Sconto5) / 100
                    If RigaFatturaInTransito.Sconto6 <> 0 Then PrezzoScontato = PrezzoScontato - (PrezzoScontato * RigaFatturaInTransito.Sconto6) / 100
                    If RigaFatturaInTransito.Sconto7 <> 0 Then PrezzoScontato = PrezzoScontato - (PrezzoScontato * RigaFatturaInTransito.Sconto7) / 100
                    If RigaFatturaInTransito.Sconto8 <> 0 Then PrezzoScontato = PrezzoScontato - (PrezzoScontato * RigaFatturaInTransito.Sconto8) / 100
                    If RigaFatturaInTransito.Sconto9 <> 0 Then PrezzoScontato = PrezzoScontato - (PrezzoScontato * RigaFatturaInTransito.Sconto9) / 100
                End If
            End If
            Return PrezzoScontato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Updates one staging row in a transaction of its own and commits only if the inner overload
    ''' reports success. The row type is not a parameter, because the inner overload takes it from
    ''' the stored row.
    ''' </summary>
    Public Function ModificaRigaFatturaVenditaInTransito(ByVal ChiaveRiga As Integer _
                                                         , ByVal CodiceProdotto As String _
                                                         , ByVal Quantita As Decimal _
                                                         , ByVal Prezzo As Decimal _
                                                         , ByVal Sconto1 As Decimal _
                                                         , ByVal Sconto2 As Decimal _
                                                         , ByVal Sconto3 As Decimal _
                                                         , ByVal Sconto4 As Decimal _
                                                         , ByVal Sconto5 As Decimal _
                                                         , ByVal Sconto6 As Decimal _
                                                         , ByVal Sconto7 As Decimal _
                                                         , ByVal Sconto8 As Decimal _
                                                         , ByVal Sconto9 As Decimal _
                                                         , ByVal ScontoNc As Decimal _
                                                         , ByVal CodiceIva As String _
                                                         , ByVal Capozona As String _
                                                         , ByVal ProvvigioneCapozona As Decimal _
                                                         , ByVal Agente As String _
                                                         , ByVal ProvvigioneAgente As Decimal _
                                                         , ByVal Negozio As String _
                                                         , ByVal ProvvigioneNegozio As Decimal _
                                                         , ByVal RiferimentiCliente As String _
                                                         , ByVal DataRiferimentiCliente As Integer _
                                                         , ByVal Omaggio As Boolean _
                                                         , ByVal DescProdotto As String _
                                                         , ByVal Promozione As Integer _
                                                         , ByVal CentroDiCosto As String _
                                                         , ByVal VoceDiCosto As String _
                                                         , ByVal ContoStandard As String _
                                                         , ByVal UMVendita As String _
                                                         , ByVal QuantitaVendita As Decimal _
                                                         , ByVal PrezzoVendita As Decimal _
                                                         , ByVal Commessa As String) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            ' The arguments are passed on in the same order as the inner overload's parameters.
            ' Because almost all of them are Decimal or String, swapping two adjacent ones still
            ' compiles, so order changes must be made in both signatures together.
            If Not ModificaRigaFatturaVenditaInTransito(DBdata, DBdataTran, ChiaveRiga, CodiceProdotto, Quantita, Prezzo, Sconto1, Sconto2, Sconto3, Sconto4, Sconto5, Sconto6, Sconto7, Sconto8, Sconto9, ScontoNc, CodiceIva, Capozona, ProvvigioneCapozona, Agente, ProvvigioneAgente, Negozio, ProvvigioneNegozio, RiferimentiCliente, DataRiferimentiCliente, Omaggio, DescProdotto, Promozione, CentroDiCosto, VoceDiCosto, ContoStandard, UMVendita, QuantitaVendita, PrezzoVendita, Commessa) Then Throw New Exception("er_ModificaRigaFatturaVenditaInTransito")

            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            ' A failure in the inner update, reported as False and turned into an exception above,
            ' rolls back everything it wrote.
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Updates a row inside the caller's transaction. It first reloads the row by key, both to
    ''' confirm it exists and to get its current row type, then hands the new values to
    ''' ModificaRigaFatturaVenditaInTransito_Dati. A key with no row, shown by a returned key of 0
    ''' or less, fails without writing anything.
    ''' </summary>
    Public Function ModificaRigaFatturaVenditaInTransito(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRiga As Integer, ByVal CodiceProdotto As String, ByVal Quantita As Decimal, ByVal Prezzo As Decimal, ByVal Sconto1 As Decimal, ByVal Sconto2 As Decimal, ByVal Sconto3 As Decimal, ByVal Sconto4 As Decimal, ByVal Sconto5 As Decimal, ByVal Sconto6 As Decimal, ByVal Sconto7 As Decimal, ByVal Sconto8 As Decimal, ByVal Sconto9 As Decimal, ByVal ScontoNC As Decimal, ByVal CodiceIva As String, ByVal Capozona As String, ByVal ProvvigioneCapozona As Decimal, ByVal Agente As String, ByVal ProvvigioneAgente As Decimal, ByVal Negozio As String, ByVal ProvvigioneNegozio As Decimal, ByVal RiferimentiCliente As String, ByVal DataRiferimentiCliente As Integer, ByVal Omaggio As Boolean, ByVal DescProdotto As String, ByVal Promozione As Integer, ByVal CentroDiCosto As String, ByVal VoceDiCosto As String, ByVal ContoStandard As String, ByVal UMVendita As String, ByVal QuantitaVendita As Decimal, ByVal PrezzoVendita As Decimal, ByVal Commessa As String) As Boolean
        Try
            Dim RigaFatturaInTransito As RigaFatturaInTransito = RecuperaRigaFatturaVendita_InTransito(DBdata, DBdataTran, ChiaveRiga, True, FunzioniCommenti.ModalitaRestituzioneNota.Html)
            If RigaFatturaInTransito.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaFatturaVendita_InTransito")

            ' The row type passed on is always the stored one, never a caller's value, so a row
            ' keeps the type it was inserted with. For a descriptive row, the quantity-1 rule
            ' applied at insert may also matter to the data routine.
            If Not ModificaRigaFatturaVenditaInTransito_Dati(DBdata, DBdataTran, ChiaveRiga, RigaFatturaInTransito.TipoRiga, CodiceProdotto, Quantita, Prezzo, Sconto1, Sconto2, Sconto3, Sconto4, Sconto5, Sconto6, Sconto7, Sconto8, Sconto9, ScontoNC, CodiceIva, Capozona, ProvvigioneCapozona, Agente, ProvvigioneAgente, Negozio, ProvvigioneNegozio, RiferimentiCliente, DataRiferimentiCliente, Omaggio, DescProdotto, Promozione, CentroDiCosto, VoceDiCosto, ContoStandard, UMVendita, QuantitaVendita, PrezzoVendita, Commessa) Then Throw New Exception("er_ModificaRigaFatturaVenditaInTransito_Dati")
            Return True
        Catch ex As Exception

            ' Logged and swallowed. The caller sees False and must roll back its own transaction
            ' if the data routine had already written anything.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

End Class
End Namespace
