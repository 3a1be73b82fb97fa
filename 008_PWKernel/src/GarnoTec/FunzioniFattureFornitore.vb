' Collects, for a set of suppliers, the purchase documents still open for invoicing and groups
' them into three levels: supplier code, then purchase causale code, then a list of distinct
' payment-method/CIG/CUP strings. RecuperaElementiCausaliModPagDaFatturare runs three filtered
' DISTINCT queries in a fixed order: purchase orders (vl_ordacq), subcontractor orders
' (vl_ordter), then supplier DDTs (vl_ddtfor). They run on the caller's connection and optional
' transaction, and every row is merged into one shared SortedList by
' RecuperaElementiCausaliModPagDaFatturare_RiempiHash. AggiungiParametriElenco turns
' comma-separated lists into positional ODBC placeholders. Any failure is logged and yields
' Nothing instead of a partial result.
Imports PWKernel
Namespace Global.PWKernel
Partial Public Class FunzioniFattureFornitore

#Region "Raggruppa Fatture"
    ''' <param name="CodiciEle">Codici Fornitori</param>
    ''' <param name="FiltroDataDocDa">Filtro per la data Dal </param>
    ''' <param name="FiltroDataDocA">Filtro per la data Al </param>
    ''' <param name="FiltroCausale">Filtro per la causale</param>
    ''' <param name="FiltroMagazzino">Filtro per il magazzino</param>
    Public Function RecuperaElementiCausaliModPagDaFatturare(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal CodiciEle As String, ByVal FiltroDataDocDa As Integer, ByVal FiltroDataDocA As Integer, ByVal FiltroCausale As String, ByVal FiltroMagazzino As String) As SortedList
        ' Result shape is SortedList(supplier code → SortedList(causale Codice → ArrayList of
        ' "MODPAG;CIG_CUP" strings)). FiltroDataDocDa/FiltroDataDocA of zero or less mean no
        ' bound, and the integers are compared directly with the date columns. An empty or Nothing
        ' FiltroMagazzino disables the warehouse filter.
        Dim DBComm As Odbc.OdbcCommand = Nothing
        Dim DBRead As Odbc.OdbcDataReader = Nothing
        Try
            Dim Ordini As New FunzioniOrdiniVendita(Login)
            Dim Ddt As New FunzioniDDTVendita(Login)
            Dim objAnagrafiche As New FunzioniAnagrafiche(Login)
            Dim Righe As New SortedList

            ' In VB, Nothing compares equal to "", so a Nothing filter also takes the Else branch
            ' and uses every invoiceable causale.
            Dim CausaliDistinte As String = ""
            If FiltroCausale <> "" Then
                CausaliDistinte = FiltroCausale
            Else
                'Restituisce causali separate dalla ,
                CausaliDistinte = RecuperaCausaliAcquistoFatturabili(DBData, DBDataTran)

            End If
            ' Cache of causale records keyed by the raw CAUSALE column value, shared by all three
            ' queries so each causale is read from the registry once.
            Dim CausaliLette As New Hashtable
            Dim objCausali As FunzioniAnagrafiche.CausaleAcquisto = Nothing

            '1)Verifico quali sono gli ordini da fatturare aggruppandoli SOLO con la modalità di pagamento e con chiave
            '  la causale. 
            Dim Parametri As New List(Of String)
            ' Keeps rows with no company or the current one, and with an empty or null STATO.
            Dim SqlString As String = "SELECT DISTINCT CODICEFORNITORE,CAUSALE,MODALITAPAGAMENTO FROM vl_ordacq WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='')"
            ' ODBC placeholders are positional, so values must be added to Parametri in exactly
            ' the order their "?" appear in SqlString. DITTA is the first.
            Parametri.Add(If(Login.Azienda, ""))
            ' AggiungiParametriElenco appends the supplier codes right after the company, then the
            ' causali, matching the SQL text order.
            SqlString = SqlString & " AND CODICEFORNITORE IN (" & AggiungiParametriElenco(CodiciEle, Parametri) & ")"
            SqlString = SqlString & " AND CAUSALE IN (" & AggiungiParametriElenco(CausaliDistinte, Parametri) & ")"

            'RIGHE ORDINI DI ACQUISTO
            SqlString = SqlString & "  AND TIPORIGA IN (" & 2 & "," & 3 & ")"
            'ESCLUDE ORDINI CHIUSI
            SqlString = SqlString & " AND AVANZAMETOFATTURAZIONE<>'C'"
            'NON PRENDE LE RIGHE INTESTAZIONI
            SqlString = SqlString & " AND MODALITAPAGAMENTO<>''"
            'Gestisce il filtro per magazzino
            If If(FiltroMagazzino, "").Trim <> "" Then
                ' The warehouse value is inlined as a literal after Utility.ValidateString rather
                ' than bound, so it adds nothing to Parametri and does not shift the positional
                ' order.
                SqlString = SqlString & " AND MAGAZZINO='" & Utility.ValidateString(If(FiltroMagazzino, "").Trim, TelnoVan.TelnoVan.MatchType.NoEspCharOk) & "'"
            End If
            'Gestisce Filtro Dal
            If FiltroDataDocDa > 0 Then SqlString = SqlString & " AND DATAORDINE>=" & FiltroDataDocDa
            'Gestisce Filtro Al
            If FiltroDataDocA > 0 Then SqlString = SqlString & " AND DATAORDINE<=" & FiltroDataDocA
            ' The ORDER BY decides the insertion order of the strings inside each causale's
            ' ArrayList. The outer levels are SortedLists and sort themselves.
            SqlString = SqlString & " ORDER BY CODICEFORNITORE,CAUSALE,MODALITAPAGAMENTO"
            ' With a transaction, the command must be enlisted in it, otherwise the ODBC driver
            ' rejects commands on a connection with a pending transaction.
            If DBDataTran Is Nothing Then
                DBComm = New Odbc.OdbcCommand(SqlString, DBData)
            Else
                DBComm = New Odbc.OdbcCommand(SqlString, DBData, DBDataTran)
            End If
            ' The "?" name is ignored by ODBC; only the position in the collection matters.
            For Each Parametro As String In Parametri
                DBComm.Parameters.AddWithValue("?", Parametro)
            Next
            DBRead = DBComm.ExecuteReader()
            While DBRead.Read = True
                ' Unknown causale: load it once and fail the whole call if the registry returns a
                ' record with a blank Codice.
                If CausaliLette.ContainsKey(DBRead("CAUSALE")) = False Then
                    'LEGGE CAUSALE PER RIFERIMENTO TECNICO
                    objCausali = objAnagrafiche.RecuperaCausaleAcquisto(DBData, DBDataTran, DBRead("CAUSALE"))
                    If If(objCausali.Codice, "").Trim = "" Then
                        ' Thrown inside the Try, so the caller only sees Nothing and the message
                        ' reaches the log.
                        Throw New Exception("er_CAUSALEACQ_" & DBRead("CAUSALE"))
                    Else
                        CausaliLette.Add(DBRead("CAUSALE"), objCausali)
                    End If

                Else
                    objCausali = CausaliLette.Item(DBRead("CAUSALE"))
                End If

                ' "ordini" must be passed here because this query does not select CIG or CUP, and
                ' any other value makes RiempiHash read those columns.
                If RecuperaElementiCausaliModPagDaFatturare_RiempiHash(DBRead, Righe, objCausali, "ordini") = False Then Throw New Exception("er_RecuperaElementiCausaliModPagDaFatturare_RiempiHash_" & DBRead("CODICEFORNITORE"))

            End While
            DBRead.Close()

            '1)Verifico quali sono gli ORDINI TERZISTI da fatturare aggruppandoli SOLO con la stessa modalità di pagamento e con chiave
            '  la causale. 
            Parametri = New List(Of String)
            ' Same grouping for subcontractor orders. Here the supplier list is added to the SQL
            ' before the causale list, and Parametri is filled in that same order.
            SqlString = "SELECT DISTINCT CODICEFORNITORE,CAUSALE,MODALITAPAGAMENTO FROM vl_ordter WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='')"
            Parametri.Add(If(Login.Azienda, ""))
            'ESCLUDE ORDINI CHIUSI
            SqlString = SqlString & " AND CODICEFORNITORE IN (" & AggiungiParametriElenco(CodiciEle, Parametri) & ")"
            SqlString = SqlString & " AND AVANZAMETOFATTURAZIONE<>'C'"
            SqlString = SqlString & " AND CAUSALE IN (" & AggiungiParametriElenco(CausaliDistinte, Parametri) & ")"

            'RIGHE ORDINI DI ACQUISTO
            SqlString = SqlString & "  AND TIPORIGA IN (" & 2 & "," & 3 & ")"
            'NON PRENDE LE RIGHE INTESTAZIONI
            SqlString = SqlString & " AND MODALITAPAGAMENTO<>''"
            'Gestisce il filtro per magazzino
            If If(FiltroMagazzino, "").Trim <> "" Then
                SqlString = SqlString & " AND MAGAZZINO='" & Utility.ValidateString(If(FiltroMagazzino, "").Trim, TelnoVan.TelnoVan.MatchType.NoEspCharOk) & "'"
            End If
            'Gestisce Filtro Dal
            If FiltroDataDocDa > 0 Then SqlString = SqlString & " AND DATAORDINE>=" & FiltroDataDocDa
            'Gestisce Filtro Al
            If FiltroDataDocA > 0 Then SqlString = SqlString & " AND DATAORDINE<=" & FiltroDataDocA
            SqlString = SqlString & " ORDER BY CODICEFORNITORE,CAUSALE,MODALITAPAGAMENTO"
            If DBDataTran Is Nothing Then
                DBComm = New Odbc.OdbcCommand(SqlString, DBData)
            Else
                DBComm = New Odbc.OdbcCommand(SqlString, DBData, DBDataTran)
            End If
            For Each Parametro As String In Parametri
                DBComm.Parameters.AddWithValue("?", Parametro)
            Next
            DBRead = DBComm.ExecuteReader()
            While DBRead.Read = True
                If CausaliLette.ContainsKey(DBRead("CAUSALE")) = False Then
                    'LEGGE CAUSALE PER RIFERIMENTO TECNICO
                    objCausali = objAnagrafiche.RecuperaCausaleAcquisto(DBData, DBDataTran, DBRead("CAUSALE"))
                    If If(objCausali.Codice, "").Trim = "" Then
                        Throw New Exception("er_CAUSALEACQ_" & DBRead("CAUSALE"))
                    Else
                        CausaliLette.Add(DBRead("CAUSALE"), objCausali)
                    End If

                Else
                    objCausali = CausaliLette.Item(DBRead("CAUSALE"))
                End If
                ' Rows go into the same Righe, so a supplier/causale/payment combination already
                ' found among purchase orders is not duplicated.
                If RecuperaElementiCausaliModPagDaFatturare_RiempiHash(DBRead, Righe, objCausali, "ordini") = False Then Throw New Exception("er_RecuperaElementiCausaliModPagDaFatturare_RiempiHash_" & DBRead("CODICEFORNITORE"))

            End While
            DBRead.Close()


            '2)Verifico quali sono gli ordini da fatturare aggruppandoli SOLO con le stesse
            'modalità di pagamento e con stessi CIG e CUP e con chiave
            '  la causale. 
            Parametri = New List(Of String)
            ' DDT rows also carry CIG and CUP, so different CIG/CUP pairs with the same payment
            ' method become separate entries. Dates use DATADDT and the warehouse uses
            ' MAGAZZINODESTINAZIONE.
            SqlString = "SELECT DISTINCT CODICEFORNITORE,CAUSALE,MODALITAPAGAMENTO,CIG,CUP FROM vl_ddtfor WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='')"
            Parametri.Add(If(Login.Azienda, ""))
            SqlString = SqlString & " AND CODICEFORNITORE IN (" & AggiungiParametriElenco(CodiciEle, Parametri) & ")"
            SqlString = SqlString & " AND TIPORIGA IN (" & 1 & "," & 5 & "," & 2 & "," & 3 & ")"
            'ESCLUDE ORDINI CHIUSI
            SqlString = SqlString & " AND AVANZAMETOFATTURAZIONE<>'C'"
            SqlString = SqlString & " AND CAUSALE IN(" & AggiungiParametriElenco(CausaliDistinte, Parametri) & ")"
            'NON PRENDE LE RIGHE INTESTAZIONI
            SqlString = SqlString & " AND MODALITAPAGAMENTO<>''"
            'Gestisce il filtro per magazzino
            If If(FiltroMagazzino, "").Trim <> "" Then
                SqlString = SqlString & " AND MAGAZZINODESTINAZIONE='" & Utility.ValidateString(If(FiltroMagazzino, "").Trim, TelnoVan.TelnoVan.MatchType.NoEspCharOk) & "'"
            End If
            'Gestisce Filtro Dal
            If FiltroDataDocDa > 0 Then SqlString = SqlString & " AND DATADDT>=" & FiltroDataDocDa
            'Gestisce Filtro Al
            If FiltroDataDocA > 0 Then SqlString = SqlString & " AND DATADDT<=" & FiltroDataDocA

            SqlString = SqlString & " ORDER BY CODICEFORNITORE,CAUSALE,MODALITAPAGAMENTO,CIG,CUP"
            If DBDataTran Is Nothing Then
                DBComm = New Odbc.OdbcCommand(SqlString, DBData)
            Else
                DBComm = New Odbc.OdbcCommand(SqlString, DBData, DBDataTran)
            End If
            For Each Parametro As String In Parametri
                DBComm.Parameters.AddWithValue("?", Parametro)
            Next
            DBRead = DBComm.ExecuteReader()
            While DBRead.Read = True
                If CausaliLette.ContainsKey(DBRead("CAUSALE")) = False Then
                    'LEGGE CAUSALE PER RIFERIMENTO TECNICO
                    objCausali = objAnagrafiche.RecuperaCausaleAcquisto(DBData, DBDataTran, DBRead("CAUSALE"))
                    If If(objCausali.Codice, "").Trim = "" Then
                        Throw New Exception("er_CAUSALEACQ_" & DBRead("CAUSALE"))
                    Else
                        CausaliLette.Add(DBRead("CAUSALE"), objCausali)
                    End If

                Else
                    objCausali = CausaliLette.Item(DBRead("CAUSALE"))
                End If
                ' "ddt" makes RiempiHash read the CIG and CUP columns selected above.
                If RecuperaElementiCausaliModPagDaFatturare_RiempiHash(DBRead, Righe, objCausali, "ddt") = False Then Throw New Exception("er_RecuperaElementiCausaliModPagDaFatturare_RiempiHash_" & DBRead("CODICEFORNITORE"))

            End While
            DBRead.Close()

            'RESTITUISCE LA SORTEDLIST
            Return Righe
        Catch ex As Exception
            'scrivo il log
            Utility.LogRecord(ex, Login.Utente)
            ' Closes a reader left open by an exception thrown mid-loop, so the connection can be
            ' reused by the caller.
            If DBRead IsNot Nothing AndAlso DBRead.IsClosed = False Then DBRead.Close()
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Example: Valori "A,B" appends "A" and "B" to Parametri and returns "?,?". Values are not
    ''' trimmed, so "A, B" binds " B". An empty string still yields one "" parameter and "?".
    ''' Nothing makes Split throw, which the calling Try turns into a Nothing result.
    ''' </summary>
    Private Function AggiungiParametriElenco(ByVal Valori As String, ByVal Parametri As List(Of String)) As String
        Dim Segnaposti As New List(Of String)
        For Each Valore As String In Valori.Split(","c)
            Parametri.Add(Valore)
            Segnaposti.Add("?")
        Next
        Return String.Join(",", Segnaposti)
    End Function

    ''' <summary>
    ''' Merges the current reader row into HashFornitori, creating the supplier and causale levels
    ''' on first sight. Returns False after logging if anything fails, and the caller then aborts
    ''' with an exception.
    ''' </summary>
    Public Function RecuperaElementiCausaliModPagDaFatturare_RiempiHash(ByRef DBRead As Odbc.OdbcDataReader, ByRef HashFornitori As SortedList, ByVal objCausaleAcq As FunzioniAnagrafiche.CausaleAcquisto, ByVal Provenienza As String) As Boolean
        Try
            Dim ListaCausali As New SortedList
            Dim ListaModPag_Cig_Cup As New ArrayList
            Dim Cig As String = ""
            Dim StringModalita_PAgamento_EsenzioneIVA_CIG As String = ""
            Dim StringCup As String = ""

            'Ricavo Cig
            If If(Provenienza, "").Trim <> "ordini" Then
                ' The "& """ turns a DBNull column into an empty string before Trim.
                Cig = (DBRead("CIG") & "").trim
                StringCup = (DBRead("CUP") & "").trim
            End If

            ' Example: MODALITAPAGAMENTO "RB30", CIG "Z1", CUP "" gives "RB30;Z1_". An order row
            ' with "RB30" gives "RB30;_", which matches a DDT row with blank CIG and CUP, so the
            ' two merge.
            StringModalita_PAgamento_EsenzioneIVA_CIG = DBRead("MODALITAPAGAMENTO") & ";" & Cig & "_" & StringCup

            ' The middle level is keyed by the registry record's Codice, not by the raw CAUSALE
            ' column used as the cache key.
            Dim CausaleKey As String = objCausaleAcq.Codice

            'CONTROLLO L'ESISTENZA DEL FORNITORE NELL'ARRAYLIST E AGGIUNGO LE CAUSALI AD ESSO
            If HashFornitori.ContainsKey(DBRead("CODICEFORNITORE")) = False Then
                ListaCausali = New SortedList
                ListaModPag_Cig_Cup = New ArrayList
                ListaModPag_Cig_Cup.Add(StringModalita_PAgamento_EsenzioneIVA_CIG)
                ListaCausali.Add(CausaleKey, ListaModPag_Cig_Cup)
                HashFornitori.Add(DBRead("CODICEFORNITORE"), ListaCausali)
            Else
                ListaCausali = HashFornitori.Item(DBRead("CODICEFORNITORE"))
                ' Known supplier but new causale: add a fresh list under it.
                If ListaCausali.ContainsKey(CausaleKey) = False Then
                    ListaModPag_Cig_Cup = New ArrayList
                    ListaModPag_Cig_Cup.Add(StringModalita_PAgamento_EsenzioneIVA_CIG)
                    ListaCausali.Add(CausaleKey, ListaModPag_Cig_Cup)
                    HashFornitori.Item(DBRead("CODICEFORNITORE")) = ListaCausali
                Else
                    ListaModPag_Cig_Cup = ListaCausali.Item(CausaleKey)
                    ' Linear Contains keeps each payment/CIG/CUP string once per supplier and
                    ' causale, even when the same combination comes from several queries.
                    If ListaModPag_Cig_Cup.Contains(StringModalita_PAgamento_EsenzioneIVA_CIG) = False Then
                        ListaModPag_Cig_Cup.Add(StringModalita_PAgamento_EsenzioneIVA_CIG)
                        ListaCausali.Item(CausaleKey) = ListaModPag_Cig_Cup
                        HashFornitori.Item(DBRead("CODICEFORNITORE")) = ListaCausali
                    End If
                End If
            End If
            Return True
        Catch ex As Exception
            'scrivo il log
            Utility.LogRecord(ex, Login.Utente)
            ' The exception is only logged here. The caller decides to abort.
            Return False
        End Try
    End Function



#End Region

End Class
End Namespace
