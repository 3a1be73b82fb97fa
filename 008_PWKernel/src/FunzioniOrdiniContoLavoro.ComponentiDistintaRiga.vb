' Maintains the component rows (table dt_ordter_rows_dis) attached to a subcontracting order line,
' and keeps the product stock committed for subcontracting in step with them. Inserting a
' component computes its required quantity, picks a commitment warehouse and commits that
' quantity. Deleting or modifying a row releases or moves the commitment, and also adjusts the
' linked job order detail line. Rows flagged Recupero are written and removed without touching
' stock or job order quantities. Each wrapper overload opens its own ODBC connection and
' transaction from Login.DBAziendaString, delegates to the overload that takes a connection and
' transaction, commits on success and rolls back on failure; the inner overloads never commit, so
' their caller owns the transaction. Failures throw coded "er_" exceptions, which are logged with
' Utility.LogRecord and turned into a False return.
Imports System.Data.Odbc
Imports TelnoVan.Extensions
Imports TelnoVan.Extensions.StringExtensions

Partial Public Class FunzioniOrdiniContoLavoro
    ''' <summary>
    ''' Inserisce in distinta di riga ordine conto lavoro il componente dato
    ''' </summary>
    ''' <param name="dbDataRead"></param>
    ''' <param name="DBdata">Connessione opzionale</param>
    ''' <param name="DBdataTran">Transazione opzionale</param>
    ''' <param name="ObjRowOrdTer"></param>
    ''' <param name="CodiceComponente">Prodotto componente</param>
    ''' <param name="Coefficiente">Coefficiente rispetto alla riga ordine</param>
    ''' <param name="objProdotto">Se fornito col ciclo attivo si forzano alcuni dati sul componente</param>
    ''' <param name="sequenza"></param>
    ''' <param name="QuantitaOrigine"></param>
    ''' <param name="MagazzinoImpegnoForzato"></param>
    ''' <param name="DataScadenzaImpegno"></param>
    ''' <param name="LineaProduzione"></param>
    ''' <param name="Recupero"></param>
    ''' <returns></returns>
    Public Function InserisciComponenteDistintaRigaOrdineContoLav(ByRef dbDataRead As OdbcConnection,
                                                                  ByRef DBdata As OdbcConnection,
                                                                  ByRef DBdataTran As OdbcTransaction,
                                                                  ByVal ObjRowOrdTer As RigaOrdineContoLavoro, ByVal CodiceComponente As String, ByVal Coefficiente As Decimal, ByVal objProdotto As FunzioniProdotti.Prodotto,
                                                                  sequenza As Integer, QuantitaOrigine As Decimal,
                                                                  ByVal MagazzinoImpegnoForzato As String, ByVal DataScadenzaImpegno As Integer, ByVal LineaProduzione As String, Recupero As Boolean,
                                                                  ObjMagaUtilizzo As FunzioniMagazzino.Magazzino) As Boolean
        Try
            ' Lookups (product, supply records, warehouse, unit decimals) go through dbDataRead,
            ' while the inserted row and the stock update go through DBdata inside DBdataTran, so
            ' reads are not part of the caller's transaction.
            Dim MyFP As New FunzioniProdotti(Login)
            Dim MyFMa As New FunzioniMagazzino(Login)

            '-- Leggo i dati del prodotto
            Dim objComponente As FunzioniProdotti.Prodotto
            objComponente = MyFP.PrelevaProdotto(dbDataRead, CodiceComponente, False, False)
            ' An empty Codice on the returned product is how a missing component is detected; the
            ' insert stops before anything is written.
            If IsEmpty(objComponente.Codice) Then
                Throw New Exception("er_PrelevaProdotto_" & CodiceComponente)
            End If

            '-- Calcolo quantita origine
            Dim QuantitaOrigineUMT As Decimal = QuantitaOrigine
            ' objProdotto is the parent product and is dereferenced unconditionally, so callers
            ' must pass it. When its sale and technical units differ, the origin quantity is
            ' divided by its unit ratio, e.g. 100 with RapportoUnitaMisura 4 gives 25 in the
            ' technical unit.
            If objProdotto.UnitaMisura <> objProdotto.UnitaMisuraTecnica Then
                QuantitaOrigineUMT = QuantitaOrigine / objProdotto.RapportoUnitaMisura
            End If

            '-- Calcolo quantita necessaria per componente
            Dim QuantitaNecessaria As Decimal = QuantitaOrigineUMT * Coefficiente
            ' The per-parent quantity is then moved into the component's own unit by multiplying
            ' by the component ratio. Continuing the example, 25 × Coefficiente 2 = 50, and with a
            ' component ratio of 0.5 the required quantity becomes 25.
            If objComponente.UnitaMisuraTecnica <> objComponente.UnitaMisura Then
                QuantitaNecessaria = QuantitaNecessaria * objComponente.RapportoUnitaMisura
            End If

            '-- Arrotondo la quantita necessaria ai decimali della um del componente
            Dim tmpDecimaliArrotondamento As Integer = 6
            ' The rounding precision comes from the DECIMALIARROTONDAMENTO column of the
            ' component's unit in an_unitmisura, looked up by CODICE.
            Dim tmpObjDecimaliArrotondamento As Object = Utility.GetCodeValue(dbDataRead, "an_unitmisura", objComponente.UnitaMisura, "CODICE", "DECIMALIARROTONDAMENTO", False, Nothing, "", -1)
            ' Falls back to 6 decimals when the lookup gives Nothing, DBNull, a non-integer or a
            ' negative number, so a badly configured unit still yields a usable precision.
            If tmpObjDecimaliArrotondamento Is Nothing OrElse tmpObjDecimaliArrotondamento Is DBNull.Value OrElse Not Integer.TryParse(tmpObjDecimaliArrotondamento, tmpDecimaliArrotondamento) OrElse tmpDecimaliArrotondamento < 0 Then
                tmpDecimaliArrotondamento = 6
            Else
                tmpDecimaliArrotondamento = Integer.Parse(tmpObjDecimaliArrotondamento)
            End If
            ' Math.Round on a Decimal rounds half to even, so 2.345 at 2 decimals gives 2.34. A
            ' precision above 28 makes Math.Round throw, which the Catch turns into a False
            ' return.
            QuantitaNecessaria = Math.Round(QuantitaNecessaria, tmpDecimaliArrotondamento)

            '-- Determina il magazzino del componente:
            ' - verifica se esiste già l'approvigionamento del componente in lista materiali
            ' - se ok si prende quello
            ' - se no chiede al prodotto in base al tipo del ciclo passivo
            Dim MagazzinoComponente As String = ""
            ' Warehouse precedence: the component's own first supply record (key above zero and a
            ' MagazzinoImpegno set), then the parent line's external-production supply record,
            ' then the forced warehouse argument, then the warehouse lookup for third-party
            ' purchase rows.
            Dim listMaterials As ArrayList = MyFP.RecuperaApprovigionamentiProdotto(dbDataRead, objComponente.Codice)
            ' Nothing from the supply lookup is treated as a failure. An empty list is not a
            ' failure and simply falls through to the next source. Only the first element of the
            ' list is ever examined.
            If listMaterials Is Nothing Then
                Throw New Exception("er_RecuperaApprovigionamentiProdotto_" & objComponente.Codice)
            ElseIf listMaterials.Count > 0 Then
                Dim approv As FunzioniProdotti.ApprovigionamentoProdotto = listMaterials(0)
                If approv.Chiave > 0 AndAlso IsNotEmpty(approv.MagazzinoImpegno) Then
                    MagazzinoComponente = approv.MagazzinoImpegno
                End If
            End If
            If IsEmpty(MagazzinoComponente) Then
                ' This lookup uses the order line's product, supplier and production line from
                ' ObjRowOrdTer, not the component and not the LineaProduzione argument. Its
                ' MagazzinoImpegnoComponenti field names where that product's components are
                ' committed.
                Dim Approv As FunzioniProdotti.ApprovigionamentoProdotto = MyFP.RecuperaApprovigionamentoProdottoDaTipoRiferimenti(dbDataRead, ObjRowOrdTer.Prodotto, FunzioniProdotti.TipologiaApprovigionamentoProdotto.ProduzioneEsterna, ObjRowOrdTer.Fornitore, ObjRowOrdTer.LineaProduzione)
                If Approv.Chiave > 0 AndAlso IsNotEmpty(Approv.MagazzinoImpegnoComponenti) Then
                    MagazzinoComponente = Approv.MagazzinoImpegnoComponenti
                ElseIf IsNotEmpty(MagazzinoImpegnoForzato) Then
                    MagazzinoComponente = MagazzinoImpegnoForzato
                Else
                    MagazzinoComponente = MyFMa.RecuperaMagazzinoPerRigaOrdineAcqTer(dbDataRead, objComponente.Codice, TelnoVan.TelnoVan.TipoRigaCicloAttivo.INutile)
                    ' The warehouse lookup reports failure by returning the sentinel string
                    ' "er_recuperamaga" rather than by throwing, so it has to be compared
                    ' explicitly.
                    If MagazzinoComponente = "er_recuperamaga" Then
                        Throw New Exception("er_RecuperaMagazzinoPerRigaOrdineAcqTer")
                    End If
                End If
            End If
            ' Final guard: every branch above can still leave the warehouse empty, and a row
            ' without a commitment warehouse is never written.
            If IsEmpty(MagazzinoComponente) Then
                Throw New Exception("er_Vuoto_MagazzinoImpegnoComponente_KR_" & ObjRowOrdTer.Chiave)
            End If

            ' The new row starts with sent, used and received quantities at zero and no job order
            ' (empty code, detail key 0). Rows created here therefore never trigger the job order
            ' adjustment in the delete and modify methods. ObjMagaUtilizzo is dereferenced, so it
            ' must not be Nothing.
            Dim result As Boolean = InserisciComponenteDistintaRigaOrdineContoLav_Dati(DBdata, DBdataTran, ObjRowOrdTer.ChiaveOrdine, ObjRowOrdTer.Chiave, CodiceComponente, sequenza, Coefficiente, objComponente.UnitaMisura, QuantitaNecessaria, 0, 0, 0, "", 0, MagazzinoComponente, LineaProduzione, DataScadenzaImpegno, Recupero, ObjMagaUtilizzo.Codice)
            If Not result Then Throw New Exception("er_InserisciDistintaRigaOrdineContoLavoro_Dati")
            '-- Aggiorno la giacenza
            If Recupero = False Then
                ' Commits the full required quantity as a positive delta. The delete and modify
                ' methods reverse this with negative deltas under the same Recupero condition, so
                ' the committed stock stays balanced.
                If Not MyFMa.AggiornaGiacenzaProdotto(DBdata, DBdataTran, MagazzinoComponente, objComponente.Codice, QuantitaNecessaria, FunzioniMagazzino.TipologiaGiacenza.ImpegnataPerContoLavoro, False, 0) Then
                    Throw New Exception("er_AggiornaGiacenzaProdotto")
                End If

            End If

            Return True
        Catch ex As Exception
            ' No rollback happens here. The row may already be inserted inside DBdataTran, and the
            ' caller seeing False is responsible for rolling back.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Builds and executes the INSERT for one component row inside the given transaction. Numeric
    ''' values are written into the SQL text, and warehouse and production line are bound as
    ''' parameters.
    ''' </summary>
    Private Function InserisciComponenteDistintaRigaOrdineContoLav_Dati(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction,
                                                                  ByVal ChiaveOrdine As Integer, ByVal ChiaveRigaOrdine As Integer, ByVal Prodotto As String, ByVal sequenza As Integer,
                                                                  ByVal Coefficiente As Decimal, ByVal UnitaMisura As String,
                                                                  ByVal QuantitaNecessaria As Double, ByVal QuantitaInviata As Double, ByVal QuantitaUtilizzata As Double, ByVal QuantitaRicevuta As Double,
                                                                  ByVal CodiceCommessa As String, ByVal ChiaveDettaglioRigaCommessa As Integer, ByVal Magazzino As String, ByVal LineaProduzione As String,
                                                                  ByVal DataScadenzaImpegno As Integer, ByVal Recupero As Boolean, MagazzinoUtilizzo As String) As Boolean
        Try
            Dim SQLString As String
            SQLString = "INSERT INTO dt_ordter_rows_dis (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,CHIAVEORDINE,CHIAVERIGAORDINE,PRODOTTO,SEQUENZA,COEFFICIENTE,UM,QUANTITANECESSARIA,QUANTITAINVIATA,QUANTITAUTILIZZATA,QUANTITARICEVUTA,CODICECOMMESSA,CHIAVEDETTAGLIORIGACOMMESSA,MAGAZZINO,LINEAPRODUZIONE,DATASCADENZAIMPEGNO,ANNOSCADENZA,SETTIMANASCADENZA,RECUPERO,SALDARIGADISTINTA,MAGAZZINOUTILIZZO)"
            ' The row is written with INUSE 0, the current session in USERINUSE and an empty
            ' PRGINUSE, followed by the audit columns (server timestamp, user, program) and the
            ' company code.
            SQLString = SQLString & " VALUES(0,'" & Login.SessionID & "','',"
            SQLString = SQLString & "CURRENT_TIMESTAMP,'" & Login.Utente & "','" & Login.ApplicazioneDelTab & "',"
            SQLString = SQLString & "'" & Login.Azienda & "','',"
            ' The key is computed in the same statement as the highest existing CHIAVE plus one,
            ' or 1 when the table is empty.
            SQLString = SQLString & "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_ordter_rows_dis AS NEWK),"
            SQLString = SQLString & ChiaveOrdine & ","
            SQLString = SQLString & ChiaveRigaOrdine & ","
            SQLString = SQLString & "'" & Utility.ValidateString(If(Prodotto, ""), TelnoVan.TelnoVan.MatchType.Sql) & "',"
            SQLString = SQLString & sequenza & ","
            ' Values are rounded to 6 decimals, and the comma is replaced with a dot so that
            ' cultures using a decimal comma still produce a valid SQL numeric literal; e.g. "1,5"
            ' becomes "1.5".
            SQLString = SQLString & Math.Round(Coefficiente, 6).ToString.Replace(",", ".") & ","
            SQLString = SQLString & "'" & Utility.ValidateString(If(UnitaMisura, ""), TelnoVan.TelnoVan.MatchType.Sql) & "',"
            SQLString = SQLString & Math.Round(QuantitaNecessaria, 6).ToString.Replace(",", ".") & ","
            SQLString = SQLString & Math.Round(QuantitaInviata, 6).ToString.Replace(",", ".") & ","
            SQLString = SQLString & Math.Round(QuantitaUtilizzata, 6).ToString.Replace(",", ".") & ","
            SQLString = SQLString & Math.Round(QuantitaRicevuta, 6).ToString.Replace(",", ".") & ","
            SQLString = SQLString & "'" & Utility.ValidateString(If(CodiceCommessa, ""), TelnoVan.TelnoVan.MatchType.Sql) & "',"
            SQLString = SQLString & ChiaveDettaglioRigaCommessa & ","
            ' ODBC binds "?" placeholders by position, not by name, so the two AddWithValue calls
            ' below must stay in the same order as these placeholders (warehouse, then production
            ' line).
            SQLString = SQLString & "?,"
            SQLString = SQLString & "?,"
            SQLString = SQLString & DataScadenzaImpegno & ","
            ' ANNOSCADENZA is filled with the first four characters of the integer commitment date
            ' only when Utility.IsDate accepts it, and with 0 otherwise.
            If Utility.IsDate(DataScadenzaImpegno) Then
                SQLString = SQLString & DataScadenzaImpegno.ToString.Substring(0, 4) & "," 'Anno
            Else
                SQLString = SQLString & "0,"
            End If
            ' SETTIMANASCADENZA is computed by Utility.WeekOfYear from the same integer, without
            ' the IsDate check used for the year.
            SQLString = SQLString & Utility.WeekOfYear(DataScadenzaImpegno) & ","
            SQLString = SQLString & Utility.Convert_BooleanToInt(Recupero) & ","
            ' SALDARIGADISTINTA always starts as an empty string on insert.
            SQLString = SQLString & "'',"
            SQLString = SQLString & "'" & Utility.ValidateString(MagazzinoUtilizzo, TelnoVan.TelnoVan.MatchType.Sql) & "')"
            Dim MyCmd As New OdbcCommand(SQLString, DBdata, DBdataTran)
            MyCmd.Parameters.AddWithValue("@Magazzino", If(Magazzino, ""))
            MyCmd.Parameters.AddWithValue("@LineaProduzione", If(LineaProduzione, ""))
            ' Exactly one affected row counts as success; any other count throws so the caller can
            ' roll back.
            If MyCmd.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_InserisciDistintaRigaOrdineContoLavoro_Dati")
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Elimina tutti i componenti del dato ordine di lavoro esterno riga
    ''' e aggiorna la giacenza del magazzino impegnato per sottrargli la quantita necessaria scaricata.
    ''' Inoltre, se necessario, aggiorna la quantita impegnata nelle commesse.
    ''' </summary>
    ''' <param name="ChiaveRigaOrdine"></param>
    ''' <returns></returns>
    Public Function EliminaDistintaRigaOrdineContoLavoro(ByVal ChiaveRigaOrdine As Integer) As Boolean
        ' Wrapper that runs the delete of all components of an order line in its own connection
        ' and transaction.
        Dim DBdata As OdbcConnection = New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            DBdataTran = DBdata.BeginTransaction

            If Not EliminaDistintaRigaOrdineContoLavoro(DBdata, DBdataTran, ChiaveRigaOrdine) Then Throw New Exception("er_EliminaDistintaRigaOrdineContoLavoro")

            DBdataTran.Commit()

            DBdata.Close()

            Return True
        Catch ex As Exception
            ' The transaction is Nothing if Open or BeginTransaction failed, so a rollback is
            ' attempted only once a transaction exists. The Finally block closes the connection on
            ' every path.
            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            '-- Chiudo la connessione
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Elimina tutti i componenti del dato ordine di lavoro esterno riga
    ''' e aggiorna la giacenza del magazzino impegnato per sottrargli la quantita necessaria scaricata.
    ''' Inoltre, se necessario, aggiorna la quantita impegnata nelle commesse.
    ''' </summary>
    ''' <param name="DBdata">Connessione necessaria.</param>
    ''' <param name="DBdataTran">Transazione necessaria.</param>
    ''' <param name="ChiaveRigaOrdine"></param>
    ''' <returns></returns>
    Public Function EliminaDistintaRigaOrdineContoLavoro(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction,
                                                         ByVal ChiaveRigaOrdine As Integer) As Boolean
        Try
            ' Loads every component of the order line inside the caller's transaction and deletes
            ' each one through the object overload. An empty list returns True with nothing
            ' changed. The first failure aborts, and deletions already made stay pending in the
            ' caller's transaction.
            Dim DistinteRigaOrdine As ArrayList = RecuperaDistinteRigaOrdineContoLavoro(DBdata, DBdataTran, ChiaveRigaOrdine, "")
            For Each Componente As DistintaRigaOrdineContoLavoro In DistinteRigaOrdine
                If Not EliminaComponenteDistintaRigaOrdineContoLavoro(DBdata, DBdataTran, Componente) Then
                    Throw New Exception("er_EliminaComponenteDistintaRigaOrdineContoLavoro")
                End If
            Next
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Wrapper that re-reads the component by key inside its own transaction before deleting it, so
    ''' the stock release uses the values currently stored rather than a caller's copy.
    ''' </summary>
    Public Function EliminaComponenteDistintaRigaOrdineContoLavoro(ByVal ChiaveComponente As Integer) As Boolean
        Dim DBdata As OdbcConnection = New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            DBdataTran = DBdata.BeginTransaction

            Dim Componente As DistintaRigaOrdineContoLavoro = RecuperaDistintaRigaOrdineContoLavoro(DBdata, DBdataTran, ChiaveComponente)
            ' A returned component whose key is not above zero means no row was found for the key.
            If Not Componente.Chiave > 0 Then Throw New Exception("er_RecuperaDistintaRigaOrdineContoLavoro_" & ChiaveComponente)

            If Not EliminaComponenteDistintaRigaOrdineContoLavoro(DBdata, DBdataTran, Componente) Then Throw New Exception("er_EliminaComponenteDistintaRigaOrdineContoLavoro_" & Componente.Chiave)

            DBdataTran.Commit()

            DBdata.Close()

            Return True
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            '-- Chiudo la connessione
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Wrapper that deletes using the caller's component object as given. Its Magazzino, Prodotto
    ''' and QuantitaNecessaria drive the stock release, so the object must match the stored row.
    ''' </summary>
    Public Function EliminaComponenteDistintaRigaOrdineContoLavoro(ByVal Componente As DistintaRigaOrdineContoLavoro) As Boolean
        Dim DBdata As OdbcConnection = New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            DBdataTran = DBdata.BeginTransaction

            If Not EliminaComponenteDistintaRigaOrdineContoLavoro(DBdata, DBdataTran, Componente) Then Throw New Exception("er_EliminaComponenteDistintaRigaOrdineContoLavoro_" & Componente.Chiave)

            DBdataTran.Commit()

            DBdata.Close()

            Return True
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            '-- Chiudo la connessione
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Declared without a return type, so it returns an Object holding a Boolean. It differs from
    ''' the next overload only by re-reading the row by key inside the caller's transaction first.
    ''' </summary>
    Public Function EliminaComponenteDistintaRigaOrdineContoLavoro(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal KComponente As Integer)
        Try
            Dim Componente As DistintaRigaOrdineContoLavoro = RecuperaDistintaRigaOrdineContoLavoro(DBdata, DBdataTran, KComponente)
            If Not Componente.Chiave > 0 Then Throw New Exception("er_RecuperaDistintaRigaOrdineContoLavoro_" & KComponente)

            Dim mycondition As New Collections.Specialized.StringCollection
            mycondition.Add("CHIAVE=" & Componente.Chiave)
            ' Utility.DeleteRecord must report exactly one deleted row; zero means the key no
            ' longer exists.
            If Not Utility.DeleteRecord(DBdata, DBdataTran, "dt_ordter_rows_dis", mycondition, True) = 1 Then Throw New Exception("er_EliminaDistintaRigaOrdineContoLavoro_" & Componente.Chiave)

            ' Releases the full QuantitaNecessaria from the row's warehouse. This differs from
            ' modification, which releases only the part not yet received.
            If Not Componente.Recupero Then
                Dim FMa As New FunzioniMagazzino(Login)
                If Not FMa.AggiornaGiacenzaProdotto(DBdata, DBdataTran, Componente.Magazzino, Componente.Prodotto, -Componente.QuantitaNecessaria, FunzioniMagazzino.TipologiaGiacenza.ImpegnataPerContoLavoro, False, 0) Then Throw New Exception("er_AggiornaGiacenzaProdotto_" & Componente.Magazzino & "_" & Componente.Prodotto)
                ' A job order detail key above zero means the row was tied to a job order, whose
                ' committed-for-subcontracting quantity is reduced by the same amount.
                If Componente.ChiaveDettaglioRigaCommessa > 0 Then
                    Dim FComm As New FunzioniCommessa(Login)
                    If Not FComm.AggiornaQuantitaDettaglioRigaCommessa(DBdata, DBdataTran, Componente.ChiaveDettaglioRigaCommessa, FunzioniCommessa.TipoQuantitaInCommessa.ImpegnataPerContoLavoro, -Componente.QuantitaNecessaria) Then Throw New Exception("er_AggiornaQuantitaDettaglioRigaCommessa_" & Componente.ChiaveDettaglioRigaCommessa)
                End If
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Deletes using the given object without re-reading it. The caller must supply a row read in
    ''' the same transaction, as the order-line delete does.
    ''' </summary>
    Public Function EliminaComponenteDistintaRigaOrdineContoLavoro(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ComponenteOrigine As DistintaRigaOrdineContoLavoro)
        Try
            Dim MyCondition As New Collections.Specialized.StringCollection

            MyCondition.Add("CHIAVE=" & ComponenteOrigine.Chiave)
            If Not Utility.DeleteRecord(DBdata, DBdataTran, "dt_ordter_rows_dis", MyCondition, True) = 1 Then Throw New Exception("er_EliminaDistintaRigaOrdineContoLavoro_" & ComponenteOrigine.Chiave)

            If Not ComponenteOrigine.Recupero Then
                Dim FMa As New FunzioniMagazzino(Login)
                If Not FMa.AggiornaGiacenzaProdotto(DBdata, DBdataTran, ComponenteOrigine.Magazzino, ComponenteOrigine.Prodotto, -ComponenteOrigine.QuantitaNecessaria, FunzioniMagazzino.TipologiaGiacenza.ImpegnataPerContoLavoro, False, 0) Then Throw New Exception("er_AggiornaGiacenzaProdotto_" & ComponenteOrigine.Magazzino & "_" & ComponenteOrigine.Prodotto)
                If ComponenteOrigine.ChiaveDettaglioRigaCommessa > 0 Then
                    Dim FComm As New FunzioniCommessa(Login)
                    If Not FComm.AggiornaQuantitaDettaglioRigaCommessa(DBdata, DBdataTran, ComponenteOrigine.ChiaveDettaglioRigaCommessa, FunzioniCommessa.TipoQuantitaInCommessa.ImpegnataPerContoLavoro, -ComponenteOrigine.QuantitaNecessaria) Then Throw New Exception("er_AggiornaQuantitaDettaglioRigaCommessa_" & ComponenteOrigine.ChiaveDettaglioRigaCommessa)
                End If
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Wrapper that runs a component modification in its own connection and transaction.
    ''' </summary>
    Public Function ModificaDistintaRigaOrdineContoLavoro(ByVal ChiaveDistinta As Integer, ByVal Magazzino As String,
                                                          ByVal Coefficiente As Decimal, ByVal QuantitaNecessaria As Double) As Boolean
        Dim DBdata As OdbcConnection = New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            DBdataTran = DBdata.BeginTransaction

            If Not ModificaDistintaRigaOrdineContoLavoro(DBdata, DBdataTran, ChiaveDistinta, Magazzino, Coefficiente, QuantitaNecessaria) Then Throw New Exception("er_ModificaDistintaRigaOrdineContoLavoro_" & ChiaveDistinta)

            DBdataTran.Commit()

            DBdata.Close()

            Return True
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            '-- Chiudo la connessione
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    Public Function ModificaDistintaRigaOrdineContoLavoro(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction,
                                                          ByVal ChiaveDistinta As Integer, ByVal Magazzino As String,
                                                          ByVal Coefficiente As Decimal, ByVal QuantitaNecessaria As Double) As Boolean
        Try
            ' The original row is read before the update so that its old warehouse, required and
            ' received quantities are still available to move the commitment.
            Dim ComponenteOrigine As DistintaRigaOrdineContoLavoro = RecuperaDistintaRigaOrdineContoLavoro(DBdata, DBdataTran, ChiaveDistinta)
            If Not ComponenteOrigine.Chiave > 0 Then Throw New Exception("er_DistintaRigaOrdineContoLavoro_" & ChiaveDistinta)

            If Not ModificaDistintaRigaOrdineContoLavoro(DBdata, DBdataTran, ComponenteOrigine, Magazzino, Coefficiente, QuantitaNecessaria) Then Throw New Exception("er_ModificaDistintaRigaOrdineContoLavoro_" & ComponenteOrigine.Chiave)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Updates warehouse, coefficient and required quantity, then moves the stock commitment from
    ''' the old warehouse and quantity to the new ones. ComponenteOrigine must hold the values from
    ''' before the update.
    ''' </summary>
    Public Function ModificaDistintaRigaOrdineContoLavoro(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction,
                                                          ByVal ComponenteOrigine As DistintaRigaOrdineContoLavoro, ByVal Magazzino As String,
                                                          ByVal Coefficiente As Decimal, ByVal QuantitaNecessaria As Double) As Boolean
        Try
            Dim SQLString As String
            SQLString = "UPDATE dt_ordter_rows_dis"
            SQLString = SQLString & " SET PWDATA=CURRENT_TIMESTAMP,"
            SQLString = SQLString & " PWUTENTE='" & Login.Utente & "',"
            SQLString = SQLString & " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            SQLString = SQLString & " MAGAZZINO='" & Utility.ValidateString(If(Magazzino, ""), TelnoVan.TelnoVan.MatchType.Sql) & "',"
            SQLString = SQLString & " COEFFICIENTE=" & Math.Round(Coefficiente, 6).ToString.Replace(",", ".") & ","
            SQLString = SQLString & " QUANTITANECESSARIA=" & Math.Round(QuantitaNecessaria, 6).ToString.Replace(",", ".")
            SQLString = SQLString & " WHERE CHIAVE=" & ComponenteOrigine.Chiave
            Dim MyCmd As New OdbcCommand(SQLString, DBdata, DBdataTran)
            ' Exactly one updated row is required; zero means the key was not found.
            Dim RigheAggiornate As Integer = MyCmd.ExecuteNonQuery
            If RigheAggiornate <> 1 Then
                Throw New Exception("er_ModificaDistintaRigaOrdineContoLavoro")
            End If

            If Not ComponenteOrigine.Recupero Then
                Dim FM As New FunzioniMagazzino(Login)
                Dim QuantitaNecessariaOrigine As Decimal
                ' Only the outstanding part is committed: required minus received, floored at
                ' zero. Example: old required 10 and received 4 releases 6 from the old warehouse.
                QuantitaNecessariaOrigine = ComponenteOrigine.QuantitaNecessaria - ComponenteOrigine.QuantitaRicevuta
                If QuantitaNecessariaOrigine < 0 Then QuantitaNecessariaOrigine = 0
                If Not FM.AggiornaGiacenzaProdotto(DBdata, DBdataTran, ComponenteOrigine.Magazzino, ComponenteOrigine.Prodotto, -QuantitaNecessariaOrigine, FunzioniMagazzino.TipologiaGiacenza.ImpegnataPerContoLavoro, False, 0) Then Throw New Exception("er_AggiornaGiacenzaProdotto_" & ComponenteOrigine.Magazzino & "_" & ComponenteOrigine.Prodotto)

                Dim QuantitaNecessariaNuova As Decimal
                ' The new outstanding part is committed in the new warehouse argument. Continuing
                ' the example, a new required quantity of 8 commits 4; a new required quantity of
                ' 3 commits 0 because of the floor.
                QuantitaNecessariaNuova = QuantitaNecessaria - ComponenteOrigine.QuantitaRicevuta
                If QuantitaNecessariaNuova < 0 Then QuantitaNecessariaNuova = 0
                If Not FM.AggiornaGiacenzaProdotto(DBdata, DBdataTran, Magazzino, ComponenteOrigine.Prodotto, QuantitaNecessariaNuova, FunzioniMagazzino.TipologiaGiacenza.ImpegnataPerContoLavoro, False, 0) Then Throw New Exception("er_AggiornaGiacenzaProdotto_" & Magazzino & "_" & ComponenteOrigine.Prodotto)

                If ComponenteOrigine.ChiaveDettaglioRigaCommessa > 0 Then
                    Dim FComm As New FunzioniCommessa(Login)
                    ' The job order receives the net change of the outstanding quantity: 4 − 6 =
                    ' −2 in the example, and 0 − 6 = −6 when the new required quantity is 3.
                    If Not FComm.AggiornaQuantitaDettaglioRigaCommessa(DBdata, DBdataTran, ComponenteOrigine.ChiaveDettaglioRigaCommessa, FunzioniCommessa.TipoQuantitaInCommessa.ImpegnataPerContoLavoro, QuantitaNecessariaNuova - QuantitaNecessariaOrigine) Then Throw New Exception("er_AggiornaQuantitaDettaglioRigaCommessa_" & ComponenteOrigine.ChiaveDettaglioRigaCommessa)
                End If
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Wrapper that updates the sent, used and received quantities of one component row in its own
    ''' connection and transaction. It passes the header transport-progress flag through to the
    ''' overload that takes a connection and transaction.
    ''' </summary>
    Public Function AggiornaQuantitaDistintaRigaOrdineContoLavoro(ByVal Chiave As Integer, ByVal QuantitaInviata As Double, ByVal QuantitaUtilizzata As Double, ByVal QuantitaRicevuta As Double, ByVal AggiornaAvanzamantoTrasportoTestata As Boolean) As Boolean
        Dim DBdata As OdbcConnection = New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            DBdataTran = DBdata.BeginTransaction

            If Not AggiornaQuantitaDistintaRigaOrdineContoLavoro(DBdata, DBdataTran, Chiave, QuantitaInviata, QuantitaUtilizzata, QuantitaRicevuta, AggiornaAvanzamantoTrasportoTestata) Then Throw New Exception("er_AggiornaQuantitaDistintaRigaOrdineContoLavoro")

            DBdataTran.Commit()

            DBdata.Close()

            Return True
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            '-- Chiudo la connessione
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

End Class
