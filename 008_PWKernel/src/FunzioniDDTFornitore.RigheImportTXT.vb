' Manages the staging rows of table dt_ddtfor_imptxt, which hold imported lines of a supplier
' delivery note: inserting them under a computed key, editing or deleting them, and recomputing
' each row's outcome (ESITO) by finding the linked purchase or subcontracting order line and, for
' subcontractor receipts, the keys of the listed lots. Most operations come as a pair: a public
' overload opens its own connection on Login.DBAziendaString and starts a transaction, then calls
' the overload that takes a connection and transaction, committing on True and rolling back on
' False. The inner overloads run inside the caller's transaction, so several calls can be grouped
' atomically. They log exceptions and report failure through the return value (False, or -1 for
' insertion) instead of throwing. Insertion always ends by recomputing the outcome of the row it
' just wrote.
Imports System.Data.Odbc
Imports System.Math
Imports TelnoVan

Partial Public Class FunzioniDDTFornitore
    '********************************************
    '********************************************


#Region " Route di importazione per ricezioni"
    'INSERIMENTO, MODIFICA, ELIMINAZIONE
    Public Function InserisciRigaImportTXT(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal NumeroDDT As String, CodiceFornitore As String, ByVal CodiceProdotto As String, ByVal UM As String, ByVal Quantita As Decimal, ByVal Utente As String, ByVal Tipo As TipoImportTXT, ByVal OrdineCollegato As String, ByVal Lotti As String) As Integer
        Try


            ' The key defaults to 1 when the table is empty: MAX returns NULL, which the
            ' concatenation with "" turns into an empty string, so the parse is skipped. With MAX
            ' = 41 the new row gets key 42.
            Dim Chiave As Integer = 1
            Dim sSQL As String = "SELECT MAX(CHIAVE) FROM dt_ddtfor_imptxt"
            Dim cmd As New OdbcCommand(sSQL, DBdata, DBdataTran)
            Dim ris As String = cmd.ExecuteScalar & ""
            If ris <> "" Then Chiave = Integer.Parse(ris) + 1

            ' The row starts with ESITO 0, CHIAVERIGAORDINE 0 and an empty CHIAVILOTTI; these are
            ' filled in by the outcome correction called right after the insert.
            sSQL = "INSERT INTO dt_ddtfor_imptxt (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,NUMERODDT,CODICEFORNITORE,CODICEPRODOTTO,UM,QUANTITA,UTENTE,ESITO,TIPO,ORDINECOLLEGATO,CHIAVERIGAORDINE,LOTTI,CHIAVILOTTI)"
            sSQL &= " VALUES(0,'','',"
            sSQL &= "CURRENT_TIMESTAMP,'" & Login.Utente & "','" & Login.ApplicazioneDelTab & "',"
            sSQL &= "'" & Utility.ValidateString(Login.Azienda) & "','',"
            sSQL &= Chiave & ","
            sSQL &= "'" & Utility.ValidateString(NumeroDDT) & "',"
            sSQL &= "'" & Utility.ValidateString(CodiceFornitore) & "',"
            sSQL &= "'" & Utility.ValidateString(CodiceProdotto) & "',"
            sSQL &= "'" & Utility.ValidateString(UM) & "',"
            ' The quantity is rounded to 6 decimals and any comma becomes a dot, so the literal is
            ' valid SQL whatever the culture's decimal separator. For example, 12.3456789 becomes
            ' 12.345679, which prints as "12,345679" under an Italian culture and is written as
            ' "12.345679".
            sSQL &= Round(Quantita, 6).ToString.Replace(",", ".") & ","
            sSQL &= "'" & Utility.ValidateString(Utente) & "',"
            sSQL &= 0 & ","
            ' Concatenation writes the numeric value of the Tipo enum.
            sSQL &= Tipo & ","
            sSQL &= "'" & Utility.ValidateString(OrdineCollegato) & "',0,"
            sSQL &= "'" & Utility.ValidateString(Lotti) & "','')"
            cmd = New OdbcCommand(sSQL, DBdata, DBdataTran)
            ' Exactly one affected row is required; any other count jumps to the catch and the
            ' function returns -1.
            If cmd.ExecuteNonQuery <> 1 Then Throw New Exception("er_InserisciRigaImportTXT")

            ' The row just inserted is read back by its key within the same transaction and
            ' evaluated. A failure here also yields -1, leaving the caller to roll back the
            ' pending insert.
            If CorreggiEsitoRigaImportTXT(DBdata, DBdataTran, Chiave) = False Then Throw New Exception("er_CorreggiEsitoRigaImportTXT_" & Chiave)
            Return Chiave
        Catch ex As Exception
            ' -1 can never be a real key, because keys start at 1.
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function
    ''' <summary>
    ''' Standalone form: wraps the key-based correction in its own connection and transaction.
    ''' </summary>
    Public Function CorreggiEsitoRigaImportTXT(ByVal Chiave As Integer) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction
            ' A False result is turned into an exception so that the catch block rolls the
            ' transaction back.
            Dim i As Boolean = CorreggiEsitoRigaImportTXT(DBdata, DBdataTran, Chiave)
            If i = False Then Throw New Exception("er_CorreggiEsitoRigaImportTXT_" & Chiave)
            DBdataTran.Commit()
            DBdata.Close()
            Return i
        Catch ex As Exception
            ' DBdataTran is still Nothing when opening the connection or beginning the transaction
            ' failed, so a rollback is attempted only once a transaction exists.
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Reloads the row and re-evaluates it, passing its own stored product, quantity, order-line
    ''' key and lot keys as the values to apply, so only the outcome, the resolved order line and
    ''' the resolved lots can change.
    ''' </summary>
    Public Function CorreggiEsitoRigaImportTXT(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer) As Boolean
        Try
            Dim ObjRiga As RigaImportTXT = RecuperaRigaImportTXT(DBdata, DBdataTran, Chiave)
            ' A key of 0 or less in the returned object is taken to mean that no row was found.
            If ObjRiga.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaImportTXT_" & Chiave)
            If CorreggiEsitoRigaImportTXT(DBdata, DBdataTran, ObjRiga, ObjRiga.CodiceProdotto, ObjRiga.Quantita, ObjRiga.ChiaveRigaOrdine, ObjRiga.ChiaviLotti) = False Then Throw New Exception("ER_CorreggiEsitoRigaImportTXT_" & Chiave)
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    '''  Corregge l'esito di una riga in import
    ''' </summary>
    ''' <returns>True in caso di successo</returns>
    Public Function CorreggiEsitoRigaImportTXT(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ObjRiga As RigaImportTXT, ByVal CodiceProdotto As String, ByVal Quantita As Decimal, ByVal ChiaveRigaOrdine As Integer, ByVal ChiaviLotti As String) As Boolean
        ' The arguments CodiceProdotto, Quantita, ChiaveRigaOrdine and ChiaviLotti take the place
        ' of the row's stored values, while Tipo, CodiceFornitore, OrdineCollegato, Lotti and
        ' Chiave always come from ObjRiga.
        Try

            Dim FunProdotti As New FunzioniProdotti(Login)
            Dim FunzioniControlloQualita As New FunzioniControlloQualita(Login)
            Dim FunzioniOrdiniAcquisto As New FunzioniOrdiniAcquisto(Login)
            Dim FunzioniOrdiniContoLavoro As New FunzioniOrdiniContoLavoro(Login)


            Dim sSQL As String = ""
            Dim cmd As OdbcCommand = Nothing
            Dim dr As OdbcDataReader = Nothing
            ' Lotti gathers resolved internal lot codes; it stays empty unless the subcontractor
            ' lot resolution below runs and finds lots.
            Dim Lotti As String = ""
            ' An empty product code deletes the staging row instead of updating it, and the method
            ' returns True without writing any outcome.
            If CodiceProdotto = "" Then
                'Elimino la riga
                If EliminaRigaImportTXT(DBdata, DBdataTran, ObjRiga.Chiave) = False Then Throw New Exception("er_EliminaRigaImportTXT_" & ObjRiga.Chiave)
            Else
                Dim Esito As EsitoImportTXT = EsitoImportTXT.Corretto
                ' The product counts as unknown when PrelevaProdotto returns a record whose code
                ' is blank after trimming. Either that or a quantity of zero or less sets
                ' ProdottoQuantitaNonValidi and skips order matching, but the UPDATE below still
                ' runs.
                If Trim(FunProdotti.PrelevaProdotto(DBdata, DBdataTran, CodiceProdotto).Codice) = "" Then Esito = EsitoImportTXT.ProdottoQuantitaNonValidi
                If Quantita <= 0 Then Esito = EsitoImportTXT.ProdottoQuantitaNonValidi


                If Esito = EsitoImportTXT.Corretto Then
                    ' Order matching applies only to the two receipt types; rows of any other type
                    ' keep Corretto once product and quantity are valid.
                    If ObjRiga.Tipo = TipoImportTXT.RicezioneTerzista OrElse ObjRiga.Tipo = TipoImportTXT.RicezioneFornitore Then
                        Dim tabellaEvasione As String = ""
                        If ObjRiga.Tipo = TipoImportTXT.RicezioneTerzista Then
                            tabellaEvasione = "dt_ordter_rows"

                        ElseIf ObjRiga.Tipo = TipoImportTXT.RicezioneFornitore Then
                            'Adesso bisogna capire a quale ordine è collegato il prodotto elencato. Il codice del fornitore sulla testata ci permette di restringere il campo
                            tabellaEvasione = "dt_ordacq_rows"

                        End If

                        ' An order-line key already on the row or passed in is accepted as it is,
                        ' with no lookup. When called through the key-based overload, both values
                        ' are the stored key.
                        If ObjRiga.ChiaveRigaOrdine > 0 OrElse ChiaveRigaOrdine > 0 Then
                            Esito = EsitoImportTXT.Corretto

                        ElseIf ObjRiga.OrdineCollegato = "" AndAlso ChiaveRigaOrdine = 0 Then
                            ' With no linked order number and no key, no lookup is attempted.
                            Esito = EsitoImportTXT.OrdineNonTrovato

                        Else
                            ' First attempt: an exact match on supplier, order number and product
                            ' among lines belonging to this company (or to no company) whose STATO
                            ' is empty or NULL; ExecuteScalar takes CHIAVE from the first returned
                            ' row.
                            sSQL = "SELECT CHIAVE FROM " & tabellaEvasione & " WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND (STATO IS NULL OR STATO='')"
                            sSQL &= " AND CODICEFORNITORE='" & Utility.ValidateString(ObjRiga.CodiceFornitore) & "' AND NUMEROORDINE ='" & Utility.ValidateString(ObjRiga.OrdineCollegato) & "' AND CODICEPRODOTTO='" & Utility.ValidateString(CodiceProdotto) & "'"
                            cmd = New OdbcCommand(sSQL, DBdata, DBdataTran)
                            Dim res As Object = cmd.ExecuteScalar
                            ' No row or a NULL value leaves ChiaveRigaOrdine as it was, so the
                            ' fallbacks below run.
                            If res IsNot DBNull.Value AndAlso res IsNot Nothing Then ChiaveRigaOrdine = Integer.Parse(res)
                            If ChiaveRigaOrdine > 0 Then
                                Esito = EsitoImportTXT.Corretto
                            Else
                                'Tento con un ordine con la medesima quantita
                                sSQL = "SELECT CHIAVE FROM " & tabellaEvasione & " WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND (STATO IS NULL OR STATO='')"
                                sSQL &= " AND CODICEFORNITORE='" & Utility.ValidateString(ObjRiga.CodiceFornitore) & "' AND CODICEPRODOTTO='" & Utility.ValidateString(CodiceProdotto) & "'"
                                sSQL &= " AND AVANZAMETOBOLLETTAZIONE<>'C' AND SALDARIGAORDINE<>'true' AND (QUANTITA-QUANTITARICEVUTA)>=" & Round(ObjRiga.Quantita, 6).ToString.Replace(",", ".") & " ORDER BY DATAORDINE ASC"
                                cmd = New OdbcCommand(sSQL, DBdata, DBdataTran)
                                dr = cmd.ExecuteReader
                                ' Only the first row is read, which is the line with the oldest
                                ' DATAORDINE.
                                While dr.Read
                                    ChiaveRigaOrdine = dr("CHIAVE")
                                    Exit While
                                End While
                                dr.Close()
                                If ChiaveRigaOrdine > 0 Then
                                    Esito = EsitoImportTXT.Corretto
                                Else
                                    ' Last attempt: the oldest open line with any remaining
                                    ' quantity, so a row of 40 still links to a line with only 30
                                    ' left.
                                    sSQL = "SELECT CHIAVE FROM " & tabellaEvasione & " WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND (STATO IS NULL OR STATO='')"
                                    sSQL &= " AND CODICEFORNITORE='" & Utility.ValidateString(ObjRiga.CodiceFornitore) & "' AND CODICEPRODOTTO='" & Utility.ValidateString(CodiceProdotto) & "'"
                                    sSQL &= " AND AVANZAMETOBOLLETTAZIONE<>'C' AND SALDARIGAORDINE<>'true' AND (QUANTITA-QUANTITARICEVUTA)>0 ORDER BY DATAORDINE ASC"
                                    cmd = New OdbcCommand(sSQL, DBdata, DBdataTran)
                                    dr = cmd.ExecuteReader
                                    While dr.Read
                                        ChiaveRigaOrdine = dr("CHIAVE")
                                        Exit While
                                    End While
                                    dr.Close()
                                    If ChiaveRigaOrdine > 0 Then
                                        Esito = EsitoImportTXT.Corretto
                                    Else
                                        Esito = EsitoImportTXT.OrdineNonTrovato
                                    End If
                                End If
                            End If
                        End If
                        ' For subcontractor receipts that are Corretto, list lot codes and have no
                        ' lot keys yet, each code is turned into the key of its lot header.
                        If ObjRiga.Tipo = TipoImportTXT.RicezioneTerzista Then
                            If Esito = EsitoImportTXT.Corretto AndAlso ObjRiga.Lotti <> "" AndAlso ObjRiga.ChiaviLotti = "" Then
                                'Recupera la chiave di riga e il lotto interno di tutti gli impegni se esistono
                                'per poi risalire alle giacenze
                                Dim Htchiavi As New Hashtable
                                Dim arDistinte = FunzioniOrdiniContoLavoro.RecuperaDistinteRigaOrdineContoLavoro(DBdata, DBdataTran, ChiaveRigaOrdine)
                                ' A Nothing result aborts the whole correction, while an empty
                                ' list resolves no lots.
                                If arDistinte Is Nothing Then Throw New Exception("er_RecuperaDistinteRigaOrdineContoLavoro_" & ChiaveRigaOrdine)
                                For Each ObjDistinta As FunzioniOrdiniContoLavoro.DistintaRigaOrdineContoLavoro In arDistinte
                                    ' The comma-separated lot list (Chr(44)) is looked up again
                                    ' for every bill-of-materials entry of the order line. The
                                    ' hashtable keyed by internal lot code keeps each lot once, so
                                    ' repeated passes add nothing new.
                                    Dim ElencoLotti() As String = ObjRiga.Lotti.Split(Chr(44))
                                    For Each Lotto As String In ElencoLotti
                                        'Recupera la testata del lotto
                                        Dim ObjTestataLotto As FunzioniControlloQualita.TestataLotto = FunzioniControlloQualita.RecuperaTestataLottoDaLottoInterno(DBdata, DBdataTran, Lotto)
                                        ' Codes without a matching lot header (key of 0 or less)
                                        ' are silently dropped.
                                        If ObjTestataLotto.Chiave > 0 Then
                                            If Htchiavi.ContainsKey(ObjTestataLotto.LottoInterno) = False Then Htchiavi.Add(ObjTestataLotto.LottoInterno, ObjTestataLotto.Chiave)
                                        End If
                                    Next
                                Next
                                Esito = EsitoImportTXT.Corretto
                                ' Hashtable order is not insertion order, but keys and codes stay
                                ' paired by position because both lists are built in the same
                                ' loop. For example, lot A with key 7 and lot B with key 9 give
                                ' either "7,9" and "A,B" or "9,7" and "B,A".
                                For Each item As DictionaryEntry In Htchiavi
                                    ChiaviLotti &= item.Value & ","
                                    Lotti &= item.Key & ","
                                Next
                                ' The trailing comma left by the loop is removed from both lists.
                                If ChiaviLotti.EndsWith(",") Then ChiaviLotti = ChiaviLotti.TrimEnd(",")
                                If Lotti.EndsWith(",") Then Lotti = Lotti.TrimEnd(",")
                            End If
                        End If
                    End If
                End If
                ' Runs for every non-empty product whatever the outcome, storing the product, the
                ' order-line key, the lot keys and the quantity that were passed in or resolved
                ' above.
                sSQL = "UPDATE dt_ddtfor_imptxt"
                sSQL &= " Set PWDATA=CURRENT_TIMESTAMP,"
                sSQL &= " PWUTENTE='" & Login.Utente & "',"
                sSQL &= " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
                sSQL &= " CODICEPRODOTTO='" & Utility.ValidateString(CodiceProdotto) & "',"
                sSQL &= " ORDINECOLLEGATO='" & Utility.ValidateString(ObjRiga.OrdineCollegato) & "',"
                sSQL &= " CHIAVERIGAORDINE=" & ChiaveRigaOrdine & ","
                ' Lotti is filled only by the lot resolution above; when that step does not run,
                ' or resolves no lots, the stored lot codes are kept.
                sSQL &= " LOTTI='" & Utility.ValidateString(If(Lotti <> "", Lotti, ObjRiga.Lotti)) & "',"
                sSQL &= " CHIAVILOTTI='" & Utility.ValidateString(ChiaviLotti) & "',"
                sSQL &= " QUANTITA=" & Round(Quantita, 6).ToString.Replace(",", ".") & ","
                ' Integer.Parse converts the enum's string form back to its numeric value.
                sSQL &= " ESITO=" & Integer.Parse(Esito)
                sSQL &= " WHERE CHIAVE=" & ObjRiga.Chiave
                cmd = New OdbcCommand(sSQL, DBdata, DBdataTran)
                ' A count other than 1, for example when the key no longer exists, fails the whole
                ' correction.
                If cmd.ExecuteNonQuery <> 1 Then Throw New Exception("er_ModificaRigaImportTXT_" & ObjRiga.Chiave)

                Dim ht As New Collections.Specialized.StringCollection
                ht.Add("CHIAVE=" & ObjRiga.Chiave)
                ' ESITO is also passed to Utility.SetFlag for the same key; its result must be
                ' exactly 1, or the correction fails.
                Dim Agg As Integer = Utility.SetFlag(DBdata, DBdataTran, "dt_ddtfor_imptxt", Integer.Parse(Esito), "ESITO", ht)
                If Agg <> 1 Then Throw New Exception("ER_SetFlagEsito_" & ObjRiga.Chiave)

            End If
            ' True is returned both after a deletion and after an update.
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Standalone form of the edit, with its own connection and a transaction that commits only if
    ''' the inner update succeeds.
    ''' </summary>
    Public Function ModificaRigaImportTXT(ByVal Chiave As Integer, ByVal CodiceProdotto As String, ByVal UM As String, ByVal Quantita As Decimal) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction
            Dim i As Boolean = ModificaRigaImportTXT(DBdata, DBdataTran, Chiave, CodiceProdotto, UM, Quantita)
            If i = False Then Throw New Exception("er_ModificaRigaImportTXT_" & Chiave)
            DBdataTran.Commit()
            DBdata.Close()
            Return i
        Catch ex As Exception
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Only product, unit of measure and quantity are written; ESITO, the order-line key and the
    ''' lots are left unchanged until CorreggiEsitoRigaImportTXT recomputes them.
    ''' </summary>
    Public Function ModificaRigaImportTXT(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer, ByVal CodiceProdotto As String, ByVal UM As String, ByVal Quantita As Decimal) As Boolean
        Try
            Dim sSQL As String = ""
            sSQL = "UPDATE dt_ddtfor_imptxt"
            sSQL &= " SET PWDATA=CURRENT_TIMESTAMP,"
            sSQL &= " PWUTENTE='" & Login.Utente & "',"
            sSQL &= " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            sSQL &= " CODICEPRODOTTO='" & Utility.ValidateString(CodiceProdotto) & "',"
            sSQL &= " UM='" & Utility.ValidateString(UM) & "',"
            ' Uses the same 6-decimal rounding and dot separator as the insert.
            sSQL &= " QUANTITA=" & Round(Quantita, 6).ToString.Replace(",", ".")
            sSQL &= " WHERE CHIAVE=" & Chiave
            Dim cmd As New OdbcCommand(sSQL, DBdata, DBdataTran)
            ' Exactly one row must match the key, so a missing key fails the edit.
            If cmd.ExecuteNonQuery <> 1 Then Throw New Exception("er_ModificaRigaImportTXT_" & Chiave)
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Standalone form of the single-row delete.
    ''' </summary>
    Public Function EliminaRigaImportTXT(ByVal Chiave As Integer) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction
            Dim i As Boolean = EliminaRigaImportTXT(DBdata, DBdataTran, Chiave)
            If i = False Then Throw New Exception("er_EliminaRigaImportTXT_" & Chiave)
            DBdataTran.Commit()
            DBdata.Close()
            Return i
        Catch ex As Exception
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    Public Function EliminaRigaImportTXT(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer) As Boolean
        Try
            Dim ht As New Collections.Specialized.StringCollection
            ht.Add("CHIAVE=" & Chiave)
            ' Utility.DeleteRecord receives the condition CHIAVE=key, and exactly one deleted row
            ' counts as success.
            Dim cmd As Integer = Utility.DeleteRecord(DBdata, DBdataTran, "dt_ddtfor_imptxt", ht)
            If cmd <> 1 Then Throw New Exception("er_EliminaRigaImportTXT")
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Standalone form of the bulk delete; the error text includes the note number, supplier and
    ''' user.
    ''' </summary>
    Public Function EliminaRigheImportTXT(ByVal NumeroDDT As String, ByVal CodiceFornitore As String, ByVal Utente As String, ByVal Tipo As TipoImportTXT) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction
            Dim i As Boolean = EliminaRigheImportTXT(DBdata, DBdataTran, NumeroDDT, CodiceFornitore, Utente, Tipo)
            If i = False Then Throw New Exception("er_EliminaRigheImportTXT_" & NumeroDDT & "_" & CodiceFornitore & "_" & Utente)
            DBdataTran.Commit()
            DBdata.Close()
            Return i
        Catch ex As Exception
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    Public Function EliminaRigheImportTXT(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal NumeroDDT As String, ByVal CodiceFornitore As String, ByVal Utente As String, ByVal Tipo As TipoImportTXT) As Boolean
        Try
            ' Deletes, one at a time, every row returned for the note number, supplier, user and
            ' type. An empty list returns True, and the first failure returns False, leaving
            ' earlier deletions for the caller's transaction to roll back.
            Dim ar As ArrayList = RecuperaRigheImportTXT(DBdata, DBdataTran, NumeroDDT, CodiceFornitore, Utente, Tipo)
            For Each ObjRiga As RigaImportTXT In ar
                Dim i As Boolean = EliminaRigaImportTXT(DBdata, DBdataTran, ObjRiga.Chiave)
                If i = False Then Throw New Exception("er_EliminaRigaImportTXT_" & ObjRiga.Chiave)
            Next
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Runs the save in its own transaction, calling the connection-taking overload with the note
    ''' number, supplier, original path, temporary file and type; the error text includes the note
    ''' number, supplier and original path.
    ''' </summary>
    Public Function ImportRigheTXT_SalvaTabella(ByVal NumeroDDT As String, ByVal Fornitore As String, ByVal OriginalPath As String, ByVal TempFile As String, ByVal Tipo As TipoImportTXT) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction
            Dim i As Boolean = ImportRigheTXT_SalvaTabella(DBdata, DBdataTran, NumeroDDT, Fornitore, OriginalPath, TempFile, Tipo)
            If i = False Then Throw New Exception("er_ImportRigheTXT_SalvaTabella_" & NumeroDDT & "_" & Fornitore & "_" & OriginalPath)
            DBdataTran.Commit()
            DBdata.Close()
            Return i
        Catch ex As Exception
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

#End Region


End Class 'FunzioniDDTFornitore
