' Inserts sales delivery-note (DDT) rows and their component rows, deletes a row with everything
' attached to it, and opens connections for a query of DDT keys. The private insert helpers write
' through the caller's connection and transaction. After logging, they report failure by returning
' -1 or False, and the caller decides whether to roll back. Deletion goes through three overloads.
' The key-only one owns the connections and the transaction, the middle one loads the row and its
' sale reason, and the last removes notes, packaging, labels, the row and its stock data before
' refreshing order and header progress. Writes use the transactional connection, while a second
' connection without a transaction is passed alongside it for the sale-reason lookup and to
' helpers that take it.
Imports System.Data.Odbc

Partial Public Class FunzioniDDTVendita

    ''' <summary>
    ''' Adds one row to dt_ddtven_rows inside the caller's transaction and returns its CHIAVE, or -1
    ''' after logging when any step throws. Most values are inlined into the SQL text, and nine
    ''' string columns are bound as positional ODBC parameters. The new key is read back through the
    ''' session id stored in USERINUSE, so the caller can use it, for instance as ChiaveRigaDDT for
    ''' InserisciRigaDDTVendita_Distinta.
    ''' </summary>
    Private Function InserisciRigaDDTVendita_Dati(ByRef DBdata As OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, _
                                                  ByVal ChiaveDDT As Integer, _
                                                  ByVal NumeroDDT As String, _
                                                  ByVal DataDDT As Integer, _
                                                  ByVal ChiaveRigaOrdine As String, _
                                                  ByVal ChiaveOrdine As String, _
                                                  ByVal CausaleVendita As String, _
                                                  ByVal Magazzino As String, _
                                                  ByVal Intestatario As String, _
                                                  ByVal ClienteFatturazione As String, _
                                                  ByVal Valuta As String, _
                                                  ByVal DataConsegnaRichiesta As Integer, _
                                                  ByVal TipoProdotto As String, _
                                                  ByVal TipoRiga As TelnoVan.TelnoVan.TipoRigaCicloAttivo, _
                                                  ByVal Prodotto As String, _
                                                  ByVal UnitaMisura As String, _
                                                  ByVal Quantita As Decimal, _
                                                  ByVal Prezzo As Decimal, _
                                                  ByVal Sconto1 As Decimal, _
                                                  ByVal Sconto2 As Decimal, _
                                                  ByVal Sconto3 As Decimal, _
                                                  ByVal Sconto4 As Decimal, _
                                                  ByVal Sconto5 As Decimal, _
                                                  ByVal Sconto6 As Decimal, _
                                                  ByVal Sconto7 As Decimal, _
                                                  ByVal Sconto8 As Decimal, _
                                                  ByVal Sconto9 As Decimal, _
                                                  ByVal ScontoNC As Decimal, _
                                                  ByVal Riferimenti As String, _
                                                  ByVal DataRiferimenti As Integer, _
                                                  ByVal CodiceIva As String, _
                                                  ByVal Peso As Decimal, _
                                                  ByVal Colli As Decimal, _
                                                  ByVal Capozona As String, _
                                                  ByVal ProvvigioneCapozona As Decimal, _
                                                  ByVal Agente As String, _
                                                  ByVal ProvvigioneAgente As Decimal, _
                                                  ByVal Negozio As String, _
                                                  ByVal ProvvigioneNegozio As Decimal, _
                                                  ByVal Promozione As Integer, _
                                                  ByVal DistintaBase As String, _
                                                  ByVal Coupon As Integer, _
                                                  ByVal Omaggio As Boolean, _
                                                  ByVal DescProdotto As String, _
                                                  ByVal Consorzio As String, _
                                                  ByVal Associazione As String, _
                                                  ByVal AreaManager As String, _
                                                  ByVal VaTot As Decimal, _
                                                  ByVal Cambio As Decimal, _
                                                  ByVal VaTotVa As Decimal, _
                                                  ByVal KKit As Integer, _
                                                  ByVal MegaCons As String, _
                                                  ByVal Commessa As String, _
                                                  ByVal UMVendita As String, _
                                                  ByVal QuantitaVendita As Decimal, _
                                                  ByVal PrezzoVendita As Decimal, _
                                                  ByVal MegaAssociazione As String) As Integer
        Try
            ' Discount and fee rows always store quantity 1, whatever the caller passed; since
            ' Quantita is ByVal, only the local copy changes.
            If TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Sconto OrElse TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Fees Then
                Quantita = 1
            End If
            ' The VALUES list built below must follow this column order value by value. A new
            ' column needs its value at the same position and, if it is a "?", its AddWithValue
            ' call at the same position among the parameters.
            Dim SQLString As String = "INSERT INTO dt_ddtven_rows (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE," & _
                                      "TIPOPRODOTTO,ELEMENTO,CLIENTEFATTURAZIONE,VALUTA,DATACREAZIONERIGA,CAUSALE,MAGAZZINO," & _
                                      "DATACONSEGNARICHIESTA,CODICEARTICOLO,DESCRIZIONEARTICOLO,TIPORIGA,UM,QUANTITA,PREZZO," & _
                                      "SCONTO1,SCONTO2,SCONTO3,SCONTO4,SCONTO5,SCONTO6,SCONTO7,SCONTO8,SCONTO9,SCONTONC," & _
                                      "RIFERIMENTICLIENTE,DATARIFERIMENTICLIENTE,CODICEIVA,CHIAVEORDINE,CHIAVERIGAORDINE," & _
                                      "CHIAVEDDT,NUMERODDT,DATADDT,PESO,COLLI," & _
                                      "AVANZAMENTOFATTURAZIONE,VALOREFATTURAZIONE,QUANTITAFATTURAZIONE,DATAFATTURAZIONE," & _
                                      "CAPOZONA,PROVVIGIONECAPOZONA,AGENTE,PROVVIGIONEAGENTE,NEGOZIO,PROVVIGIONENEGOZIO,PROMOZIONE,DISTINTABASE,ORDINAMENTO,COUPON,OMAGGIO," & _
                                      "CONSORZIO,ASSOCIAZIONE,AREAMANAGER,VATOT,CAMBIO,VATOTVA,KKIT,MEGACONS,COMMESSA,UMVEN,QTAVEN,PRZVEN,MEGAASSOCIAZIONE)"

            ' INUSE is 0, and PRGINUSE and STATO are empty. USERINUSE takes the session id, which
            ' the SELECT after the insert relies on to find this row's key. The audit columns take
            ' the database timestamp, the user, the application tab and the company.
            SQLString = SQLString & " VALUES(0,'" & Login.SessionID & "','',CURRENT_TIMESTAMP,'" & Login.Utente & "','" & Login.ApplicazioneDelTab & "','" & Login.Azienda & "','',"
            ' CHIAVE is computed inside the statement as the table-wide maximum plus one, or 1 on
            ' an empty table; with keys up to 540, the new row gets 541.
            SQLString = SQLString & "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_ddtven_rows AS NEWK),"
            SQLString = SQLString & "'" & Utility.ValidateString(TipoProdotto, TelnoVan.TelnoVan.MatchType.ConvertNumber) & "',"
            SQLString = SQLString & "'" & Utility.ValidateString(Intestatario, TelnoVan.TelnoVan.MatchType.ConvertNumber) & "',"
            SQLString = SQLString & "'" & Utility.ValidateString(ClienteFatturazione, TelnoVan.TelnoVan.MatchType.ConvertNumber) & "',"
            SQLString = SQLString & "'" & Utility.ValidateString(Valuta, TelnoVan.TelnoVan.MatchType.ConvertNumber) & "',"
            ' The creation date comes from the application server's local clock as an eight-digit
            ' year-month-day integer, unlike PWDATA, which uses the database CURRENT_TIMESTAMP.
            SQLString = SQLString & Now.ToString("yyyyMMdd") & ","
            SQLString = SQLString & "'" & Utility.ValidateString(CausaleVendita, TelnoVan.TelnoVan.MatchType.ConvertNumber) & "',"
            SQLString = SQLString & "'" & Utility.ValidateString(Magazzino, TelnoVan.TelnoVan.MatchType.ConvertNumber) & "',"
            SQLString = SQLString & CStr(DataConsegnaRichiesta) & ","
            SQLString = SQLString & "'" & Utility.ValidateString(Prodotto, TelnoVan.TelnoVan.MatchType.ConvertNumber) & "',"
            SQLString = SQLString & "'" & Utility.ValidateString(DescProdotto, TelnoVan.TelnoVan.MatchType.ConvertNumber) & "',"
            ' CStr of the enum gives its numeric value, which is stored as quoted text.
            SQLString = SQLString & "'" & CStr(TipoRiga) & "',"
            SQLString = SQLString & "'" & Utility.ValidateString(UnitaMisura, TelnoVan.TelnoVan.MatchType.ConvertNumber) & "',"
            ' Decimals are rounded to six places, and a comma produced by the current culture is
            ' turned into a dot for SQL; under an Italian culture, 12.3456789 becomes "12,345679"
            ' and is written as 12.345679.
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
            ' Riferimenti, like Commessa, UMVendita and MegaAssociazione below, is validated with
            ' ConvertSize, while the codes above use ConvertNumber.
            SQLString = SQLString & "'" & Utility.ValidateString(Riferimenti, TelnoVan.TelnoVan.MatchType.ConvertSize) & "',"
            SQLString = SQLString & CStr(DataRiferimenti) & ","
            ' Placeholder for CODICEIVA. The nine "?" in this statement are filled in textual
            ' order by the AddWithValue calls below: CODICEIVA, CHIAVEORDINE, CHIAVERIGAORDINE,
            ' NUMERODDT, DISTINTABASE, CONSORZIO, ASSOCIAZIONE, AREAMANAGER, MEGACONS.
            SQLString = SQLString & "?,"
            SQLString = SQLString & "?,?,"
            ' CHIAVEDDT and DATADDT are inlined as integers, while the string NUMERODDT goes
            ' through its placeholder.
            SQLString = SQLString & CStr(ChiaveDDT) & ",?," & CStr(DataDDT) & ","
            ' Weight and packages are not rounded like the other decimals; only the separator is
            ' converted.
            SQLString = SQLString & Peso.ToString.Replace(",", ".") & "," & Colli.ToString.Replace(",", ".") & ","
            ' A new row starts with AVANZAMENTOFATTURAZIONE set to 'N' and with zero invoiced
            ' value, quantity and date.
            SQLString = SQLString & "'N',0,0,0,"
            SQLString = SQLString & "'" & Utility.ValidateString(Capozona, TelnoVan.TelnoVan.MatchType.ConvertNumber) & "',"
            SQLString = SQLString & Math.Round(ProvvigioneCapozona, 6).ToString.Replace(",", ".") & ","
            SQLString = SQLString & "'" & Utility.ValidateString(Agente, TelnoVan.TelnoVan.MatchType.ConvertNumber) & "',"
            SQLString = SQLString & Math.Round(ProvvigioneAgente, 6).ToString.Replace(",", ".") & ","
            SQLString = SQLString & "'" & Utility.ValidateString(Negozio, TelnoVan.TelnoVan.MatchType.ConvertNumber) & "',"
            SQLString = SQLString & Math.Round(ProvvigioneNegozio, 6).ToString.Replace(",", ".") & ","
            SQLString = SQLString & CStr(Promozione) & ","
            SQLString = SQLString & "?,"
            ' ORDINAMENTO is the highest position among rows of the same DDT plus one, so rows
            ' keep their insertion order: the first row of a DDT gets 1, and a DDT holding
            ' positions 1 to 3 gives 4.
            SQLString = SQLString & "(SELECT COALESCE(MAX(ORDINAMENTO)+1,1) FROM dt_ddtven_rows AS NEWORD WHERE CHIAVEDDT=" & CStr(ChiaveDDT) & "),"
            ' The coupon number is stored as quoted text.
            SQLString = SQLString & "'" & CStr(Coupon) & "',"
            SQLString = SQLString & Utility.Convert_BooleanToInt(Omaggio) & ","
            SQLString = SQLString & "?,"
            SQLString = SQLString & "?,"
            SQLString = SQLString & "?,"
            SQLString = SQLString & Math.Round(VaTot, 6).ToString.Replace(",", ".") & ","
            SQLString = SQLString & Math.Round(Cambio, 6).ToString.Replace(",", ".") & ","
            SQLString = SQLString & Math.Round(VaTotVa, 6).ToString.Replace(",", ".") & ","
            SQLString = SQLString & CStr(KKit) & ","
            SQLString = SQLString & "?,"
            ' Concatenating with "" turns Nothing into an empty string before Trim, so a missing
            ' value is stored as '' instead of throwing.
            SQLString = SQLString & "'" & Utility.ValidateString((Commessa & "").Trim, TelnoVan.TelnoVan.MatchType.ConvertSize) & "',"
            SQLString = SQLString & "'" & Utility.ValidateString((UMVendita & "").Trim, TelnoVan.TelnoVan.MatchType.ConvertSize) & "',"
            SQLString = SQLString & Math.Round(QuantitaVendita, 6).ToString.Replace(",", ".") & ","
            SQLString = SQLString & Math.Round(PrezzoVendita, 6).ToString.Replace(",", ".") & ","
            SQLString = SQLString & "'" & Utility.ValidateString((MegaAssociazione & "").Trim, TelnoVan.TelnoVan.MatchType.ConvertSize) & "'"

            SQLString = SQLString & ")"

            ' The command is bound to the caller's connection and transaction, so this insert
            ' commits or rolls back together with the caller's other work.
            Dim DBCommand As OdbcCommand = New OdbcCommand(SQLString, DBdata, DBdataTran)
            ' Each & "" binds an empty string rather than a null when the argument is Nothing. The
            ' order of these calls must match the placeholder order in the SQL text, because ODBC
            ' "?" parameters are positional.
            DBCommand.Parameters.AddWithValue("?", CodiceIva & "")
            DBCommand.Parameters.AddWithValue("?", ChiaveOrdine & "")
            DBCommand.Parameters.AddWithValue("?", ChiaveRigaOrdine & "")
            DBCommand.Parameters.AddWithValue("?", NumeroDDT & "")
            DBCommand.Parameters.AddWithValue("?", DistintaBase & "")
            DBCommand.Parameters.AddWithValue("?", Consorzio & "")
            DBCommand.Parameters.AddWithValue("?", Associazione & "")
            DBCommand.Parameters.AddWithValue("?", AreaManager & "")
            DBCommand.Parameters.AddWithValue("?", MegaCons & "")
            ' Anything other than exactly one affected row goes to the Catch, which returns -1.
            If DBCommand.ExecuteNonQuery <> 1 Then Throw New Exception("er_InserisciRigaDDT_Dati")

            ' This default is returned when the lookup below yields nothing.
            Dim ChiaveRigaDDT As Integer = 1


            ' Reads back the new key as the highest CHIAVE among rows stamped with this session
            ' id; because the lookup runs on the same transaction, the uncommitted row is visible.
            SQLString = "SELECT MAX(CHIAVE) FROM dt_ddtven_rows WHERE USERINUSE = '" & Login.SessionID & "'"
            DBCommand = New OdbcCommand(SQLString, DBdata, DBdataTran)
            ' Appending "" turns a null scalar into an empty string, so the parse is skipped and
            ' the default of 1 stays.
            Dim MaxKey As String = DBCommand.ExecuteScalar & ""
            If MaxKey <> "" Then
                ChiaveRigaDDT = Integer.Parse(MaxKey)
            End If
            Return ChiaveRigaDDT
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' -1 signals failure. This method does not roll back the transaction itself, so the
            ' caller must check for -1 and roll back.
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Adds one component row to dt_ddtven_rows_dis, linking a product code and a coefficient to a
    ''' DDT row key, inside the caller's transaction. It returns False after logging when any step
    ''' throws.
    ''' </summary>
    Private Function InserisciRigaDDTVendita_Distinta(ByRef DBdata As OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, _
                                                      ByVal ChiaveRigaDDT As String, _
                                                      ByVal CodiceProdotto As String, _
                                                      ByVal Coefficiente As Decimal) As Boolean
        Try
            ' The key is the table-wide maximum plus one, or 1 when the table is empty. It is
            ' computed inside the same INSERT, within the caller's transaction.
            'istruzione insert into dt_ddtven_rows_dis

            Dim SQLString As String = "INSERT INTO dt_ddtven_rows_dis (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE," & _
                            "CHIAVERIGA,PRODOTTO,COEFFICIENTE)"

            ' Unlike the row insert, USERINUSE stays empty here, and the company code passes
            ' through ValidateString.
            SQLString = SQLString & " VALUES(0,'','',"
            SQLString = SQLString & "CURRENT_TIMESTAMP,'" & Login.Utente & "','" & Login.ApplicazioneDelTab & "',"
            SQLString = SQLString & "'" & Utility.ValidateString(Login.Azienda, TelnoVan.TelnoVan.MatchType.ConvertNumber) & "','',"
            ' The coefficient is written unrounded with a dot separator. CHIAVERIGA and PRODOTTO
            ' fill the two placeholders, in the order of the AddWithValue calls below.
            SQLString = SQLString & "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_ddtven_rows_dis AS NEWK),?,?," & Coefficiente.ToString.Replace(",", ".") & ")"

            Dim DBCommand As New OdbcCommand(SQLString, DBdata, DBdataTran)
            DBCommand.Parameters.AddWithValue("?", ChiaveRigaDDT & "")
            DBCommand.Parameters.AddWithValue("?", CodiceProdotto & "")
            ' Exactly one inserted row counts as success; any other count is thrown and returned
            ' as False.
            If DBCommand.ExecuteNonQuery <> 1 Then Throw New Exception("er_InserisciRigaDDTVendita_Distinta")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Deletes every component row whose CHIAVERIGA equals the given row key. Deleting zero rows
    ''' still returns True, so the method can be called for rows that never had components; it
    ''' returns False only when the command throws.
    ''' </summary>
    Private Function EliminaRigaDDTVendita_Distinta(ByRef DBdata As OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, _
                                                      ByVal ChiaveRigaDDT As String) As Boolean
        Try
            Dim SQLString As String = "DELETE FROM  dt_ddtven_rows_dis WHERE CHIAVERIGA=?"
            Dim DBCommand As OdbcCommand = New OdbcCommand(SQLString, DBdata, DBdataTran)
            DBCommand.Parameters.AddWithValue("?", ChiaveRigaDDT & "")
            Dim num As Integer = DBCommand.ExecuteNonQuery
            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Elimina una riga documento limitandosi a creare una transazione locale
    ''' </summary>
    Public Function EliminaRigaDDTVendita(ByVal Chiave As Integer, ByVal AggiornaTestataDDT As Boolean, ByVal AggiornaAvanzamentoTestataOrdine As Boolean, ByVal RicalcolaAutoPesiColli As Boolean, ByVal aggFlagStampato As Boolean, ByVal aggAvanzAllestimento As Boolean) As Boolean
        ' The key-only entry point. It owns both connections and the transaction, committing only
        ' when the whole deletion succeeds and rolling back otherwise.
        Dim DBData As New OdbcConnection
        Dim TranD As OdbcTransaction = Nothing
        ' This second connection is opened without a transaction and handed to the overload for
        ' lookups and for the helpers that take a read connection.
        Dim DBDataRead As New OdbcConnection
        Try
            'begin transaction
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            TranD = DBData.BeginTransaction
            DBDataRead.ConnectionString = Login.DBAziendaString
            DBDataRead.Open()
            ' A False from the overload is turned into an exception, so the Catch rolls back every
            ' step done so far.
            If Not EliminaRigaDDTVendita(DBDataRead, DBData, TranD, Chiave, AggiornaTestataDDT, AggiornaAvanzamentoTestataOrdine, RicalcolaAutoPesiColli, aggFlagStampato, aggAvanzAllestimento) Then Throw New Exception("er_EliminaRigaDDTVendita")
            TranD.Commit()
            DBData.Close()
            DBDataRead.Close()
            Return True
        Catch ex As Exception
            ' TranD is still Nothing only when opening the connection or BeginTransaction failed,
            ' and then there is nothing to roll back.
            If TranD IsNot Nothing Then TranD.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' Closes connections left open by an exception; after a commit they are already
            ' closed, and these checks skip them.
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
            If DBDataRead.State <> ConnectionState.Closed Then DBDataRead.Close()
        End Try
    End Function

    ''' <summary>
    ''' Elimina una riga documento all'interno della transazione corrente
    ''' </summary>
    Public Function EliminaRigaDDTVendita(ByRef dbDataRead As OdbcConnection, ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer, ByVal AggiornaTestataDDT As Boolean, ByVal AggiornaAvanzamentoTestataOrdine As Boolean, ByVal RicalcolaAutoPesiColli As Boolean, ByVal aggFlagStampato As Boolean, ByVal aggAvanzAllestimento As Boolean) As Boolean
        Try
            ' Loads the row by key inside the transaction, with notes in Html mode, and its sale
            ' reason on the read connection, then delegates the actual deletion to the overload
            ' taking RigaDDT. A missing row or a missing sale reason ends in False.
            Dim objFunzioniAnag As New FunzioniAnagrafiche(Login)
            Dim RigaOrigine As RigaDDT
            RigaOrigine = RecuperaRigaDDTVendita(DBdata, DBdataTran, Chiave, True, FunzioniCommenti.ModalitaRestituzioneNota.Html)
            ' A key of zero or less means the row was not found.
            If RigaOrigine.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaDDTVendita")

            ' The sale reason is required because the next overload reads its NoMovMaga flag; an
            ' empty code means it was not found, and the deletion stops.
            Dim objCausale As FunzioniAnagrafiche.CausaleVendita = objFunzioniAnag.RecuperaCausaleVendita(dbDataRead, RigaOrigine.CausaleVendita)
            If (objCausale.Codice & "").Trim = "" Then Throw New Exception("er_objCausale_" & RigaOrigine.CausaleVendita)

            If Not EliminaRigaDDTVendita(dbDataRead, DBdata, DBdataTran, RigaOrigine, AggiornaTestataDDT, AggiornaAvanzamentoTestataOrdine, RicalcolaAutoPesiColli, aggFlagStampato, aggAvanzAllestimento, objCausale) Then Throw New Exception("er_EliminaRigaDDTVendita_" & Chiave)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Elimina una riga documento all'interno della transazione corrente
    ''' </summary>
    Public Function EliminaRigaDDTVendita(ByRef dbDataRead As OdbcConnection, ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal RigaOrigine As RigaDDT, ByVal AggiornaTestataDDT As Boolean, ByVal AggiornaAvanzamentoTestataOrdine As Boolean, ByVal RicalcolaAutoPesiColli As Boolean, ByVal aggFlagStampato As Boolean, ByVal aggAvanzAllestimento As Boolean, ByVal objCausale As FunzioniAnagrafiche.CausaleVendita) As Boolean
        ' Deletes a loaded row and its dependent data in a fixed order. Notes, packaging
        ' components and labels go first, then the row record, then the stock side for product
        ' rows, then the allestimento lines, order progress, header and references. Every step
        ' runs in the caller's transaction; the first failure is logged and returns False, leaving
        ' the rollback to the caller.
        Try
            Dim objFunzioniProdotto As New FunzioniProdotti(Login)
            Dim objFunzioniControlloQualita As New FunzioniControlloQualita(Login)
            Dim objFunzioniMagazzino As New FunzioniMagazzino(Login)
            Dim objFunzioneAllestimento As New FunzioniAllestimentiVendita(Login)
            Dim objFunzioneEtichetta As New FunzioniEtichette(Login)

            'Eliminazione note 


            If Not RigaOrigine.ListaNote Is Nothing Then
                ' ListaNote may be Nothing when the row carries no notes, and then this loop is
                ' skipped.
                For Each vNota As FunzioniCommenti.Nota In RigaOrigine.ListaNote
                    If Not EliminaNotaRigaDDT(DBdata, DBdataTran, vNota, False, False) Then Throw New Exception("er_EliminaNotaRigaDDT_" & vNota.Chiave)
                Next
            End If

            'Elimino prima i componenti dell'imballo
            Dim lstImballi As ArrayList = RecuperaImballiRigaDDT(DBdata, DBdataTran, RigaOrigine.Chiave)
            ' Packaging components are removed before the row record itself.
            For Each vImb As ImballoRigaDDT In lstImballi
                If Not EliminaComponenteImballoRigaDDT(DBdata, DBdataTran, vImb.Chiave) Then Throw New Exception("er_EliminaComponenteImballoRigaDDT")
            Next

            'Elimino le etichette pallet/user loading
            Dim listaEtic As ArrayList = objFunzioneEtichetta.RecuperaEtichette_DaRiferimento(DBdata, DBdataTran, FunzioniEtichette.TipoRiferimento.DDTVendita, RigaOrigine.Chiave)
            ' Labels that reference this DDT row are looked up by reference type DDTVendita and
            ' the row key, then deleted one by one.
            For Each vEtic As FunzioniEtichette.Etichetta In listaEtic
                If Not objFunzioneEtichetta.EliminaEtichetta(DBdata, DBdataTran, vEtic.Chiave) Then Throw New Exception("er_EliminaEtichetta")
            Next

            Dim DelMGCriteria As New System.Collections.Specialized.StringCollection
            DelMGCriteria.Add("CHIAVE=" & CStr(RigaOrigine.Chiave))
            ' The row record must delete exactly one record; any other count aborts.
            If Utility.DeleteRecord(DBdata, DBdataTran, "dt_ddtven_rows", DelMGCriteria, True) <> 1 Then Throw New Exception("er_EliminaRigaDDTVendita")

            'elimino i movimenti di magazzino
            Dim prodOrigine As FunzioniProdotti.Prodotto = Nothing

            ' The product is looked up only for DocVendita rows. For other row types prodOrigine
            ' stays Nothing, and the condition below tests TipoRiga first with AndAlso, so
            ' LivelloProd is never read on Nothing.
            If RigaOrigine.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.DocVendita Then
                prodOrigine = objFunzioniProdotto.PrelevaProdotto(DBdata, DBdataTran, RigaOrigine.Prodotto, False, False)
                If (prodOrigine.Codice & "") = "" Then Throw New Exception("er_PrelevaProdotto_" & RigaOrigine.Prodotto)
            End If

            ' The stock cleanup runs only for product rows whose sale reason creates stock
            ' movements and whose product is not a service. Rows outside these cases also skip the
            ' component deletion inside this block.
            If RigaOrigine.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.DocVendita AndAlso Not objCausale.NoMovMaga AndAlso prodOrigine.LivelloProd <> FunzioniProdotti.LivelloProdotto.Servizi Then
                'se il prodotto è tracciato devo eliminare i movimenti effettuati per l'evasione dei prelievi prima che si possa eliminare il documento
                Dim ParamQC As FunzioniProdotti.ParametriControlloQualita = objFunzioniProdotto.RecuperaParametriControlloQualitaDaCodiceProdotto(DBdata, DBdataTran, RigaOrigine.Prodotto)
                Dim listaPrelievi As ArrayList = Nothing
                ' Pickings are fetched only for traced products; otherwise listaPrelievi stays
                ' Nothing, and the deletion loop is skipped.
                If ParamQC.Tracciabilita Then listaPrelievi = objFunzioniControlloQualita.RecuperaPrelievi(DBdata, DBdataTran, FunzioniControlloQualita.TipoDestinazionePrelievo.RigaDDTVendita, RigaOrigine.Chiave, RigaOrigine.Magazzino, 0)
                If Not listaPrelievi Is Nothing AndAlso listaPrelievi.Count > 0 Then
                    Dim objPrelievo As FunzioniControlloQualita.Prelievo
                    For Each objPrelievo In listaPrelievi
                        ' Each picking is removed before the row's stock movements are deleted
                        ' below; EliminaPrelievo also receives the read connection.
                        If Not objFunzioniControlloQualita.EliminaPrelievo(dbDataRead, DBdata, DBdataTran, objPrelievo.Chiave, True) Then Throw New Exception("er_EliminaPrelievo")
                    Next
                End If

                ' Removes the stock movements recorded for this DDT key, with DDT type Vendita,
                ' and this row key.
                If Not objFunzioniMagazzino.EliminaMovimentiMagazzinoDaChiaveRigaDDT(DBdata, _
                                                                                     DBdataTran, _
                                                                                     RigaOrigine.ChiaveDDT, _
                                                                                     TelnoVan.TelnoVan.TipoDDT.Vendita, _
                                                                                     RigaOrigine.Chiave, _
                                                                                     True) Then Throw New Exception("er_EliminaMovimentiMagazzinoDaChiaveRigaDDT")

                'elimino i componenti della distinta
                If Not EliminaRigaDDTVendita_Distinta(DBdata, DBdataTran, RigaOrigine.Chiave) Then Throw New Exception("er_EliminaRigaDDTVendita_Distinta_" & RigaOrigine.Chiave)

            End If

            'sblocco le righe che avevo bloccato in allestimento
            If aggAvanzAllestimento Then
                ' A header key above zero means an allestimento exists for this DDT. Only its
                ' lines tied to the same order row are deleted.
                Dim objTestAll As FunzioniAllestimentiVendita.TestataAllestimentoVendita = objFunzioneAllestimento.RecuperaTestataAllestimentoVenditaDaChiaveDDT(DBdata, DBdataTran, RigaOrigine.ChiaveDDT)
                If objTestAll.Chiave > 0 Then
                    Dim listRigheAll As ArrayList = objFunzioneAllestimento.recuperaListRigheAllVenDaKAllKOrd(DBdata, DBdataTran, objTestAll.Chiave, RigaOrigine.ChiaveRigaOrdine)
                    For Each objRigAll As FunzioniAllestimentiVendita.RigaAllestimento In listRigheAll
                        If Not objFunzioneAllestimento.EliminaRigaAllestimento(dbDataRead, DBdata, DBdataTran, objRigAll.Chiave, False, True) Then Throw New Exception("er_EliminaRigaAllestimento_" & objRigAll.Chiave)
                    Next
                End If
            End If

            ' Order progress is recalculated only for rows that came from an order line, that is
            ' with ChiaveRigaOrdine above zero. The recalculation runs after the row record was
            ' already deleted in this transaction.
            Dim objFunzioniOrdiniVend As New FunzioniOrdiniVendita(Login)
            'aggiorno l'avanzamento sulla riga di qualche ordine se necessario
            If RigaOrigine.ChiaveRigaOrdine > 0 Then
                'ricalcolo l'avanzamento del documento evaso
                If Not objFunzioniOrdiniVend.aggAvanzBolleRigaOrdVen(DBdata, DBdataTran, RigaOrigine.ChiaveRigaOrdine, AggiornaAvanzamentoTestataOrdine, False, 0) Then Throw New Exception("er_aggAvanzBolleRigaOrdVen_" & RigaOrigine.ChiaveRigaOrdine)
                'ricalcolo l'avanzamento dell'allestimento (eventuale dell'ordine)
                If Not objFunzioniOrdiniVend.aggAvanzAllestRigaOrdVen(DBdata, DBdataTran, RigaOrigine.ChiaveRigaOrdine, aggAvanzAllestimento) Then Throw New Exception("er_aggAvanzAllestRigaOrdVen_" & RigaOrigine.ChiaveRigaOrdine)
            End If

            'aggiorna testata
            If AggiornaTestataDDT Then
                ' The header is updated only on request and only after the row is gone, with the
                ' weight and package recalculation and the printed flag as the caller chose.
                If Not AggiornaTestataDDTVendita(DBdata, DBdataTran, RigaOrigine.ChiaveDDT, RicalcolaAutoPesiColli, aggFlagStampato) Then Throw New Exception("er_AggiornaTestataDDTVendita")
            End If

            'se la riga non è un prodotto posso eliminarla senza problemi
            If RigaOrigine.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.DocVendita Then
                ' References are removed last, and only for product rows.
                If Not EliminaReferenzeRiga(DBdata, DBdataTran, RigaOrigine.Chiave) Then Throw New Exception("Er_EliminaReferenzeRiga_" & RigaOrigine.Chiave)
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Opens two connections and calls the connection-based overload with a Nothing transaction, so
    ''' the query runs outside any transaction. It returns the overload's list, or Nothing after
    ''' logging when opening or the call throws; callers must tell Nothing apart from an empty list.
    ''' </summary>
    Public Function RecuperaChiaviDDTNonEvaseCompletamenteNiU(ByVal ClieFatt As String, ByVal FiltroCausali As String, ByVal ModalitaPagamento As String, _
                                                              ByVal FatturazioneSingola As TelnoVan.TelnoVan.BooleanFilter, Optional ByVal DataDocDa As Integer = 0, _
                                                              Optional ByVal DataDocA As Integer = 0, _
                                                              Optional ByVal FiltroIntestatario As String = "", _
                                                              Optional ByVal FiltroModSped As String = Nothing, Optional ByVal FiltroModCons As String = Nothing, Optional ByVal NumeroDDt As String = "", Optional ByVal DataSpedDa As Integer = 0, Optional ByVal DataSpedA As Integer = 0, _
                                                              Optional ByVal ApplicaFiltroSconto As Boolean = False, Optional ByVal FiltroScPag As Decimal = 0, Optional FiltroBancaApp As String = Nothing, Optional FiltroBancaClie As String = Nothing) As ArrayList


        Dim DBAvanzamento As OdbcConnection = New OdbcConnection
        Dim DBAvanzamento_Prog As OdbcConnection = New Odbc.OdbcConnection

        Try
            DBAvanzamento.ConnectionString = Login.DBAziendaString
            DBAvanzamento.Open()
            DBAvanzamento_Prog.ConnectionString = Login.DBAziendaString
            DBAvanzamento_Prog.Open()

            Dim lista As ArrayList

            ' The transaction stays Nothing; no transaction is begun on either connection.
            Dim tran As Odbc.OdbcTransaction = Nothing

            lista = RecuperaChiaviDDTNonEvaseCompletamenteNiU(DBAvanzamento, tran, DBAvanzamento_Prog, ClieFatt, FiltroCausali, ModalitaPagamento, FatturazioneSingola, DataDocDa, DataDocA, FiltroIntestatario, FiltroModSped, FiltroModCons, NumeroDDt, DataSpedDa, DataSpedA, ApplicaFiltroSconto, FiltroScPag, FiltroBancaApp, FiltroBancaClie)

            DBAvanzamento.Close()
            DBAvanzamento_Prog.Close()
            Return lista
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            ' These checks close connections that an exception left open; on success they are
            ' already closed, and the checks skip them.
            If DBAvanzamento.State <> ConnectionState.Closed Then DBAvanzamento.Close()
            If DBAvanzamento_Prog.State <> ConnectionState.Closed Then DBAvanzamento_Prog.Close()
        End Try
    End Function

End Class
