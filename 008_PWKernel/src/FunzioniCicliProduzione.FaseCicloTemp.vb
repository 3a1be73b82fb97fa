' Reads and writes temporary production-cycle phases in tm_prz_cicli, and looks up a
' technical-spec value inherited from related products. Most operations come as overloads: the
' form without a connection opens one from Login.DBAziendaString, forwards to the form taking a
' connection and optional transaction, and closes it afterwards. Rows read are turned into
' FaseCicloProduzioneTemp objects by RiempiStrutturaCicloProduzioneTemp. Writes bind string fields
' as positional ODBC parameters and embed numbers and flags as literals. Failures are logged
' through Utility.LogRecord and reported as False, Nothing or -1 rather than thrown, so callers
' must check return values.
Imports System.Text
Imports System.Data.Odbc
Imports System.Web
Imports System.Collections.Generic
Imports TelnoVan.TelnoVan
Partial Public Class FunzioniCicliProduzione

#Region " Docched "
    ''' <summary>
    ''' Finds the most recent VALORE recorded for this spec code and phase on any product related to
    ''' CodiceProdotto through the fields listed in CondizioneEreditato. It returns True with the
    ''' value in Valore, or False after logging on any error, leaving Valore unchanged.
    ''' </summary>
    Public Function CalcolaValoreSpecificaEreditata(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ObjFase As FunzioniCicliProduzione.FaseCicloProduzione, ByVal ObjAnagraficaSpecifica As PWKernel.FunzioniAnagrafiche.SpecificaTecnica, ByVal CodiceProdotto As String, ByRef Valore As String) As Boolean
        Try
            'Controllo se è previsto un ereditamento da documento radice
            Dim Condizione As String = ""
            ' Join terms between the PA and IO aliases of vl_prod_pa, one per bracketed token,
            ' each ending in " AND " so the fixed IO.CODICE = ? clause can follow directly.
            Dim KeyRelation As String = ""
            ' Each token looks like [Table.Field op {values}]. Group 1 keeps its trailing dot, so
            ' Table & Field yields "PA.LINEA". Group 4 keeps the braces. Example:
            ' [PA.LINEA><{'A'}] gives Table "PA.", Field "LINEA", Operator "><", Values "{'A'}".
            Dim Match = System.Text.RegularExpressions.Regex.Matches(ObjAnagraficaSpecifica.CondizioneEreditato, "\[([A-Za-z0-9_]+\.){0,1}([A-Za-z0-9]+)([=<>]{0,2})?(\{.*\}){0,1}\]")
            If Match Is Nothing Then Throw New Exception("er_no_match_" & ObjAnagraficaSpecifica.Codice)
            For Each Element As System.Text.RegularExpressions.Match In Match
                Dim Table As String = Element.Groups(1).Value
                Dim Field As String = Element.Groups(2).Value
                Dim [Operator] As String = Element.Groups(3).Value
                Dim Values As String = Element.Groups(4).Value
                ' Every token adds a join term, whatever its operator, so related products must
                ' match the given product on each named field.
                KeyRelation &= "PA." & Field & " = IO." & Field & " AND "
                ' "><" means IN, "<>" means NOT IN and "=" means equality. Any other operator,
                ' including an empty one, adds only the join term and no filter.
                If [Operator] = "><" Then
                    Condizione &= " " & Table & Field & " IN (" & Values & ") AND "
                ElseIf [Operator] = "<>" Then
                    Condizione &= " " & Table & Field & " NOT IN (" & Values & ") AND "
                ElseIf [Operator] = "=" Then
                    Condizione &= " " & Table & Field & " = " & Values & " AND "
                End If
            Next
            ' Drops the last " AND " so the WHERE clause is well formed. With no filtering tokens,
            ' Condizione stays empty and no WHERE is emitted.
            If Condizione.EndsWith(" AND ") Then Condizione = Condizione.Substring(0, Condizione.Length - " AND ".Length)
            ' The inner query lists products sharing the key fields with CodiceProdotto. The
            ' middle query takes their cycle rows for the same phase, and the outer query takes
            ' the spec rows for this code, newest PWDATA first, keeping one row.
            Dim StringaSql As String = "SELECT COALESCE(VALORE, '') FROM dt_prz_cicli_spec WHERE CHIAVEFASE IN (  " & vbCrLf & _
                                "                                SELECT CHIAVE FROM dt_prz_cicli WHERE CODICEPRODOTTO IN (                                                " & vbCrLf & _
                                "                                    SELECT PA.CODICE " & vbCrLf & _
                                "                                    FROM vl_prod_pa as PA" & vbCrLf & _
                                "                                    INNER JOIN vl_prod_pa AS IO ON " & vbCrLf & _
                                "                                        " & If(If(KeyRelation, "").Trim = "", "", KeyRelation) & vbCrLf & _
                                "                                        IO.CODICE = ? " & vbCrLf & _
                                "                                    " & If(If(Condizione, "").Trim = "", "", "WHERE " & Condizione) & vbCrLf & _
                                "                                )" & vbCrLf & _
                                "                                AND FASEPRODUZIONE = ? " & vbCrLf & _
                                "                            )" & vbCrLf & _
                                "                            AND CODICESPECIFICA = ?" & vbCrLf & _
                                "                            ORDER BY PWDATA DESC" & vbCrLf & _
                                "                            OFFSET 0 ROWS FETCH NEXT 1 ROWS ONLY"
            Dim comando As New OdbcCommand(StringaSql, DBdata, DBdataTran)
            ' ODBC binds "?" by position, so these three must stay in the order CodiceProdotto,
            ' FaseProduzione, CodiceSpecifica. The names given here are ignored.
            comando.Parameters.AddWithValue("@CodiceProdotto", CodiceProdotto & "")
            comando.Parameters.AddWithValue("@FaseProduzione", ObjFase.FaseProduzione & "")
            comando.Parameters.AddWithValue("@CodiceSpecifica", ObjAnagraficaSpecifica.Codice & "")
            ' When no row matches, ExecuteScalar returns Nothing and the concatenation turns it
            ' into "". COALESCE in the query already maps a NULL VALORE to "".
            Valore = comando.ExecuteScalar & ""
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
#End Region


#Region " Fase Ciclo - Tmp "

    ''' <summary>
    ''' Builds one FaseCicloProduzioneTemp from the DataRow the enumerator is on, reading columns by
    ''' name through late binding. Errors are logged and rethrown, so the calling Recupera methods
    ''' return Nothing.
    ''' </summary>
    Private Function RiempiStrutturaCicloProduzioneTemp(ByVal RigheDati As IEnumerator) As FaseCicloProduzioneTemp
        Try
            Dim FaseCicloTemp As New FaseCicloProduzioneTemp

            FaseCicloTemp.Chiave = RigheDati.Current("CHIAVE")
            FaseCicloTemp.CodiceProdotto = RigheDati.Current("CODICEPRODOTTO")
            FaseCicloTemp.FaseProduzione = RigheDati.Current("FASEPRODUZIONE")
            FaseCicloTemp.CentroDiLavoro = RigheDati.Current("CENTRODILAVORO")
            FaseCicloTemp.TempoAttrezzaggio = RigheDati.Current("TEMPOATTREZZAGGIO")
            FaseCicloTemp.TempoManodopera = RigheDati.Current("TEMPOMANODOPERA")
            FaseCicloTemp.NumeroAddetti = RigheDati.Current("NUMEROADDETTI")
            FaseCicloTemp.TempoMacchina = RigheDati.Current("TEMPOMACCHINA")
            FaseCicloTemp.NumeroMacchine = RigheDati.Current("NUMEROMACCHINE")
            FaseCicloTemp.QuantitaBase = RigheDati.Current("QUANTITABASE")
            FaseCicloTemp.TempoSovrapposizione = RigheDati.Current("TEMPOSOVRAPPOSIZIONE")
            FaseCicloTemp.OperazioneEsterna = False
            ' A blank column leaves the flag False. Otherwise Boolean.Parse accepts "true" or
            ' "false" in any case, which matches the lowercase text written by
            ' InserisciFaseCicloTemp and ModificaFaseCicloTemp.
            If (RigheDati.Current("OPERAZIONEESTERNA") & "").trim <> "" Then FaseCicloTemp.OperazioneEsterna = Boolean.Parse(RigheDati.Current("OPERAZIONEESTERNA"))
            FaseCicloTemp.CodiceAttrezzo = RigheDati.Current("CODICEATTREZZO")
            FaseCicloTemp.DataInizio = RigheDati.Current("DATAINIZIO")
            FaseCicloTemp.DataFine = RigheDati.Current("DATAFINE")
            FaseCicloTemp.Sequenza = RigheDati.Current("SEQUENZA")
            FaseCicloTemp.MagazzinoPrelievo = RigheDati.Current("MAGAZZINOPRELIEVO")
            FaseCicloTemp.MagazzinoVersamento = RigheDati.Current("MAGAZZINOVERSAMENTO")
            FaseCicloTemp.SoggettaRilevazione = False
            ' Same blank-means-False rule as OperazioneEsterna.
            If (RigheDati.Current("SOGGETTARILEVAZIONE") & "").trim <> "" Then FaseCicloTemp.SoggettaRilevazione = Boolean.Parse(RigheDati.Current("SOGGETTARILEVAZIONE"))
            FaseCicloTemp.AutoProgramma = RigheDati.Current("AUTOPROGRAMMA")
            FaseCicloTemp.Famiglia = RigheDati.Current("FAMIGLIA")
            Return FaseCicloTemp

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Convenience overload that owns its connection. It runs the read with no transaction, and the
    ''' Finally block closes the connection on both success and failure.
    ''' </summary>
    Public Function RecuperaCicloProdottoTemp(ByVal CodiceProdotto As String, Optional ByVal VersOrdinamento As String = "") As List(Of FaseCicloProduzioneTemp)

        Dim oCon As New System.Data.Odbc.OdbcConnection
        Try
            oCon.ConnectionString = Login.DBAziendaString
            oCon.Open()
            Dim oTran As System.Data.Odbc.OdbcTransaction = Nothing

            Return RecuperaCicloProdottoTemp(oCon, oTran, CodiceProdotto, VersOrdinamento)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If oCon.State <> ConnectionState.Closed Then oCon.Close()
        End Try

    End Function

    ''' <summary>
    ''' Uses the caller's open connection without a transaction. The caller keeps ownership and must
    ''' close it.
    ''' </summary>
    Public Function RecuperaCicloProdottoTemp(ByRef DBdata As OdbcConnection, ByVal CodiceProdotto As String, Optional ByVal VersOrdinamento As String = "") As List(Of FaseCicloProduzioneTemp)

        Try
            Return RecuperaCicloProdottoTemp(DBdata, Nothing, CodiceProdotto, VersOrdinamento)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Returns the phases of one product in SEQUENZA order. The list is empty when the product has
    ''' none, and the result is Nothing on error, so callers can tell "no phases" from "failed".
    ''' </summary>
    Public Function RecuperaCicloProdottoTemp(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceProdotto As String, Optional ByVal VersOrdinamento As String = "") As List(Of FaseCicloProduzioneTemp)

        Try

            Dim ResultList As New List(Of FaseCicloProduzioneTemp)
            ' Keeps rows for the current company or with no company, and only rows whose STATO is
            ' empty or NULL.
            Dim StringaSQL As String = "SELECT * FROM tm_prz_cicli WHERE (DITTA IS NULL OR DITTA = '' OR DITTA='" & Login.Azienda & "') AND (STATO IS NULL OR STATO='')"
            StringaSQL &= " AND CODICEPRODOTTO=? ORDER BY SEQUENZA"
            If If(VersOrdinamento, "").Trim <> "" Then
                Dim Verso As String = VersOrdinamento.Trim.ToUpperInvariant()
                ' Only ASC or DESC, in any case and with spaces trimmed, is appended. For example,
                ' " desc" becomes " DESC", while "up" raises ArgumentException, which the Catch
                ' turns into Nothing.
                If Verso <> "ASC" AndAlso Verso <> "DESC" Then Throw New ArgumentException("VersOrdinamento")
                StringaSQL &= " " & Verso
            End If
            Dim oCmdRicerca As OdbcCommand = Nothing
            ' Passing Nothing as the transaction uses the two-argument constructor. Commands on a
            ' connection with an open transaction need that transaction set.
            If DBdataTran Is Nothing Then
                oCmdRicerca = New OdbcCommand(StringaSQL, DBdata)
            Else
                oCmdRicerca = New OdbcCommand(StringaSQL, DBdata, DBdataTran)
            End If
            oCmdRicerca.Parameters.AddWithValue("@CodiceProdotto", CodiceProdotto & "")
            Dim oDAdata As New OdbcDataAdapter(oCmdRicerca)
            Dim oDTdata As New DataTable
            oDAdata.Fill(oDTdata)
            Dim RigheDati As System.Collections.IEnumerator
            RigheDati = oDTdata.Rows.GetEnumerator()
            ' Rows are mapped in the order the query returned them, so the list keeps the SEQUENZA
            ' sort.
            While RigheDati.MoveNext()
                ResultList.Add(RiempiStrutturaCicloProduzioneTemp(RigheDati))
            End While

            Return ResultList

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Convenience overload that opens and closes its own connection to read one phase by key.
    ''' </summary>
    Public Function RecuperaFaseCicloProdottoTemp(ByVal Chiave As String) As FaseCicloProduzioneTemp

        Dim oCon As New System.Data.Odbc.OdbcConnection
        Try
            oCon.ConnectionString = Login.DBAziendaString
            oCon.Open()
            Dim oTran As System.Data.Odbc.OdbcTransaction = Nothing

            Return RecuperaFaseCicloProdottoTemp(oCon, oTran, Chiave)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If oCon.State <> ConnectionState.Closed Then oCon.Close()
        End Try

    End Function

    ''' <summary>
    ''' Uses the caller's connection with no transaction and leaves it open.
    ''' </summary>
    Public Function RecuperaFaseCicloProdottoTemp(ByRef DBdata As OdbcConnection, ByVal Chiave As String) As FaseCicloProduzioneTemp

        Try
            Return RecuperaFaseCicloProdottoTemp(DBdata, Nothing, Chiave)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Reads one phase by CHIAVE under the same company and STATO filters as the list query.
    ''' </summary>
    Public Function RecuperaFaseCicloProdottoTemp(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As String) As FaseCicloProduzioneTemp

        Try

            Dim StringaSQL As String = "SELECT * FROM tm_prz_cicli WHERE (DITTA IS NULL OR DITTA = '' OR DITTA='" & Login.Azienda & "') AND (STATO IS NULL OR STATO='') AND CHIAVE=?"
            Dim oCmdRicerca As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                oCmdRicerca = New OdbcCommand(StringaSQL, DBdata)
            Else
                oCmdRicerca = New OdbcCommand(StringaSQL, DBdata, DBdataTran)
            End If
            oCmdRicerca.Parameters.AddWithValue("@Chiave", Chiave & "")
            Dim oDAdata As New OdbcDataAdapter(oCmdRicerca)
            Dim oDTdata As New DataTable
            oDAdata.Fill(oDTdata)
            Dim RigheDati As System.Collections.IEnumerator
            RigheDati = oDTdata.Rows.GetEnumerator()
            ' If no row matches, the caller gets this empty object rather than Nothing, so its
            ' Chiave keeps the type's default value. Only Nothing signals an error.
            Dim FaseCicloTemp As New FaseCicloProduzioneTemp
            ' If several rows matched, each overwrites the previous one, so the last row wins.
            While RigheDati.MoveNext()
                FaseCicloTemp = RiempiStrutturaCicloProduzioneTemp(RigheDati)
            End While

            Return FaseCicloTemp

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Inserts a phase row and returns its new CHIAVE, or -1 after logging on any failure. It runs
    ''' on the caller's connection and transaction, and the caller commits or rolls back.
    ''' </summary>
    Public Function InserisciFaseCicloTemp(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, _
                             ByVal CodiceProdotto As String, ByVal FaseProduzione As String, ByVal CentroDiLavoro As String, _
                             ByVal TempoAttrezzaggioDecimal As Decimal, ByVal TempoManodoperaDecimal As Decimal, ByVal NumeroAddetti As Decimal, _
                             ByVal TempoMacchinaDecimal As Decimal, ByVal NumeroMacchine As Decimal, ByVal QuantitaBase As Decimal, ByVal TempoSovrapposizioneDecimal As Decimal, _
                             ByVal OperazioneEsterna As Boolean, ByVal CodiceAttrezzo As String, ByVal DataInizio As Int32, ByVal DataFine As Int32, _
                             ByVal Sequenza As Int32, ByVal MagazzinoPrelievo As String, ByVal MagazzinoVersamento As String, _
                             ByVal SoggettaRilevazione As Boolean, ByVal AutoProgramma As Boolean, ByVal Famiglia As String, ByVal Master As Boolean) As Int32
        Try
            Dim StringaSql As String
            Dim ChiaveIntero As Int32 = 0

            ' The next key is MAX(CHIAVE)+1, or 1 when the table is empty. It is read inside the
            ' same transaction as the insert that uses it.
            StringaSql = "SELECT COALESCE(MAX(CHIAVE)+1,1) FROM tm_prz_cicli"
            Dim Comando As New OdbcCommand(StringaSql, DBdata, DBdataTran)
            Dim Chiave As String = Comando.ExecuteScalar & ""
            ' A blank result leaves the key at 0.
            If Chiave.Trim <> "" Then ChiaveIntero = Int32.Parse(Chiave)

            StringaSql = "INSERT INTO tm_prz_cicli (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,"
            StringaSql &= "CHIAVE,CODICEPRODOTTO,FASEPRODUZIONE,CENTRODILAVORO,TEMPOATTREZZAGGIO,TEMPOMANODOPERA,NUMEROADDETTI,TEMPOMACCHINA,NUMEROMACCHINE,QUANTITABASE,"
            StringaSql &= "TEMPOSOVRAPPOSIZIONE,OPERAZIONEESTERNA,CODICEATTREZZO,DATAINIZIO,DATAFINE,SEQUENZA,MAGAZZINOPRELIEVO,MAGAZZINOVERSAMENTO,SOGGETTARILEVAZIONE,AUTOPROGRAMMA,"
            StringaSql &= "ESITO,FAMIGLIA) VALUES"

            ' Bookkeeping columns are filled from the current login: the row is unlocked (INUSE
            ' 0), timestamped by the server and stamped with the user, program and company, and
            ' STATO is empty so the read queries will see it.
            StringaSql &= "(0,'','',CURRENT_TIMESTAMP,'" & Login.Utente & "','" & Login.ApplicazioneDelTab & "','" & Login.Azienda & "',''," & ChiaveIntero & ","
            StringaSql &= "?,"
            StringaSql &= "?,"
            StringaSql &= "?,"
            ' Decimal.ToString follows the current culture, so a comma decimal separator is
            ' swapped for a dot to form a SQL numeric literal. For example, 1.5 prints as "1,5"
            ' under Italian settings and is written as 1.5.
            StringaSql &= TempoAttrezzaggioDecimal.ToString.Replace(",", ".") & ","
            StringaSql &= TempoManodoperaDecimal.ToString.Replace(",", ".") & ","
            StringaSql &= NumeroAddetti.ToString.Replace(",", ".") & ","
            StringaSql &= TempoMacchinaDecimal.ToString.Replace(",", ".") & ","
            StringaSql &= NumeroMacchine.ToString.Replace(",", ".") & ","
            StringaSql &= QuantitaBase.ToString.Replace(",", ".") & ","
            StringaSql &= TempoSovrapposizioneDecimal.ToString.Replace(",", ".") & ","
            ' Flags are stored as the text 'true' or 'false', the form
            ' RiempiStrutturaCicloProduzioneTemp parses back.
            StringaSql &= "'" & OperazioneEsterna.ToString.ToLower & "',"
            StringaSql &= "?,"
            StringaSql &= DataInizio & ","
            StringaSql &= DataFine & ","
            StringaSql &= Sequenza & ","
            StringaSql &= "?,"
            StringaSql &= "?,"
            StringaSql &= "'" & SoggettaRilevazione.ToString.ToLower & "',"
            ' AUTOPROGRAMMA is written as the number returned by Utility.Convert_BooleanToInt, not
            ' as text like the other flags.
            StringaSql &= Utility.Convert_BooleanToInt(AutoProgramma) & ","
            ' ESITO starts as the result of Utility.ValidateString on an empty string.
            StringaSql &= "'" & Utility.ValidateString("", TelnoVan.TelnoVan.MatchType.StringadiTesto) & "',"
            StringaSql &= "?)"

            Comando = New OdbcCommand(StringaSql, DBdata, DBdataTran)
            ' These seven bindings must follow the order of the "?" placeholders above: product,
            ' phase, work centre, tool, pick warehouse, deposit warehouse, family.
            Comando.Parameters.AddWithValue("@CodiceProdotto", CodiceProdotto & "")
            Comando.Parameters.AddWithValue("@FaseProduzione", FaseProduzione & "")
            Comando.Parameters.AddWithValue("@CentroDiLavoro", CentroDiLavoro & "")
            Comando.Parameters.AddWithValue("@CodiceAttrezzo", CodiceAttrezzo & "")
            Comando.Parameters.AddWithValue("@MagazzinoPrelievo", MagazzinoPrelievo & "")
            Comando.Parameters.AddWithValue("@MagazzinoVersamento", MagazzinoVersamento & "")
            Comando.Parameters.AddWithValue("@Famiglia", Famiglia & "")
            ' Anything other than exactly one inserted row is treated as failure, and the Catch
            ' then returns -1.
            If Comando.ExecuteNonQuery() <> 1 Then Throw New Exception("er_InserisciFaseCiclo_Dati")
            Return ChiaveIntero
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Convenience overload that wraps the update in its own transaction. It commits only when the
    ''' inner update reports success, and otherwise rolls back and returns False.
    ''' </summary>
    Public Function ModificaFaseCicloTemp(ByVal Chiave As String, ByVal FaseProduzione As String, ByVal CentroDiLavoro As String, ByVal TempoAttrezzaggio As Decimal, _
                                    ByVal TempoManodopera As Decimal, ByVal NumeroAddetti As Decimal, ByVal TempoMacchina As Decimal, ByVal NumeroMacchine As Decimal, ByVal QuantitaBase As Decimal, _
                                    ByVal TempoSovrapposizione As Decimal, ByVal CodiceAttrezzo As String, ByVal DataInizio As Int32, _
                                    ByVal DataFine As Int32, ByVal Sequenza As Int32, ByVal OperazioneEsterna As Boolean, _
                                    ByVal MagazzinoPrelievo As String, ByVal MagazzinoVersamento As String, ByVal SoggettaRilevazione As Boolean, ByVal AutoProgramma As Boolean) As Boolean

        Dim oCon As New System.Data.Odbc.OdbcConnection
        Dim oTran As System.Data.Odbc.OdbcTransaction = Nothing
        Try
            oCon.ConnectionString = Login.DBAziendaString
            oCon.Open()
            oTran = oCon.BeginTransaction()

            ' The inner overload returns False instead of throwing, so this raise is what sends a
            ' failed update to the Catch and its rollback.
            If Not ModificaFaseCicloTemp(oCon, oTran, Chiave, FaseProduzione, CentroDiLavoro, TempoAttrezzaggio, TempoManodopera, NumeroAddetti, TempoMacchina, _
                                         NumeroMacchine, QuantitaBase, TempoSovrapposizione, CodiceAttrezzo, _
                                         DataInizio, DataFine, Sequenza, OperazioneEsterna, MagazzinoPrelievo, MagazzinoVersamento, SoggettaRilevazione, AutoProgramma) Then Throw New Exception("impossibile aggiungere fase")

            oTran.Commit()
            oCon.Close()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Runs only if BeginTransaction succeeded. A failure while opening the connection
            ' leaves oTran as Nothing.
            If oTran IsNot Nothing Then oTran.Rollback()
            Return False
        Finally
            If oCon.State <> ConnectionState.Closed Then oCon.Close()
        End Try

    End Function

    ''' <summary>
    ''' Overwrites the editable fields of one phase, found by CHIAVE, on the caller's connection and
    ''' transaction. It returns False after logging if the phase check fails, any error occurs or
    ''' the row count is not one.
    ''' </summary>
    Public Function ModificaFaseCicloTemp(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As String, _
         ByVal FaseProduzione As String, ByVal CentroDiLavoro As String, ByVal TempoAttrezzaggio As Decimal, ByVal TempoManodopera As Decimal, ByVal NumeroAddetti As Decimal, _
         ByVal TempoMacchina As Decimal, ByVal NumeroMacchine As Decimal, ByVal QuantitaBase As Decimal, ByVal TempoSovrapposizione As Decimal, _
         ByVal CodiceAttrezzo As String, ByVal DataInizio As Int32, ByVal DataFine As Int32, ByVal Sequenza As Int32, ByVal OperazioneEsterna As Boolean, _
         ByVal MagazzinoPrelievo As String, ByVal MagazzinoVersamento As String, ByVal SoggettaRilevazione As Boolean, ByVal AutoProgramma As Boolean) As Boolean

        Try
            ' The key is checked through RecuperaFaseCicloProdotto, and the returned object must
            ' have Chiave above 0. If that call returns Nothing, reading .Chiave throws and the
            ' Catch returns False.
            If RecuperaFaseCicloProdotto(DBdata, DBdataTran, Chiave).Chiave <= 0 Then Throw New Exception("er_RecuperaFaseCicloProdotto")

            ' CODICEPRODOTTO, FAMIGLIA, DITTA, STATO and the PW bookkeeping columns are not in the
            ' SET list, so an edit leaves them as they were.
            Dim StringaSql As String = "UPDATE tm_prz_cicli SET FASEPRODUZIONE = ?,"
            StringaSql &= " CENTRODILAVORO = ?,"
            StringaSql &= " TEMPOATTREZZAGGIO = " & TempoAttrezzaggio.ToString.Replace(",", ".") & ","
            StringaSql &= " TEMPOMANODOPERA = " & TempoManodopera.ToString.Replace(",", ".") & ","
            StringaSql &= " NUMEROADDETTI = " & NumeroAddetti.ToString.Replace(",", ".") & ","
            StringaSql &= " TEMPOMACCHINA = " & TempoMacchina.ToString.Replace(",", ".") & ","
            StringaSql &= " NUMEROMACCHINE = " & NumeroMacchine.ToString.Replace(",", ".") & ","
            StringaSql &= " QUANTITABASE = " & QuantitaBase.ToString.Replace(",", ".") & ","
            StringaSql &= " TEMPOSOVRAPPOSIZIONE = " & TempoSovrapposizione.ToString.Replace(",", ".") & ","
            StringaSql &= " OPERAZIONEESTERNA='" & OperazioneEsterna.ToString.ToLower & "',"
            StringaSql &= " CODICEATTREZZO=?,"
            StringaSql &= " DATAINIZIO=" & DataInizio & ","
            StringaSql &= " DATAFINE=" & DataFine & ","
            StringaSql &= " SEQUENZA=" & Sequenza & ","
            StringaSql &= " MAGAZZINOPRELIEVO=?,"
            StringaSql &= " MAGAZZINOVERSAMENTO=?,"
            StringaSql &= " SOGGETTARILEVAZIONE='" & SoggettaRilevazione.ToString.ToLower & "',"
            StringaSql &= " AUTOPROGRAMMA=" & Utility.Convert_BooleanToInt(AutoProgramma)
            StringaSql &= " WHERE CHIAVE=?"

            Dim comando As New OdbcCommand(StringaSql, DBdata, DBdataTran)
            ' Binding order must match the placeholders: phase, work centre, tool, pick warehouse,
            ' deposit warehouse, then the key used in WHERE.
            comando.Parameters.AddWithValue("@FaseProduzione", FaseProduzione & "")
            comando.Parameters.AddWithValue("@CentroDiLavoro", CentroDiLavoro & "")
            comando.Parameters.AddWithValue("@CodiceAttrezzo", CodiceAttrezzo & "")
            comando.Parameters.AddWithValue("@MagazzinoPrelievo", MagazzinoPrelievo & "")
            comando.Parameters.AddWithValue("@MagazzinoVersamento", MagazzinoVersamento & "")
            comando.Parameters.AddWithValue("@Chiave", Chiave & "")
            ' Exactly one updated row is required. No match, or a key shared by several rows,
            ' fails the update and, in the wrapper, rolls back the transaction.
            If comando.ExecuteNonQuery() <> 1 Then Throw New Exception("er_ModificaFase")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

#End Region



End Class
