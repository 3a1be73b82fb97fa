' Reads, inserts and updates rows of dt_commes_detail, a tree of details under a job row whose
' children point to a parent through CHIAVEPADRE, and stores per-document cost figures in
' dt_commes_totcost. Every read goes through LeggiDettagliRigaCommessa, which filters by company
' and maps each row into a DettaglioRigaCommessa structure with
' RiempiStrutturaDettaglioRigaCommessa. Most updates go through EseguiSuDettaglio, which stamps
' PWDATA, PWUTENTE and PWPROGRAMMA before the caller's own SET clause. Overloads without a
' transaction pass Nothing, and the one without a connection opens and closes its own. Failures
' are logged and reported through the return value (Nothing, 0, -1 or False) instead of being
' thrown.
Partial Public Class FunzioniCommessa

    ''' <summary>Fills a DettaglioRigaCommessa from a dt_commes_detail row (DataRow or enumerator on one): each field from the column of its name.</summary>
    Private Function RiempiStrutturaDettaglioRigaCommessa(ByVal Dati As Object) As DettaglioRigaCommessa
        ' Dati must be a DataRow or an object with a Current property, read late bound. Any other
        ' object fails on Dati.Current.
        Dim Riga As DataRow = If(TypeOf Dati Is DataRow, Dati, Dati.Current)
        ' The structure is boxed once so that each FieldInfo.SetValue writes into the same boxed
        ' copy. On a plain structure variable each SetValue would change a temporary copy, and the
        ' result would keep its default values.
        Dim Box As ValueType = New DettaglioRigaCommessa
        For Each F As Reflection.FieldInfo In GetType(DettaglioRigaCommessa).GetFields()
            ' The column name is the field name in upper case, with DACONFERMARE shortened, so a
            ' field named QuantitaDaConfermare reads the column QUANTITADACONF.
            Dim Col As String = F.Name.ToUpper.Replace("DACONFERMARE", "DACONF")
            ' The UM column is used only when the table has no UNITAMISURA column.
            If Col = "UNITAMISURA" AndAlso Not Riga.Table.Columns.Contains(Col) Then Col = "UM"
            If Col = "PRODOTTO" Then Col = "CODICEPRODOTTO"
            ' When the column is missing or holds NULL, the field keeps its default value: 0,
            ' Nothing or False.
            If Not Riga.Table.Columns.Contains(Col) OrElse IsDBNull(Riga(Col)) Then Continue For
            ' A value that cannot be converted is skipped without any error, and that field keeps
            ' its default value.
            Try
                Dim V As Object = Riga(Col)
                ' An enum is built from the column's integer value. A Boolean is True for any
                ' nonzero number, so 2 gives True. Every other type goes through
                ' Convert.ChangeType.
                If F.FieldType.IsEnum Then V = [Enum].ToObject(F.FieldType, CInt(V)) Else V = Convert.ChangeType(If(F.FieldType Is GetType(Boolean), CInt(V) <> 0, V), F.FieldType)
                F.SetValue(Box, V)
            Catch
            End Try
        Next
        Return CType(Box, DettaglioRigaCommessa)
    End Function

    Private Function LeggiDettagliRigaCommessa(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Where As String, ParamArray Valori() As Object) As ArrayList
        ' Where is pasted in as raw SQL. Its ? placeholders are bound from Valori in order, after
        ' the company parameter. Rows with a NULL or empty DITTA are returned for every company.
        ' ORDER BY CHIAVE makes a caller's "first match" the row with the lowest key.
        Dim Cmd As New OdbcCommand("SELECT * FROM dt_commes_detail WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND " & Where & " ORDER BY CHIAVE", DBdata, DBdataTran)
        Cmd.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
        For Each V As Object In Valori : Cmd.Parameters.AddWithValue("@P", V) : Next
        Dim Tab As New DataTable
        Call New OdbcDataAdapter(Cmd).Fill(Tab)
        Dim Lista As New ArrayList
        ' The list holds boxed DettaglioRigaCommessa values, which callers unbox with CType.
        For Each R As DataRow In Tab.Rows : Lista.Add(RiempiStrutturaDettaglioRigaCommessa(R)) : Next
        Return Lista
    End Function

    ''' <summary>
    ''' Opens a connection for this single lookup. Finally closes it whether the lookup succeeded or
    ''' failed.
    ''' </summary>
    Public Function RecuperaDettaglioRigaCommessa(ByVal Chiave As Integer) As DettaglioRigaCommessa
        Dim DBdata As New OdbcConnection(Login.DBAziendaString)
        Try
            DBdata.Open()
            Return RecuperaDettaglioRigaCommessa(DBdata, Nothing, Chiave)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    Public Function RecuperaDettaglioRigaCommessa(ByRef DBdata As OdbcConnection, ByVal Chiave As Integer) As DettaglioRigaCommessa
        Return RecuperaDettaglioRigaCommessa(DBdata, Nothing, Chiave)
    End Function

    ''' <summary>Nothing (Chiave 0) when the row is missing or on error.</summary>
    Public Function RecuperaDettaglioRigaCommessa(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer) As DettaglioRigaCommessa
        Try
            Dim Lista As ArrayList = LeggiDettagliRigaCommessa(DBdata, DBdataTran, "CHIAVE=?", Chiave)
            Return If(Lista.Count > 0, CType(Lista(0), DettaglioRigaCommessa), Nothing)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>The detail of Prodotto under ChiavePadre ("" for the top level) in the job.</summary>
    Public Function RecuperaDettaglioRigaCommessa(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceCommessa As String, ByVal ChiavePadre As String, ByVal Prodotto As String) As DettaglioRigaCommessa
        Try
            ' COALESCE(NULLIF(CHIAVEPADRE,0),'') turns both 0 and NULL into '', so top-level rows
            ' match ChiavePadre "". A parent is matched by its key as text, for example "15".
            Dim Lista As ArrayList = LeggiDettagliRigaCommessa(DBdata, DBdataTran, "CODICECOMMESSA=? AND COALESCE(NULLIF(CHIAVEPADRE,0),'')=? AND CODICEPRODOTTO=?", CodiceCommessa & "", ChiavePadre & "", Prodotto & "")
            Return If(Lista.Count > 0, CType(Lista(0), DettaglioRigaCommessa), Nothing)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function RecuperaDettagliRigaCommessa(ByRef DBdata As OdbcConnection, ByVal CodiceCommessa As String, ByVal ChiaveRigaCommessa As Integer, ByVal ChiavePadre As String, ByVal Ricorsivo As Boolean) As ArrayList
        Return RecuperaDettagliRigaCommessa(DBdata, Nothing, CodiceCommessa, ChiaveRigaCommessa, ChiavePadre, Ricorsivo)
    End Function

    ''' <summary>The details under ChiavePadre ("" for the top level) of a job row; with Ricorsivo also all their descendants.</summary>
    Public Function RecuperaDettagliRigaCommessa(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceCommessa As String, ByVal ChiaveRigaCommessa As Integer, ByVal ChiavePadre As String, ByVal Ricorsivo As Boolean) As ArrayList
        Try
            Dim Lista As ArrayList = LeggiDettagliRigaCommessa(DBdata, DBdataTran, "CODICECOMMESSA=? AND CHIAVERIGACOMMESSA=? AND COALESCE(NULLIF(CHIAVEPADRE,0),'')=?", CodiceCommessa & "", ChiaveRigaCommessa, ChiavePadre & "")
            If Ricorsivo Then
                ' The loop runs over a clone because AddRange grows Lista inside it. The result
                ' lists all direct children first, then each child's subtree in turn. With
                ' children A and B the order is A, B, A's descendants, B's descendants.
                For Each D As DettaglioRigaCommessa In Lista.Clone
                    Dim Figli As ArrayList = RecuperaDettagliRigaCommessa(DBdata, DBdataTran, CodiceCommessa, ChiaveRigaCommessa, CStr(D.Chiave), True)
                    ' A failed nested read returns Nothing. Throwing here makes the whole call
                    ' return Nothing instead of a partial list.
                    If Figli Is Nothing Then Throw New Exception("er_RecuperaDettagliRigaCommessa_" & D.Chiave)
                    Lista.AddRange(Figli)
                Next
            End If
            Return Lista
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>Inserts a detail row and returns its key (0 on error); CODICECOMPLETO is the codes from the job down to the product joined by "-" (JOB-AGGIUNTIVI-PRODUCT).</summary>
    Public Function InserisciDettaglioRigaCommessa(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceCommessa As String, ByVal ChiaveRigaCommessa As Integer, ByVal ChiavePadre As String,
                                                   ByVal Prodotto As String, ByVal Quantita As Double, ByVal Stazione As Boolean, ByVal Recupero As Boolean, ByVal Matricola As String) As Integer
        Try
            ' The new key is the maximum over the whole table plus one, across all companies. A
            ' maximum of 41 gives 42, and an empty table gives 1.
            Dim Cmd As New OdbcCommand("SELECT COALESCE(MAX(CHIAVE),0)+1 FROM dt_commes_detail", DBdata, DBdataTran)
            Dim Chiave As Integer = CInt(Cmd.ExecuteScalar())
            ' The parent is looked up only when ChiavePadre is a positive number. Otherwise Padre
            ' is the default structure with Chiave 0, and the next two lines treat the row as top
            ' level.
            Dim Padre As DettaglioRigaCommessa = If(IsNumeric(ChiavePadre) AndAlso Val(ChiavePadre) > 0, RecuperaDettaglioRigaCommessa(DBdata, DBdataTran, CInt(ChiavePadre)), Nothing)
            ' A top-level row gets level 0, and a child gets its parent's level plus 1.
            Dim Livello As Integer = If(Padre.Chiave > 0, Padre.Livello + 1, 0)
            ' For job C01, product P1 at top level gets "C01-P1". A child P2 under it gets
            ' "C01-P1-P2".
            Dim CodiceCompleto As String = If(Padre.Chiave > 0, Padre.CodiceCompleto, CodiceCommessa & "") & "-" & Prodotto
            Cmd = New OdbcCommand("INSERT INTO dt_commes_detail (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,CODICECOMMESSA,CHIAVERIGACOMMESSA,CHIAVEPADRE,CODICEPRODOTTO,QUANTITA,STAZIONE,RECUPERO,MATRICOLA,LIVELLO,CODICECOMPLETO)" &
                                  " VALUES (0,'','',CURRENT_TIMESTAMP,?,?,?,'',?,?,?,?,?,?,?,?,?,?,?)", DBdata, DBdataTran)
            ' These values follow the ? placeholders in column order, after the literal INUSE,
            ' USERINUSE, PRGINUSE and PWDATA values, with STATO also fixed as ''. The quantity is
            ' rounded to six decimals, the flags are stored as 1 or 0, and ChiavePadre is stored
            ' as the text given.
            For Each V As Object In New Object() {Login.Utente & "", Login.ApplicazioneDelTab & "", Login.Azienda & "", Chiave, CodiceCommessa & "", ChiaveRigaCommessa, ChiavePadre & "",
                                                  Prodotto & "", Math.Round(Quantita, 6), If(Stazione, 1, 0), If(Recupero, 1, 0), Matricola & "", Livello, CodiceCompleto}
                Cmd.Parameters.AddWithValue("@P", V)
            Next
            ' Anything other than exactly one inserted row counts as an error. The method then
            ' returns 0, which no generated key can equal, since keys start at 1.
            If Cmd.ExecuteNonQuery() <> 1 Then Throw New Exception("er_InserisciDettaglioRigaCommessa_" & CodiceCommessa)
            Return Chiave
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return 0
        End Try
    End Function

    Public Function ModificaDettaglioRigaCommessa(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer, ByVal Prodotto As String, ByVal Quantita As Double, ByVal Recupero As Boolean) As Boolean
        ' Returns True only when exactly one row matched CHIAVE. A missing key and a failed update
        ' (-1) both give False.
        Return EseguiSuDettaglio(DBdata, DBdataTran, "CODICEPRODOTTO=?,QUANTITA=?,RECUPERO=? WHERE CHIAVE=?", Prodotto & "", Math.Round(Quantita, 6), If(Recupero, 1, 0), Chiave) = 1
    End Function

    Public Function AggiornaQuantitaDettaglioRigaCommessa(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Dettaglio As DettaglioRigaCommessa, ByVal Tipo As TipoQuantitaInCommessa, ByVal Quantita As Double) As Boolean
        Return AggiornaQuantitaDettaglioRigaCommessa(DBdata, DBdataTran, Dettaglio.Chiave, Tipo, Quantita)
    End Function

    ''' <summary>Adds Quantita to the quantity column of Tipo on the detail row.</summary>
    Public Function AggiornaQuantitaDettaglioRigaCommessa(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer, ByVal Tipo As TipoQuantitaInCommessa, ByVal Quantita As Double) As Boolean
        ' The integer value of Tipo indexes this array of 14 columns, so the enum's order must
        ' match it. A value of 0 updates QUANTITAINCOMMESSA, and a value outside 0–13 throws
        ' outside the Try of EseguiSuDettaglio.
        Dim Col As String = {"QUANTITAINCOMMESSA", "QUANTITAINORDINEACQUISTO", "QUANTITAINORDINECONTOLAVORO", "QUANTITAINALLESTIMENTO", "QUANTITAINLAVORAZIONE", "QUANTITAIMPEGNATAPERCONTOLAVORO",
            "QUANTITAIMPEGNATAPERPRODUZIONE", "QUANTITAINORDINEACQUISTOINTRANSITO", "QUANTITAINORDINECONTOLAVOROINTRANSITO", "QTAEREDITATA", "QTAEREDITATAACQ", "QUANTITAUTILIZZATA", "QTAPRENOTATA", "QTAPRENOTATAEREDITATA"}(CInt(Tipo))
        ' Adds to the column instead of setting it, treating NULL as 0. A stored 5 plus 2.5 gives
        ' 7.5, and a negative Quantita subtracts.
        Return EseguiSuDettaglio(DBdata, DBdataTran, Col & "=COALESCE(" & Col & ",0)+? WHERE CHIAVE=?", Math.Round(Quantita, 6), Chiave) = 1
    End Function

    ''' <summary>Links the detail row to an order (Imposta) or clears the link.</summary>
    Public Function AggiornaCampiDescrittiviDettaglioRigaCommessa(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Imposta As Boolean, ByVal ChiaveDettaglio As Integer, ByVal ChiaveRigaOrdine As Integer, ByVal ChiaveOrdine As Integer, ByVal TipoOrdine As TelnoVan.TelnoVan.TipoOrdine) As Boolean
        ' A key of zero or less means there is nothing to link, and this is reported as success.
        If ChiaveDettaglio <= 0 Then Return True
        If Not Imposta Then ChiaveOrdine = 0 : TipoOrdine = TelnoVan.TelnoVan.TipoOrdine.Nessuno
        ' The >= 0 test accepts zero updated rows, so only a failed update returns False.
        Return EseguiSuDettaglio(DBdata, DBdataTran, "CHIAVEORDINE=?,TIPOORDINE=? WHERE CHIAVE=?", ChiaveOrdine, CInt(TipoOrdine), ChiaveDettaglio) >= 0
    End Function

    Public Function SettaFlagFigliStampatiRigaCommessa(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRigaCommessa As Integer, ByVal Stampato As Boolean) As Boolean
        ' Sets the flag on every detail of the job row in one statement. Zero matching rows still
        ' counts as success.
        Return EseguiSuDettaglio(DBdata, DBdataTran, "STAMPATO=? WHERE CHIAVERIGACOMMESSA=?", If(Stampato, 1, 0), ChiaveRigaCommessa) >= 0
    End Function

    ''' <summary>UPDATE dt_commes_detail SET PW fields and Resto; rows touched, -1 on error.</summary>
    Private Function EseguiSuDettaglio(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Resto As String, ParamArray Valori() As Object) As Integer
        Try
            ' Resto supplies the rest of the SET list and the WHERE clause. Its placeholders come
            ' after the two PW values and are bound from Valori in order.
            Dim Cmd As New OdbcCommand("UPDATE dt_commes_detail SET PWDATA=CURRENT_TIMESTAMP,PWUTENTE=?,PWPROGRAMMA=?," & Resto, DBdata, DBdataTran)
            Cmd.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
            Cmd.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            For Each V As Object In Valori : Cmd.Parameters.AddWithValue("@P", V) : Next
            ' Returns the number of affected rows. Each caller applies its own rule to it: exactly
            ' 1, or at least 0.
            Return Cmd.ExecuteNonQuery()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>Stores in dt_commes_totcost the cost of one kind that a document (order, DDT, invoice) brings to a job; replaces the previous figure.</summary>
    Public Function AggiornaTotaleCostiPerCommessa(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer, ByVal TipoChiave As TipoChiaveTotaleCostiPerCommessa,
                                                   ByVal CodiceCommessa As String, ByVal TipoCosto As TipoCostoTotaleCostiPerCommessa, ByVal Valore As Decimal) As Boolean
        Try
            ' The delete followed by the insert replaces the figure for this company, job, key
            ' type, key and cost type. The same Chiavi values are bound to both statements.
            Dim Cmd As New OdbcCommand("DELETE FROM dt_commes_totcost WHERE DITTA=? AND CODICECOMMESSA=? AND TIPOCHIAVE=? AND CHIAVE=? AND TIPOCOSTO=?", DBdata, DBdataTran)
            Dim Chiavi As Object() = {Login.Azienda & "", CodiceCommessa & "", CInt(TipoChiave), Chiave, CInt(TipoCosto)}
            For Each V As Object In Chiavi : Cmd.Parameters.AddWithValue("@P", V) : Next
            Cmd.ExecuteNonQuery()
            ' A zero Valore leaves no row, so clearing a cost removes its previous figure.
            If Valore = 0 Then Return True
            Cmd = New OdbcCommand("INSERT INTO dt_commes_totcost (PWDATA,PWUTENTE,DITTA,CODICECOMMESSA,TIPOCHIAVE,CHIAVE,TIPOCOSTO,VALORE) VALUES (CURRENT_TIMESTAMP,?,?,?,?,?,?,?)", DBdata, DBdataTran)
            Cmd.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
            For Each V As Object In Chiavi : Cmd.Parameters.AddWithValue("@P", V) : Next
            Cmd.Parameters.AddWithValue("@VALORE", Valore)
            ' The insert binds PWUTENTE first, then the five key values, then VALORE.
            Return Cmd.ExecuteNonQuery() = 1
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

End Class
