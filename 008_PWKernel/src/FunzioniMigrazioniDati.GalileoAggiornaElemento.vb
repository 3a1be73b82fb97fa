' Copies a customer or supplier element into account tables on an ODBC connection, inside a
' transaction the caller supplies, and recomputes or corrects import header outcomes.
' Galileo_AggiornaElemento cuts and normalises the name, short name, first address, nation codes,
' tax ids and bank coordinates. It then inserts or updates CGANA00F and CGPCO00F keyed by the
' standard account, and also CGANA01F when Persona is "F". Nation and bank lookups go through the
' separate read connection, and AS400_CalcolaNazione maps nation codes through lomb_convcodas.
' BTSYS_CorreggiHead rewrites a header row and then calls BTSYS_AggiornaHeadEsito, which rebuilds
' the combined note and outcome from the head, row and payment tables. Each public method logs any
' exception with the login user and returns False, and none of them commits or rolls back.
Imports System.Data.Odbc

Partial Public Class FunzioniMigrazioniDati


    ''' <summary>
    ''' Writes run on DBAS400 within DBAS400Tran, while nation and bank lookups read from
    ''' DBDataRead. Returns True on success, and also when there is no standard account, in which
    ''' case nothing is written.
    ''' </summary>
    Public Function Galileo_AggiornaElemento(ByRef DBAS400 As OdbcConnection, ByRef DBAS400Tran As OdbcTransaction, ByRef DBDataRead As OdbcConnection, ByVal ObjEle As FunzioniElementi.AnagraficaElementi, ByVal ObjPfin As FunzioniElementi.ParametriFinanziari, ByVal ListaIndirizzi As ArrayList) As Boolean
        Try
            Dim Sql As String = ""

            ' With no standard account there is no key for any of the tables, so the method skips
            ' all writes and still reports success.
            If ObjPfin.ContoStandard = "" Then
                Return True
            End If

            Dim FAna As New FunzioniAnagrafiche(Login)
            Dim RAGSCA As String = ""
            ' RAGSCA keeps at most 40 characters of the company name and feeds DSCOCP and COGSCB.
            ' For example, a 52-character name keeps its first 40 characters.
            If ObjEle.RagioneSociale.Length > 40 Then
                RAGSCA = ObjEle.RagioneSociale.Substring(0, 40)
            Else
                RAGSCA = ObjEle.RagioneSociale
            End If


            ' RAGBCC is the short name written to SIGLCP. It uses Sigla when that is not empty and
            ' the company name otherwise, cut to 13 characters in both cases.
            Dim RAGBCC As String = ""
            If ObjEle.Sigla <> "" Then
                If ObjEle.Sigla.Length > 13 Then
                    RAGBCC = ObjEle.Sigla.Substring(0, 13)
                Else
                    RAGBCC = ObjEle.Sigla
                End If
            Else
                If ObjEle.RagioneSociale.Length > 13 Then
                    RAGBCC = ObjEle.RagioneSociale.Substring(0, 13)
                Else
                    RAGBCC = ObjEle.RagioneSociale
                End If
            End If


            'Indirizzo
            Dim Indirizzo As New FunzioniElementi.AnagraficaIndirizzo
            ' Only the first address in the list is used. With an empty list a new blank address
            ' object is used instead, and concatenating with an empty string below turns Nothing
            ' fields into empty strings before Trim.
            If ListaIndirizzi.Count > 0 Then
                Indirizzo = CType(ListaIndirizzi(0), FunzioniElementi.AnagraficaIndirizzo)
            End If
            ' Street and house number are joined by a space and trimmed. The result is then cut to
            ' 60 characters, locality to 30, province to 2 and postcode to 5.
            Dim INDICA As String = (Indirizzo.Via & " " & Indirizzo.Civico).Trim
            If INDICA.Length > 60 Then INDICA = INDICA.Substring(0, 60)
            Dim LOCACA As String = (Indirizzo.Localita & "").Trim
            If LOCACA.Length > 30 Then LOCACA = LOCACA.Substring(0, 30)
            Dim PROVCA As String = (Indirizzo.Provincia & "").Trim
            If PROVCA.Length > 2 Then PROVCA = PROVCA.Substring(0, 2)
            Dim CAPOCA As String = (Indirizzo.CAP & "").Trim
            If CAPOCA.Length > 5 Then CAPOCA = CAPOCA.Substring(0, 5)


            Dim NAZICA As String = ""
            ' For nation 82, NAZICA stays empty. Any other code must map through
            ' AS400_CalcolaNazione, and a Nothing result (no mapping, code of zero or less, or a
            ' logged lookup error) aborts the whole update through the Catch below.
            If Not ObjEle.Nazione = 82 Then
                NAZICA = AS400_CalcolaNazione(DBDataRead, ObjEle.Nazione)
                If NAZICA Is Nothing Then
                    Throw New Exception("ER_AS400_CalcolaNazione_" & ObjEle.Nazione & "_" & ObjEle.Codice)
                End If
            End If

            Dim Naz As FunzioniAnagrafiche.Nazione
            ' This lookup runs for every nation, 82 included, and a Codice of zero or less counts
            ' as not found. Its PrefissoNazione2 goes to CISOCA and is also used to strip the VAT
            ' number.
            Naz = FAna.RecuperaNazione(DBDataRead, ObjEle.Nazione)
            If Naz.Codice <= 0 Then
                Throw New Exception("er_RecuperaNAzione_" & ObjEle.Nazione)
            End If

            Dim PIVACA As String = "", CDFICA As String = ""
            Dim CISOCA As String = "", prefissoNazione As String = ""

            prefissoNazione = Naz.PrefissoNazione2
            ' The VAT number loses every space and every occurrence of the prefix, not just a
            ' leading one, and its apostrophes are doubled for the SQL literal. For example, " IT
            ' 123 45" with nation 82 becomes "12345".
            If ObjEle.Nazione = 82 OrElse ObjEle.Nazione = 982 Then
                PIVACA = ObjEle.PartitaIVA.Trim.Replace(" ", "").Replace("IT", "").Replace("'", "''")
            Else
                PIVACA = ObjEle.PartitaIVA.Trim.Replace(" ", "").Replace(prefissoNazione, "").Replace("'", "''")
            End If

            ' The fiscal code gets the same space removal and apostrophe doubling, but no prefix
            ' is stripped.
            CDFICA = ObjEle.CodiceFiscale.Trim.Replace(" ", "").Replace("'", "''")


            'Controllo Banca
            Dim CABICA As String = "0"
            Dim CCABCA As String = "0"
            Dim DENCAB52 As String = "", NomeBanca As String = ""
            Dim LOCCAB52 As String = ""
            Dim DENCAB35 As String = "", IndirizzoBanca As String = ""
            Dim LOCCAB35 As String = ""

            ' Bank coordinates come from one of two sources. The first is a bank code looked up in
            ' the registry, where a record with an empty Codice raises an error. The second is an
            ' IBAN field of exactly 11 characters.
            If ObjPfin.Codice > 0 AndAlso ObjPfin.Banca <> "" Then
                Dim bank As FunzioniAnagrafiche.Banca = FAna.RecuperaBanca(DBDataRead, ObjPfin.Banca)
                If (bank.Codice & "").Trim = "" Then
                    Throw New Exception("er_RecuperaBanca_" & ObjPfin.Banca)
                End If
                CABICA = bank.Abi
                CCABCA = bank.Cab
                ' Description and address are split only when both ABI and CAB are empty or "0".
                ' Each keeps its first 35 characters, and up to 35 more go to the second variable.
                ' For example, an 80-character description gives imp 45, capped at 35, so
                ' characters 35 to 69 go to LOCCAB52.
                If (CABICA = "" OrElse CABICA = "0") AndAlso (CCABCA = "" OrElse CCABCA = "0") Then
                    NomeBanca = bank.Descrizione
                    If NomeBanca.Length > 35 Then
                        Dim imp As Integer = NomeBanca.Length - 35
                        If imp > 35 Then imp = 35
                        LOCCAB52 = NomeBanca.Substring(35, imp)
                        NomeBanca = NomeBanca.Substring(0, 35)
                    End If
                    IndirizzoBanca = bank.Indirizzo
                    If IndirizzoBanca.Length > 35 Then
                        Dim imp As Integer = IndirizzoBanca.Length - 35
                        If imp > 35 Then imp = 35
                        LOCCAB35 = IndirizzoBanca.Substring(35, imp)
                        IndirizzoBanca = IndirizzoBanca.Substring(0, 35)
                    End If
                End If
            ElseIf ObjPfin.Codice > 0 AndAlso ObjPfin.IBAN <> "" AndAlso ObjPfin.IBAN.Length = 11 Then
                If ObjPfin.IBAN.Contains(" ") Then
                    CABICA = ObjPfin.IBAN.Split(" ")(0)
                    CCABCA = ObjPfin.IBAN.Split(" ")(1)
                ElseIf ObjPfin.IBAN.Contains("-") Then
                    CABICA = ObjPfin.IBAN.Split("-")(0)
                    CCABCA = ObjPfin.IBAN.Split("-")(1)
                End If
            End If

            ' The lookup or the split can yield an empty part, as "-1234567890" does for ABI.
            ' Resetting it to "0" keeps the unquoted numeric SQL valid.
            If CABICA = "" Then CABICA = "0"
            If CCABCA = "" Then CCABCA = "0"

            'Inserisco il cliente
            Sql = "SELECT COUNT(*) FROM LOM90DAT.CGANA00F WHERE CONTCA='" & ApiciSql(ObjPfin.ContoStandard) & "'"
            Dim cmd As New OdbcCommand(Sql, DBAS400, DBAS400Tran)
            Dim Ris As Integer = cmd.ExecuteScalar
            If Ris = 0 Then

                Sql = "INSERT INTO LOM90DAT.CGANA00F (AT01CA,PROFCA,DT01CA,DTMNCA,CDDTCA,CONTCA,INDICA,LOCACA,PROVCA,CAPOCA,NAZICA,CISOCA,PIVACA,CDFICA,PEFSCA,CDPGCA,"
                Sql &= "CABICA,CCABCA,IBANCA,CDAGCA,CDVACA,COAQCA)"
                ' Creation and modification dates are both today as yyyyMMdd numbers, and '01' is
                ' a fixed value for CDDTCA.
                Sql &= " VALUES('" & ObjEle.Stato & "','PEGASO'," & Date.Now.ToString("yyyyMMdd") & "," & Date.Now.ToString("yyyyMMdd") & ",'01',"

                Sql &= "'" & ApiciSql(ObjPfin.ContoStandard) & "',"

                Sql &= "'" & Utility.ValidateString(INDICA, TelnoVan.TelnoVan.MatchType.CharsAlphaNumericWithSpace) & "',"
                Sql &= "'" & Utility.ValidateString(LOCACA, TelnoVan.TelnoVan.MatchType.CharsAlphaNumericWithSpace) & "',"
                Sql &= "'" & PROVCA & "',"
                Sql &= "'" & CAPOCA & "',"
                Sql &= "'" & NAZICA & "',"
                Sql &= "'" & prefissoNazione & "',"
                Sql &= "'" & PIVACA & "',"
                Sql &= "'" & CDFICA & "',"
                ' PEFSCA is 'X' only for Persona "F"; every other value writes an empty string.
                If ObjEle.Persona = "F" Then Sql &= "'X'," Else Sql &= "'',"
                Sql &= "'" & ObjPfin.ModalitaPagamento & "',"

                Sql &= CABICA & ","
                Sql &= CCABCA & ","
                Sql &= "'" & ApiciSql(ObjPfin.IBAN) & "',"
                Sql &= "'" & ApiciSql(ObjEle.Agente) & "',"

                ' Currency maps USD to 'US' and BHD to 'BD', and any other currency writes an
                ' empty code.
                Select Case ObjEle.Valuta
                    Case "USD"
                        Sql &= "'US',"
                    Case "BHD"
                        Sql &= "'BD',"
                    Case Else
                        Sql &= "'',"
                End Select
                Sql &= "'" & ObjPfin.ContoContropartita & "')"
                cmd = New OdbcCommand(Sql, DBAS400, DBAS400Tran)
                cmd.ExecuteNonQuery()


                Sql = "INSERT INTO LOM90DAT.CGPCO00F (AT01CP,PROFCP,DTIMCP,DT01CP,CDDTCP,CONTCP,SIGLCP,DSCOCP,TPCOCP,GESTCP,PAAPCP,CLFOCP)"
                Sql &= " VALUES('" & ObjEle.Stato & "','PEGASO'," & Date.Now.ToString("yyyyMMdd") & "," & Date.Now.ToString("yyyyMMdd") & ",'01',"
                Sql &= "'" & ApiciSql(ObjPfin.ContoStandard) & "',"
                Sql &= "'" & Utility.ValidateString(RAGBCC, TelnoVan.TelnoVan.MatchType.CharsAlphaNumericWithSpace) & "',"
                Sql &= "'" & Utility.ValidateString(RAGSCA, TelnoVan.TelnoVan.MatchType.CharsAlphaNumericWithSpace) & "',"
                ' TPCOCP is 'A' for CLIENTE and 'P' for FORNITORE, and CLFOCP below is 'C' and 'F'
                ' for the same two types. Any other Tipo appends nothing for these columns.
                Select Case ObjEle.Tipo
                    Case "CLIENTE"
                        Sql &= "'A',"
                    Case "FORNITORE"
                        Sql &= "'P',"
                End Select

                ' State "A" is written to GESTCP as 'S', and any other state is copied unchanged.
                If ObjEle.Stato = "A" Then
                    Sql &= "'S',"
                Else
                    Sql &= "'" & ObjEle.Stato & "',"
                End If

                ' PAAPCP is set to '*' only on insert, and the update branch leaves it untouched.
                Sql &= "'*',"

                Select Case ObjEle.Tipo
                    Case "CLIENTE"
                        Sql &= "'C')"
                    Case "FORNITORE"
                        Sql &= "'F')"
                End Select
                cmd = New OdbcCommand(Sql, DBAS400, DBAS400Tran)
                cmd.ExecuteNonQuery()

            Else
                ' The update rewrites the same data columns as the insert but keeps the creation
                ' date and CDDTCA, and it refreshes only the modification date.
                Sql = "UPDATE LOM90DAT.CGANA00F SET "
                Sql &= " AT01CA='" & ObjEle.Stato & "',"
                Sql &= " PROFCA='PEGASO',"
                Sql &= " DTMNCA=" & Date.Now.ToString("yyyMMdd") & ","

                Sql &= " INDICA='" & Utility.ValidateString(INDICA, TelnoVan.TelnoVan.MatchType.CharsAlphaNumericWithSpace) & "',"
                Sql &= " LOCACA='" & Utility.ValidateString(LOCACA, TelnoVan.TelnoVan.MatchType.CharsAlphaNumericWithSpace) & "',"
                Sql &= " PROVCA='" & PROVCA & "',"
                Sql &= " CAPOCA='" & CAPOCA & "',"
                Sql &= " NAZICA='" & NAZICA & "',"
                Sql &= " CISOCA='" & prefissoNazione & "',"
                Sql &= " PIVACA='" & PIVACA & "',"
                Sql &= " CDFICA='" & CDFICA & "',"
                If ObjEle.Persona = "F" Then Sql &= " PEFSCA='X'," Else Sql &= " PEFSCA='',"
                Sql &= " CDPGCA='" & ObjPfin.ModalitaPagamento & "',"
                Sql &= " CABICA=" & CABICA & ","
                Sql &= " CCABCA=" & CCABCA & ","
                Sql &= " IBANCA='" & ApiciSql(ObjPfin.IBAN) & "',"
                Sql &= " CDAGCA='" & ApiciSql(ObjEle.Agente) & "',"
                Select Case ObjEle.Valuta
                    Case "USD"
                        Sql &= " CDVACA='US',"
                    Case "BHD"
                        Sql &= " CDVACA='BD',"
                    Case Else
                        Sql &= " CDVACA='',"
                End Select
                Sql &= " COAQCA='" & ObjPfin.ContoContropartita & "'"
                Sql &= " WHERE CONTCA ='" & ApiciSql(ObjPfin.ContoStandard) & "'"
                cmd = New OdbcCommand(Sql, DBAS400, DBAS400Tran)
                cmd.ExecuteNonQuery()

                ' On this table the update sets DT01CP, the column that gets today's date on
                ' insert, and leaves DTIMCP and PAAPCP as they are.
                Sql = "UPDATE LOM90DAT.CGPCO00F SET"
                Sql &= " AT01CP='" & ObjEle.Stato & "',"
                Sql &= " PROFCP='PEGASO',"
                Sql &= " DT01CP=" & Date.Now.ToString("yyyyMMdd") & ","
                Sql &= " SIGLCP='" & Utility.ValidateString(RAGBCC, TelnoVan.TelnoVan.MatchType.CharsAlphaNumericWithSpace) & "',"
                Sql &= " DSCOCP='" & Utility.ValidateString(RAGSCA, TelnoVan.TelnoVan.MatchType.CharsAlphaNumericWithSpace) & "',"
                Select Case ObjEle.Tipo
                    Case "CLIENTE"
                        Sql &= " TPCOCP='A',"
                    Case "FORNITORE"
                        Sql &= " TPCOCP='P',"
                End Select

                If ObjEle.Stato = "A" Then
                    Sql &= " GESTCP='S',"
                Else
                    Sql &= " GESTCP='" & ObjEle.Stato & "',"
                End If

                Select Case ObjEle.Tipo
                    Case "CLIENTE"
                        Sql &= " CLFOCP='C'"
                    Case "FORNITORE"
                        Sql &= " CLFOCP='F'"
                End Select

                Sql &= " WHERE CONTCP='" & ApiciSql(ObjPfin.ContoStandard) & "'"
                cmd = New OdbcCommand(Sql, DBAS400, DBAS400Tran)
                cmd.ExecuteNonQuery()
            End If

            'Tabella Privati Nominativo 
            'CLIENTE PRIVATO
            If ObjEle.Persona = "F" Then

                'Conto Standard
                Sql = "SELECT COUNT(*) FROM LOM90DAT.CGANA01F WHERE CONTCB='" & ApiciSql(ObjPfin.ContoStandard) & "'"
                cmd = New OdbcCommand(Sql, DBAS400, DBAS400Tran)
                Ris = cmd.ExecuteScalar
                If Ris = 0 Then

                    Sql = "INSERT INTO LOM90DAT.CGANA01F (AT01CB,PROFCB,DT01CB,DTMNCB,CDDTCB,CONTCB,COGSCB,INDSCB,LOCSCB,PROSCB,CAPSCB,NAZSCB)"
                    Sql &= " VALUES('" & ObjEle.Stato & "','PEGASO'," & Date.Now.ToString("yyyyMMdd") & "," & Date.Now.ToString("yyyyMMdd") & ",'01',"

                    Sql &= "'" & ApiciSql(ObjPfin.ContoStandard) & "',"

                    Sql &= "'" & Utility.ValidateString(RAGSCA, TelnoVan.TelnoVan.MatchType.CharsAlphaNumericWithSpace) & "',"
                    Sql &= "'" & Utility.ValidateString(INDICA, TelnoVan.TelnoVan.MatchType.CharsAlphaNumericWithSpace) & "',"
                    Sql &= "'" & Utility.ValidateString(LOCACA, TelnoVan.TelnoVan.MatchType.CharsAlphaNumericWithSpace) & "',"
                    Sql &= "'" & PROVCA & "',"
                    Sql &= "'" & CAPOCA & "',"
                    Sql &= "'" & NAZICA & "')"
                    cmd = New OdbcCommand(Sql, DBAS400, DBAS400Tran)
                    cmd.ExecuteNonQuery()

                Else
                    Sql = "UPDATE LOM90DAT.CGANA01F SET "
                    Sql &= " AT01CB='" & ObjEle.Stato & "',"
                    Sql &= " PROFCB='PEGASO',"
                    ' Only the modification date is refreshed here, and the creation fields from
                    ' the insert stay unchanged.
                    Sql &= " DTMNCB=" & Date.Now.ToString("yyyMMdd") & ","

                    Sql &= " COGSCB='" & Utility.ValidateString(RAGSCA, TelnoVan.TelnoVan.MatchType.CharsAlphaNumericWithSpace) & "',"
                    Sql &= " INDSCB='" & Utility.ValidateString(INDICA, TelnoVan.TelnoVan.MatchType.CharsAlphaNumericWithSpace) & "',"
                    Sql &= " LOCSCB='" & Utility.ValidateString(LOCACA, TelnoVan.TelnoVan.MatchType.CharsAlphaNumericWithSpace) & "',"
                    Sql &= " PROSCB='" & PROVCA & "',"
                    Sql &= " CAPSCB='" & CAPOCA & "',"
                    Sql &= " NAZSCB='" & NAZICA & "'"

                    Sql &= " WHERE CONTCB='" & ApiciSql(ObjPfin.ContoStandard) & "'"
                    cmd = New OdbcCommand(Sql, DBAS400, DBAS400Tran)
                    cmd.ExecuteNonQuery()
                End If

            End If  'IF UTENTE PRIVATO

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Doubles apostrophes so the value can sit inside a single-quoted SQL literal, and
    ''' concatenation turns Nothing into an empty string.
    ''' </summary>
    Private Shared Function ApiciSql(ByVal Valore As String) As String
        Return (Valore & "").Replace("'", "''")
    End Function

    ''' <summary>
    ''' Overload for callers without a transaction: it passes Nothing as the transaction, so the
    ''' command runs outside any transaction.
    ''' </summary>
    Private Function AS400_CalcolaNazione(ByRef DBData As OdbcConnection, ByVal NazionePW As Integer) As String
        Try
            Return AS400_CalcolaNazione(DBData, Nothing, NazionePW)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns "" for nation 82 and the CODICEAS of a matching row for positive codes. The row must
    ''' have DITTA empty, null or equal to the login company, and STATO empty or null. Returns
    ''' Nothing when no row matches, the value is DBNull, the code is zero or less, or the query
    ''' fails, so callers must tell "" apart from Nothing.
    ''' </summary>
    Private Function AS400_CalcolaNazione(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal NazionePW As Integer) As String
        Try
            Dim Risultato As String = ""

            If NazionePW = 82 Then
                Risultato = ""
            ElseIf NazionePW > 0 Then
                Dim Sql As String = "Select CODICEAS FROM lomb_convcodas WHERE (DITTA Is NULL Or DITTA='' OR DITTA='" & Login.Azienda & "') AND (STATO IS NULL OR STATO='') AND TIPO='NAZIONE' AND CODICE=" & NazionePW
                Dim cmd As OdbcCommand = Nothing
                ' The transaction is attached only when one was given, because Nothing would not
                ' match a connection that has a pending transaction.
                If DBDataTran Is Nothing Then
                    cmd = New OdbcCommand(Sql, DBData)
                Else
                    cmd = New OdbcCommand(Sql, DBData, DBDataTran)
                End If
                ' If several rows match, ExecuteScalar returns the first column of the first row.
                Dim myObj As Object = cmd.ExecuteScalar()
                If Not myObj Is Nothing AndAlso Not myObj Is DBNull.Value Then
                    Risultato = CStr(myObj & "")
                Else
                    Risultato = Nothing
                End If
            Else
                Risultato = Nothing
            End If

            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Tabella is a prefix for the _head, _rows and _pagg tables. Non-empty notes are joined with
    ''' commas, commas go only between non-empty parts, and the result is written with the derived
    ''' outcome. Fails when no header row has the key.
    ''' </summary>
    Public Function BTSYS_AggiornaHeadEsito(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Chiave As Integer, ByVal Tabella As String) As Boolean
        Try
            Dim Sql As String, cmd As OdbcCommand
            Dim NotaEsito As String = "", EsitoTestata As EsitoImportBtSys = EsitoImportBtSys.NoErrori
            Dim NotaEsitoPagg As String = "", NotaEsitoRighe As String = "", NotaEsitoFull As String = ""
            Dim EsitoFull As EsitoImportBtSys = EsitoImportBtSys.NoErrori

            'Cerco la testata
            Sql = "SELECT ESITO,NOTAESITO FROM " & Tabella & "_head WHERE CHIAVE=" & Chiave
            cmd = New OdbcCommand(Sql, DBData, DBDataTran)
            ' If several header rows match, the last one read wins, and with none the note stays
            ' empty and the outcome stays NoErrori. An empty ESITO makes CInt throw, which ends in
            ' a logged False.
            Using rec As OdbcDataReader = cmd.ExecuteReader
            While rec.Read
                NotaEsito = (rec("NOTAESITO") & "").Trim
                EsitoTestata = CInt((rec("ESITO") & "").Trim)
            End While
            End Using

            'CERCO RIGHE
            Sql = "SELECT NOTAESITO FROM " & Tabella & "_rows WHERE KTESTATA=" & Chiave
            cmd = New OdbcCommand(Sql, DBData, DBDataTran)
            Using recRighe As OdbcDataReader = cmd.ExecuteReader
                ' Empty row notes are skipped, so rows with notes "B", "" and "C" give "B,C".
                While recRighe.Read
                    Dim NotaRiga As String = (recRighe("NOTAESITO") & "").Trim
                    If NotaRiga <> "" Then
                        If NotaEsitoRighe <> "" Then NotaEsitoRighe &= ","
                        NotaEsitoRighe &= NotaRiga
                    End If
                End While
            End Using

            'CERCO PAGAMENTO
            Sql = "SELECT NOTAESITO FROM " & Tabella & "_pagg WHERE KTESTATA=" & Chiave
            cmd = New OdbcCommand(Sql, DBData, DBDataTran)
            ' ExecuteScalar reads only the first payment row. No row or a DBNull value becomes ""
            ' through the concatenation.
            NotaEsitoPagg = (cmd.ExecuteScalar() & "").Trim

            'NOTA ESITO FULL
            NotaEsitoFull = NotaEsito
            If (NotaEsitoRighe = "") = False Then
                If (NotaEsitoFull = "") = False Then
                    NotaEsitoFull &= "," & NotaEsitoRighe
                Else
                    NotaEsitoFull &= NotaEsitoRighe
                End If
            End If
            If (NotaEsitoPagg = "") = False Then
                If (NotaEsitoFull = "") = False Then
                    NotaEsitoFull &= "," & NotaEsitoPagg
                Else
                    NotaEsitoFull &= NotaEsitoPagg
                End If
            End If

            ' The four header outcomes listed are kept as they are. Any other outcome becomes
            ' Corretto when the combined note is empty and ConErrori when it is not.
            Select Case EsitoTestata
                Case EsitoImportBtSys.BollaDuplicata, EsitoImportBtSys.BollaGiaImportata, EsitoImportBtSys.Importato, EsitoImportBtSys.MovimentazioneBloccata
                    EsitoFull = EsitoTestata
                Case Else
                    If (NotaEsitoFull = "") = True Then
                        EsitoFull = EsitoImportBtSys.Corretto
                    Else
                        EsitoFull = EsitoImportBtSys.ConErrori
                    End If
            End Select

            'AGGIORNO HEAD
            Sql = "UPDATE " & Tabella & "_head SET"
            Sql &= " NOTAESITOFULL='" & Utility.ValidateString(NotaEsitoFull, TelnoVan.TelnoVan.MatchType.CharsAlphaNumericWithSpacePunDotComma) & "',"
            Sql &= " ESITOFULL=" & EsitoFull
            Sql &= " WHERE CHIAVE=" & Chiave
            cmd = New OdbcCommand(Sql, DBData, DBDataTran)
            ' Zero affected rows means no header has this key, and the exception turns that into a
            ' logged False.
            If cmd.ExecuteNonQuery() < 1 Then
                Throw New Exception("er_BTSYS_AggiornaHeadEsito__" & Chiave)
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Updates one header of garrorel_alldati_btsis_head by key. cli_tmp, dst_tmp and a non-empty
    ''' NOTAESITO go in as ODBC positional "?" parameters, and the other text fields are filtered
    ''' through ValidateString.
    ''' </summary>
    Public Function BTSYS_CorreggiHead(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Chiave As Integer, ByVal nr_bolla As String, ByVal data As Integer, ByVal causale As String, ByVal h_bolla As String, ByVal cod_cli As String, ByVal cli_tmp As String, ByVal nome_cli As String, ByVal cod_dst As String, ByVal nome_dst As String, ByVal dst_tmp As String, ByVal cod_vet As String, ByVal nome_vet As String, ByVal aspetto As String, ByVal cod_pag As String, ByVal trasport As String, ByVal cartrasp As String, ByVal nota As String, ByVal NOTAESITO As String) As Boolean
        Try
            Dim Sql As String = "UPDATE garrorel_alldati_btsis_head SET"
            Dim cmd As OdbcCommand = Nothing
            Sql &= " nr_bolla='" & Utility.ValidateString(nr_bolla, TelnoVan.TelnoVan.MatchType.CharsAlphaNumericWithSpacePunDotComma) & "',"
            Sql &= " data=" & data & ","
            Sql &= " causale='" & Utility.ValidateString(causale, TelnoVan.TelnoVan.MatchType.CharsAlphaNumericWithSpacePunDotComma) & "',"
            Sql &= " h_bolla='" & Utility.ValidateString(h_bolla, TelnoVan.TelnoVan.MatchType.CharsAlphaNumericWithSpacePunDotComma) & "',"
            Sql &= " cod_cli='" & Utility.ValidateString(cod_cli, TelnoVan.TelnoVan.MatchType.CharsAlphaNumericWithSpacePunDotComma) & "',"
            Sql &= " cli_tmp=?,"
            Sql &= " nome_cli='" & Utility.ValidateString(nome_cli, TelnoVan.TelnoVan.MatchType.CharsAlphaNumericWithSpacePunDotComma) & "',"
            Sql &= " cod_dst='" & Utility.ValidateString(cod_dst, TelnoVan.TelnoVan.MatchType.CharsAlphaNumericWithSpacePunDotComma) & "',"
            Sql &= " nome_dst='" & Utility.ValidateString(nome_dst, TelnoVan.TelnoVan.MatchType.CharsAlphaNumericWithSpacePunDotComma) & "',"
            Sql &= " dst_tmp=?,"
            Sql &= " cod_vet='" & Utility.ValidateString(cod_vet, TelnoVan.TelnoVan.MatchType.CharsAlphaNumericWithSpacePunDotComma) & "',"
            Sql &= " nome_vet='" & Utility.ValidateString(nome_vet, TelnoVan.TelnoVan.MatchType.CharsAlphaNumericWithSpacePunDotComma) & "',"
            Sql &= " aspetto='" & Utility.ValidateString(aspetto, TelnoVan.TelnoVan.MatchType.CharsAlphaNumericWithSpacePunDotComma) & "',"
            Sql &= " cod_pag='" & Utility.ValidateString(cod_pag, TelnoVan.TelnoVan.MatchType.CharsAlphaNumericWithSpacePunDotComma) & "',"
            Sql &= " trasport='" & Utility.ValidateString(trasport, TelnoVan.TelnoVan.MatchType.CharsAlphaNumericWithSpacePunDotComma) & "',"
            Sql &= " cartrasp='" & Utility.ValidateString(cartrasp, TelnoVan.TelnoVan.MatchType.CharsAlphaNumericWithSpacePunDotComma) & "',"
            Sql &= " nota='" & Utility.ValidateString(nota, TelnoVan.TelnoVan.MatchType.CharsAlphaNumericWithSpacePunDotComma) & "',"
            ' TrimEnd removes every trailing comma, so "x,," becomes "x". A note that remains sets
            ' ESITO to 3 through a parameter, and an empty one writes '' with ESITO 1.
            If NOTAESITO.EndsWith(",") = True Then NOTAESITO = NOTAESITO.TrimEnd(",")
            If NOTAESITO <> "" Then
                Sql &= "NOTAESITO=?,ESITO=" & 3
            Else
                Sql &= "NOTAESITO='',ESITO=" & 1
            End If
            Sql &= " WHERE CHIAVE=" & Chiave
            cmd = New OdbcCommand(Sql, DBData, DBDataTran)
            ' ODBC binds "?" placeholders by position, not by name, so these must be added in the
            ' order cli_tmp, dst_tmp, NOTAESITO, matching their order in the SQL.
            cmd.Parameters.AddWithValue("@cli_tmp", cli_tmp)
            cmd.Parameters.AddWithValue("@dst_tmp", dst_tmp)
            ' The note parameter is added only when its placeholder was emitted, so parameter
            ' count and placeholders stay equal.
            If NOTAESITO <> "" Then cmd.Parameters.AddWithValue("@NOTAESITO", NOTAESITO)
            If cmd.ExecuteNonQuery() < 1 Then
                Throw New Exception("er_BTSYS_CorreggiHead__" & Chiave)
            End If
            ' The combined outcome is rebuilt inside the same transaction, so ESITOFULL reflects
            ' the corrected note. A failure there also makes this method return False.
            If BTSYS_AggiornaHeadEsito(DBData, DBDataTran, Chiave, "garrorel_alldati_btsis") = False Then
                Throw New Exception("er_BTSYS_AggiornaHeadEsito_" & Chiave)
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

End Class
