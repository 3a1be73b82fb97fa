' Inserts one row into dt_arch_filt that stores the search-filter values of a document, inside the
' caller's ODBC transaction. The single method builds the INSERT as text: a fixed list of audit
' and filter columns, plus extra columns taken from an optional hashtable of column name to value.
' Those extra values are first converted according to the field configuration loaded for the
' document type. Any remaining hashtable entries are then converted according to their runtime
' type. Every failure is logged and reported as False instead of being thrown to the caller.
Imports System.IO
Imports System.IO.Compression
Imports TelnoVan.TelnoVan
Imports System.Web

Partial Public Class FunzioniDocumentale

    ''' <summary>
    ''' Returns True only when exactly one row was inserted. The connection and transaction are used
    ''' only to run the configuration lookup and the INSERT. HashPArchSost keys are matched as
    ''' trimmed upper-case column names.
    ''' </summary>
    Private Function SettaFiltriRicercaDocumento_Inserisci(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, _
                                                       ByVal CodiceDocumento As Integer, ByVal TipoDoc As String, ByVal EleIntestatario As String, _
                                                       ByVal Prodotto As String, ByVal Lotto As Integer, ByVal Commessa As String, ByVal ClieFatt As String, _
                                                       ByVal rifClieSped As String, ByVal Agente As String, ByVal Capozona As String, ByVal Consorzio As String, _
                                                       ByVal Associazione As String, ByVal CausaleVenditaTrasporto As String, ByVal CausaleAcquistoRicezione As String, _
                                                       ByVal Protocollo As String, ByVal DataProtocollo As Integer, ByVal Valuta As String, ByVal Importo As Decimal, _
                                                       Optional ByVal HashPArchSost As Collections.Hashtable = Nothing) As Boolean
        Try
            Dim DbCampi As String = ""
            Dim SQLPostCampiDef As String = ""
            ' The lookup runs even when HashPArchSost is empty, so a Nothing result makes the
            ' whole insert fail through the Catch below.
            Dim ListaCampi As Collections.ArrayList = RecuperaListaConfPAggDoc(DBdata, DBdataTran, TipoDoc, False)
            If ListaCampi Is Nothing Then Throw New Exception("er_RecuperaListaConfPAggDoc_" & TipoDoc)
            Dim ItmLista As ConfigPAggDoc
            ' With a Nothing or empty hashtable, DbCampi and SQLPostCampiDef stay empty and only
            ' the fixed columns are written.
            If Not HashPArchSost Is Nothing AndAlso HashPArchSost.Count > 0 Then
                If ListaCampi.Count > 0 Then
                    ' Only configured fields that have a matching hashtable key are added. DbCampi
                    ' and SQLPostCampiDef grow in step, each entry prefixed by a comma, so that
                    ' column and value positions line up.
                    For Each ItmLista In ListaCampi
                        If (ItmLista.Campo & "").Trim <> "" AndAlso HashPArchSost.ContainsKey((ItmLista.Campo & "").Trim.ToUpper) Then

                            DbCampi = DbCampi & "," & (ItmLista.Campo & "").Trim.ToUpper

                            Select Case ItmLista.TipologiaCampo
                                ' Logical fields are written as integers. Integers and
                                ' integer-looking strings pass through unchanged, while other
                                ' strings go through Boolean.Parse. A string such as "yes" makes
                                ' Boolean.Parse throw, which ends in the Catch and a False result.
                                Case TipologiaCampo.Logico
                                    Dim TipoDaConv As Type = HashPArchSost.Item((ItmLista.Campo & "").Trim.ToUpper).GetType
                                    Select Case True
                                        Case TipoDaConv = GetType(Boolean)
                                            SQLPostCampiDef &= "," & Utility.Convert_BooleanToInt(HashPArchSost.Item((ItmLista.Campo & "").Trim.ToUpper))
                                        Case TipoDaConv = GetType(Integer)
                                            SQLPostCampiDef &= "," & HashPArchSost.Item((ItmLista.Campo & "").Trim.ToUpper)
                                        Case TipoDaConv = GetType(String)
                                            Dim PW_Convert As String = HashPArchSost.Item((ItmLista.Campo & "").Trim.ToUpper)
                                            Dim Out_Integer As Integer = 0
                                            If Integer.TryParse(PW_Convert, Out_Integer) Then
                                                SQLPostCampiDef &= "," & HashPArchSost.Item((ItmLista.Campo & "").Trim.ToUpper)
                                            Else
                                                SQLPostCampiDef &= "," & Utility.Convert_BooleanToInt(Boolean.Parse(HashPArchSost.Item((ItmLista.Campo & "").Trim.ToUpper)))
                                            End If
                                    End Select
                                ' The decimal is parsed with the current culture, and its text
                                ' form then has any comma replaced by a dot for the SQL literal.
                                ' For example, 12,5 in an Italian culture becomes 12.5. If parsing
                                ' fails, a mandatory field aborts the insert, and an optional one
                                ' uses the trimmed ValorDefault as written, or 0.
                                Case TipologiaCampo.Numerico2
                                    Dim PW_Convert As String = HashPArchSost.Item((ItmLista.Campo & "").Trim.ToUpper)
                                    Dim Appoggio As Decimal = 0
                                    If Decimal.TryParse(PW_Convert, Appoggio) = False Then
                                        If ItmLista.Obbligatorio Then
                                            Throw New Exception("er_OBBLIGATORIO_" & ItmLista.Campo)
                                        Else
                                            If (ItmLista.ValorDefault & "").Trim <> "" Then
                                                SQLPostCampiDef &= "," & (ItmLista.ValorDefault & "").Trim
                                            Else
                                                SQLPostCampiDef &= ",0"
                                            End If
                                        End If
                                    Else
                                        SQLPostCampiDef &= "," & Appoggio.ToString.Replace(",", ".")
                                    End If
                                ' On a successful parse the original hashtable value is written,
                                ' not the parsed Appoggio. The failure handling is the same as for
                                ' Numerico2.
                                Case TipologiaCampo.Numerico
                                    Dim PW_Convert As String = HashPArchSost.Item((ItmLista.Campo & "").Trim.ToUpper)
                                    Dim Appoggio As Integer = 0
                                    If Integer.TryParse(PW_Convert, Appoggio) = False Then
                                        If ItmLista.Obbligatorio Then
                                            Throw New Exception("er_OBBLIGATORIO_" & ItmLista.Campo)
                                        Else
                                            If (ItmLista.ValorDefault & "").Trim <> "" Then
                                                SQLPostCampiDef &= "," & (ItmLista.ValorDefault & "").Trim
                                            Else
                                                SQLPostCampiDef &= ",0"
                                            End If
                                        End If
                                    Else
                                        SQLPostCampiDef &= "," & HashPArchSost.Item((ItmLista.Campo & "").Trim.ToUpper)
                                    End If
                                Case Else
                                    ' Every other field type is written as a quoted string escaped
                                    ' by ValidateString.
                                    SQLPostCampiDef &= ",'" & Utility.ValidateString(HashPArchSost.Item((ItmLista.Campo & "").Trim.ToUpper) & "", MatchType.SQL) & "'"
                            End Select
                        End If
                    Next
                End If

                ' This second pass adds hashtable entries that no configured field claimed. It
                ' checks the key exactly as stored against the comma-separated names collected so
                ' far. The value is converted by its runtime type instead of by configuration.
                For Each NomeColonnaDef As DictionaryEntry In HashPArchSost
                    If Not DbCampi.Split(",").Contains(NomeColonnaDef.Key) Then
                        DbCampi &= "," & (NomeColonnaDef.Key & "").Trim.ToUpper
                        Select Case NomeColonnaDef.Value.GetType
                            Case GetType(Boolean)
                                SQLPostCampiDef &= "," & Utility.Convert_BooleanToInt(NomeColonnaDef.Value)
                            Case GetType(Integer)
                                ' Integer and Decimal values are rounded to six places and given a
                                ' dot as decimal separator. For example, 3,14159265 becomes
                                ' 3.141593.
                                SQLPostCampiDef &= "," & Math.Round(NomeColonnaDef.Value, 6).ToString.Replace(",", ".")
                            Case GetType(Decimal)
                                SQLPostCampiDef &= "," & Math.Round(NomeColonnaDef.Value, 6).ToString.Replace(",", ".")
                            Case Else
                                SQLPostCampiDef &= ",'" & Utility.ValidateString(NomeColonnaDef.Value & "", MatchType.SQL) & "'"
                        End Select
                    End If
                Next
            End If

            ' The fixed columns come first and end with IMPORTO without a trailing comma, because
            ' every extra name in DbCampi already begins with a comma.
            Dim sQuery As String = "INSERT INTO dt_arch_filt (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,"
            sQuery &= "CODICEDOCUMENTO,ELEINTESTATARIO,PRODOTTO,LOTTO,COMMESSA,CLIEFATT,RIFCLIESPED,AGENTE,CAPOZONA,CONSORZIO,ASSOCIAZIONE,"
            sQuery &= "CAUSALEVENDITATRASPORTO,CAUSALEACQUISTORICEZIONE,PROTOCOLLO,DATAPROTOCOLLO,VALUTA,IMPORTO"
            If (DbCampi & "").Trim <> "" Then sQuery &= DbCampi
            ' The VALUES list mirrors the column list. INUSE is 0, USERINUSE and PRGINUSE are
            ' empty, and PWDATA is the database's CURRENT_TIMESTAMP. User, application tab and
            ' company come from Login, and STATO is empty.
            sQuery &= ") VALUES (0,'','',"
            sQuery &= "CURRENT_TIMESTAMP,'" & Utility.ValidateString(Login.Utente & "", MatchType.SQL) & "','" & Utility.ValidateString(Login.ApplicazioneDelTab & "", MatchType.SQL) & "',"
            sQuery &= "'" & Utility.ValidateString(Login.Azienda & "", MatchType.SQL) & "','',"
            ' CodiceDocumento, Lotto and DataProtocollo are integers and are concatenated
            ' unquoted.
            sQuery &= CodiceDocumento & ","
            sQuery &= "'" & Utility.ValidateString(EleIntestatario & "", MatchType.SQL) & "',"
            sQuery &= "'" & Utility.ValidateString(Prodotto & "", MatchType.SQL) & "',"
            sQuery &= Lotto & ","
            sQuery &= "'" & Utility.ValidateString(Commessa & "", MatchType.SQL) & "',"
            sQuery &= "'" & Utility.ValidateString(ClieFatt & "", MatchType.SQL) & "',"
            sQuery &= "'" & Utility.ValidateString(rifClieSped & "", MatchType.SQL) & "',"
            sQuery &= "'" & Utility.ValidateString(Agente & "", MatchType.SQL) & "',"
            sQuery &= "'" & Utility.ValidateString(Capozona & "", MatchType.SQL) & "',"
            sQuery &= "'" & Utility.ValidateString(Consorzio & "", MatchType.SQL) & "',"
            sQuery &= "'" & Utility.ValidateString(Associazione & "", MatchType.SQL) & "',"
            sQuery &= "'" & Utility.ValidateString(CausaleVenditaTrasporto & "", MatchType.SQL) & "',"
            sQuery &= "'" & Utility.ValidateString(CausaleAcquistoRicezione & "", MatchType.SQL) & "',"
            sQuery &= "'" & Utility.ValidateString(Protocollo & "", MatchType.SQL) & "',"
            sQuery &= DataProtocollo & ","
            sQuery &= "'" & Utility.ValidateString(Valuta & "", MatchType.SQL) & "',"
            ' Importo is rounded to six decimals and its comma, if any, becomes a dot. For
            ' example, 1234,5678912 becomes 1234.567891.
            sQuery &= Math.Round(Importo, 6).ToString.Replace(",", ".")
            ' The extra values are appended in the same order as their names were appended to
            ' DbCampi.
            If (SQLPostCampiDef & "").Trim <> "" Then sQuery &= SQLPostCampiDef
            ' Any trailing comma is removed before the list is closed.
            If sQuery.EndsWith(",") Then sQuery = sQuery.TrimEnd(",")
            sQuery &= ")"
            Dim cmd As New Odbc.OdbcCommand(sQuery, DBdata, DBdataTran)
            ' Any affected-row count other than 1 is treated as a failure.
            If cmd.ExecuteNonQuery <> 1 Then Throw New Exception("er_dt_archiviodocumentale_filtri")
            Return True
        Catch ex As Exception
            ' No rollback happens here. The exception is logged with the current user and the
            ' caller only sees False.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

End Class
