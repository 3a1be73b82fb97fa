' Builds the text of a SELECT over one table for a popup lookup: a distinct code column, an
' optional description column and, outside autocomplete mode, the column of each advanced filter
' entry. The constructor keeps the login and creates the utility object that GeneraSql uses to
' decrypt the table name and extra filters, escape typed values and log errors. Conditions are
' gathered as a chain of " AND ..." fragments, the first " AND " is cut, and for a row count the
' query is wrapped in COUNT(*) over a derived table. Any exception is logged and Nothing is
' returned.
Imports System.Globalization
Imports TelnoVan

Public Class GeneraSql
    Private Utility As TelnoVan.TelnoVan
    Private Login As TelnoVan.TelnoVan.StrutturaLogin

    Public Sub New(ByVal LoginValue As TelnoVan.TelnoVan.StrutturaLogin)
        ' Login is stored before the utility object is created from it, and GeneraSql later reads
        ' Login.Azienda for the company filter.
        Login = LoginValue
        Utility = New TelnoVan.TelnoVan(Login)
    End Sub

    Public Function GeneraSql(ByVal NomeTabella As String, ByVal CampoCodice As String, ByVal AliasCod As String, _
                              ByVal CampoDescrizione As String, ByVal AliasDesc As String, _
                              ByVal UsaFiltroStato As Boolean, ByVal UsaFiltroDitta As Boolean, _
                              ByVal AltriFiltri As String, _
                              ByVal ValoreCodice As String, ByVal ValoreDescrizione As String, _
                              ByVal ArrayConfigurazioneAvanzato As ArrayList, ByVal count As Boolean, _
                              ByVal orderBy As String, ByVal groupBy As String, _
                              ByVal CampoDitta As String, _
                              Optional ByVal ModalitaAuotcomplete As Boolean = False) As String
        Try
            Dim SqlString As String = "SELECT "
            ' With count True the result has the form SELECT COUNT(*) FROM (SELECT DISTINCT
            ' ...)tabx; the closing ")tabx" is added at the end, and ORDER BY is left out of the
            ' inner query.
            If count = True Then
                SqlString &= " COUNT(*)  FROM (SELECT "
            End If
            SqlString = SqlString & " DISTINCT " & CampoCodice
            ' Appending "" turns Nothing into an empty string so Trim cannot fail; the same
            ' pattern guards every optional argument below.
            If (AliasCod & "").Trim <> "" Then SqlString = SqlString & " AS " & (AliasCod & "").Trim
            ' Every selected column is followed by a comma, and the trailing one is removed once
            ' the column list is complete.
            SqlString = SqlString & ","
            If (CampoDescrizione & "").Trim <> "" Then
                SqlString = SqlString & CampoDescrizione
                If (AliasDesc & "").Trim <> "" Then SqlString = SqlString & " AS " & (AliasDesc & "").Trim
                SqlString = SqlString & ","
            End If
            ' In autocomplete mode the advanced filter columns are not selected, but their
            ' conditions further down are still applied.
            If Not ModalitaAuotcomplete Then
                If ArrayConfigurazioneAvanzato IsNot Nothing Then
                    For Each objElementoConfigurazioneAvanzato As PopupGenerico.ConfigurazioneFiltroPopUpAvanzato In ArrayConfigurazioneAvanzato
                        SqlString = SqlString & objElementoConfigurazioneAvanzato.Campo & ","
                    Next
                End If
            End If
            If SqlString.EndsWith(",") Then
                SqlString = SqlString.Remove(SqlString.Length - 1, 1)
            End If
            ' The table name is passed in encrypted and decrypted only here.
            SqlString = SqlString & " FROM " & Utility.DecryptData(NomeTabella & "")
            'FILTRO AGGIUNTIVO
            Dim StrFiltroAggiuntitvo As String = ""
            If UsaFiltroStato Then
                StrFiltroAggiuntitvo = StrFiltroAggiuntitvo & " AND (STATO='' OR STATO IS NULL)"
            End If
            If UsaFiltroDitta Then
                If (CampoDitta & "").Trim <> "" Then
                    ' Rows pass when the company column is null, empty or equal to the logged-in
                    ' company; the column DITTA is used when CampoDitta is blank.
                    StrFiltroAggiuntitvo = StrFiltroAggiuntitvo & " AND (" & CampoDitta & " IS NULL OR " & CampoDitta & "='' OR " & CampoDitta & "='" & Login.Azienda & "')"
                Else
                    StrFiltroAggiuntitvo = StrFiltroAggiuntitvo & " AND (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')"
                End If
            End If

            ' Autocomplete needs a description column and matches the typed code text against the
            ' code, the description or "code - description", so typing "12 - Vi" finds code 12
            ' with description "Viti".
            If ModalitaAuotcomplete AndAlso (CampoDescrizione & "").Trim <> "" Then
                StrFiltroAggiuntitvo = StrFiltroAggiuntitvo & " AND ((" & CampoCodice & " LIKE '%" & Utility.ValidateString(ValoreCodice, TelnoVan.TelnoVan.MatchType.Sql) & "%' OR " & CampoDescrizione & " LIKE '%" & Utility.ValidateString(ValoreCodice, TelnoVan.TelnoVan.MatchType.Sql) & "%' OR CONCAT(" & CampoCodice & ",' - '," & CampoDescrizione & ") LIKE '%" & Utility.ValidateString(ValoreCodice, TelnoVan.TelnoVan.MatchType.Sql) & "%'))"
            Else
                If (ValoreCodice & "").Trim <> "" AndAlso (CampoCodice & "").Trim <> "" Then
                    StrFiltroAggiuntitvo = StrFiltroAggiuntitvo & " AND " & CampoCodice & " LIKE '%" & Utility.ValidateString(ValoreCodice, TelnoVan.TelnoVan.MatchType.Sql) & "%'"
                End If
                If (ValoreDescrizione & "").Trim <> "" AndAlso (CampoDescrizione & "").Trim <> "" Then
                    StrFiltroAggiuntitvo = StrFiltroAggiuntitvo & " AND " & CampoDescrizione & " LIKE '%" & Utility.ValidateString(ValoreDescrizione, TelnoVan.TelnoVan.MatchType.Sql) & "%'"
                End If
            End If
            ' The decrypted filter is wrapped in parentheses so an OR inside it cannot widen the
            ' preceding AND conditions.
            If (AltriFiltri & "").Trim <> "" AndAlso (Utility.DecryptData(AltriFiltri)).Trim <> "" Then StrFiltroAggiuntitvo = StrFiltroAggiuntitvo & " AND (" & Utility.DecryptData(AltriFiltri) & ")"
            If ArrayConfigurazioneAvanzato IsNot Nothing Then
                For Each objElementoConfigurazioneAvanzato As PopupGenerico.ConfigurazioneFiltroPopUpAvanzato In ArrayConfigurazioneAvanzato
                    ' Entries with a blank value add no condition.
                    If (objElementoConfigurazioneAvanzato.ValoreInputatoFiltro & "").Trim = "" Then Continue For
                    ' Single quotes are doubled so the value can sit inside a quoted SQL literal.
                    Dim ValoreSicuro As String = objElementoConfigurazioneAvanzato.ValoreInputatoFiltro.Replace("'", "''")
                    Select Case objElementoConfigurazioneAvanzato.TipoCampo
                        Case TelnoVan.TelnoVan.TipologiaCampo.Val 'contiene quello aggiunto
                            StrFiltroAggiuntitvo = StrFiltroAggiuntitvo & " AND " & objElementoConfigurazioneAvanzato.Campo & " LIKE'%" & ValoreSicuro & "%'"
                        Case TelnoVan.TelnoVan.TipologiaCampo.ID, TelnoVan.TelnoVan.TipologiaCampo.Frecce 'numerico
                            Dim ValoreNumerico As Decimal
                            ' Parsing uses the invariant culture without thousands separators, so
                            ' "1.5" gives Campo=1.5 while "1,5" fails and is compared as the
                            ' quoted text '1,5'.
                            If Decimal.TryParse(objElementoConfigurazioneAvanzato.ValoreInputatoFiltro, NumberStyles.AllowLeadingWhite Or NumberStyles.AllowTrailingWhite Or NumberStyles.AllowLeadingSign Or NumberStyles.AllowDecimalPoint, CultureInfo.InvariantCulture, ValoreNumerico) Then
                                StrFiltroAggiuntitvo = StrFiltroAggiuntitvo & " AND " & objElementoConfigurazioneAvanzato.Campo & "=" & ValoreNumerico.ToString(CultureInfo.InvariantCulture)
                            Else
                                StrFiltroAggiuntitvo = StrFiltroAggiuntitvo & " AND " & objElementoConfigurazioneAvanzato.Campo & "='" & ValoreSicuro & "'"
                            End If
                        Case TelnoVan.TelnoVan.TipologiaCampo.DropMulti, TelnoVan.TelnoVan.TipologiaCampo.ValMulti, TelnoVan.TelnoVan.TipologiaCampo.CodMulti
                            ' A comma-separated value becomes a list, so "A,B" gives Campo IN
                            ' ('A','B').
                            StrFiltroAggiuntitvo = StrFiltroAggiuntitvo & " AND " & objElementoConfigurazioneAvanzato.Campo & " IN ('" & ValoreSicuro.Replace(",", "','") & "')"
                        Case TelnoVan.TelnoVan.TipologiaCampo.CampoMulti
                            StrFiltroAggiuntitvo = StrFiltroAggiuntitvo & " AND " & objElementoConfigurazioneAvanzato.Campo
                            ' Here '#' separates the values and a leading '!' negates the list, so
                            ' "!X#Y" gives Campo NOT IN ('X','Y').
                            If objElementoConfigurazioneAvanzato.ValoreInputatoFiltro.StartsWith("!") Then StrFiltroAggiuntitvo = StrFiltroAggiuntitvo & " NOT "
                            StrFiltroAggiuntitvo = StrFiltroAggiuntitvo & " IN ('" & ValoreSicuro.TrimStart("!"c).Replace("#", "','") & "') "

                        Case Else 'txt o numerici a popup
                            StrFiltroAggiuntitvo = StrFiltroAggiuntitvo & " AND " & objElementoConfigurazioneAvanzato.Campo & "='" & ValoreSicuro & "'"
                    End Select
                Next
            End If

            If StrFiltroAggiuntitvo <> "" Then
                SqlString = SqlString & " WHERE "
                ' Cuts the five characters of the first " AND " so the clause starts with a
                ' condition.
                If StrFiltroAggiuntitvo.StartsWith(" AND ") = True Then StrFiltroAggiuntitvo = StrFiltroAggiuntitvo.Remove(0, 5)
                SqlString = SqlString & StrFiltroAggiuntitvo
            End If

            ' When counting, GROUP BY stays inside the derived table, so the count is of groups.
            If (groupBy & "").Trim <> "" Then SqlString = SqlString & " GROUP BY " & groupBy
            If Not count AndAlso (orderBy & "").Trim <> "" Then SqlString = SqlString & " ORDER BY " & orderBy
            If count = True Then SqlString = SqlString & ")tabx"
            Return SqlString
        Catch ex As Exception
            ' Callers receive Nothing instead of an exception and must check for it.
            Utility.LogRecord(ex, "PWNET")
            Return Nothing
        End Try

    End Function
End Class
