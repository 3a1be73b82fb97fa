' Builds in-memory structures from database rows and holds the list of hidden system accounts.
' ValoreCampo turns DBNull into Nothing, so each filler can supply defaults with If(...) for
' numbers and dates and with & "" for strings. UtentiNascosti offers the same account names both
' as a case-insensitive membership test and as a quoted SQL list. The DataRow overload of
' RiempiStrutturaUtente wraps its row in an enumerator positioned on that row.
Partial Public Class FunzioniPegasoWeb

    ''' <summary>System accounts kept out of password reset and of new user codes.</summary>
    Public NotInheritable Class UtentiNascosti
        Public Shared ReadOnly Elenco As String() = {"assistenza", "jalvevio", "import", "admetm"}
        Public Shared Function Contiene(ByVal Utente As String) As Boolean
            ' Trims the name and ignores case, so " Import " matches, and Nothing becomes "",
            ' which matches no entry.
            Return Elenco.Contains((Utente & "").Trim, StringComparer.OrdinalIgnoreCase)
        End Function
        ''' <summary>The accounts as a quoted SQL list, for NOT IN (...).</summary>
        Public Shared Function StringaSQL() As String
            ' Produces 'a','b',... with the names joined as they stand.
            Return "'" & String.Join("','", Elenco) & "'"
        End Function
    End Class

    ''' <summary>
    ''' Riga is Object, so the lookup by column name is late-bound and works for both DataRow and
    ''' OdbcDataReader.
    ''' </summary>
    Private Shared Function ValoreCampo(ByVal Riga As Object, ByVal Campo As String) As Object
        Dim v As Object = Riga(Campo)
        Return If(IsDBNull(v), Nothing, v)
    End Function

    ''' <summary>A pw_user_pswreset row.</summary>
    Private Function RiempiStrutturaRichiestaResetPassword(ByVal Reader As IEnumerator(Of DataRow)) As RichiestaResetPassword
        Dim r As DataRow = Reader.Current
        ' A NULL string column gives "", a NULL date gives Date.MinValue and a NULL SEQUENZA gives
        ' 0.
        Return New RichiestaResetPassword With {.Utente = ValoreCampo(r, "UTENTE") & "", .Token = ValoreCampo(r, "TOKEN") & "", .Mail = ValoreCampo(r, "MAIL") & "",
            .Provenienza = ValoreCampo(r, "PROVENIENZA") & "", .DataScadenza = If(ValoreCampo(r, "DATASCADENZA"), Date.MinValue),
            .DataInserimento = If(ValoreCampo(r, "DATACREAZIONE"), Date.MinValue), .Sequenza = If(ValoreCampo(r, "SEQUENZA"), 0)}
    End Function

    ''' <summary>A pw_contstd_doc row.</summary>
    Private Function RiempiStrutturaContiContDefault(ByVal Reader As OdbcDataReader) As ContiContDefault
        ' OMAGGIO and SCONTOPAG are True for any nonzero value and False for 0 or NULL.
        Return New ContiContDefault With {.Chiave = If(ValoreCampo(Reader, "CHIAVE"), 0), .Ciclo = If(ValoreCampo(Reader, "CICLO"), 0),
            .ContoStandard = ValoreCampo(Reader, "CONTOSTANDARD") & "", .CentroDiCosto = ValoreCampo(Reader, "CENTRODICOSTO") & "",
            .VoceDiCosto = ValoreCampo(Reader, "VOCEDICOSTO") & "", .TipoRiga = If(ValoreCampo(Reader, "TIPORIGA"), 0),
            .LocaleEstero = If(ValoreCampo(Reader, "LOCALEESTERO"), 0), .Omaggio = CInt(If(ValoreCampo(Reader, "OMAGGIO"), 0)) <> 0,
            .ScontoPagamento = CInt(If(ValoreCampo(Reader, "SCONTOPAG"), 0)) <> 0, .Causale = ValoreCampo(Reader, "CAUSALE") & ""}
    End Function

    ''' <summary>The user structure of one user row.</summary>
    Public Function RiempiStrutturaUtente(ByVal Riga As DataRow) As StrutturaUtente
        Dim Righe As IEnumerator = New DataRow() {Riga}.GetEnumerator()
        ' A new enumerator sits before its first element, so MoveNext is needed for Current to be
        ' the row.
        Righe.MoveNext()
        Return RiempiStrutturaUtente(Righe)
    End Function

End Class
