' Confirms bulk product costs and manages cost markup configurations. Confirmation updates
' st_coststprod for one validity period, narrowed by product classification filters. The markup
' configurations in pw_calcoststpr are read, inserted and modified. The configuration operations
' come in overloads: one opens its own connection from Login.DBAziendaString (and, for writes, a
' transaction it commits or rolls back) and passes it to an overload that takes the caller's
' connection and optional transaction, which builds and runs the SQL text. Each method catches its
' exceptions, logs them with Utility.LogRecord and returns False or Nothing instead of throwing.
' Reads and the update only touch rows whose DITTA is null, empty or Login.Azienda and whose STATO
' is null or empty.
Imports System.Data.Odbc
Imports TelnoVan.Extensions.StringExtensions

Partial Public Class FunzioniProdotti

#Region " GESTIONE COSTI DI MASSA "

    ''' <summary>
    ''' Sets CONFERMATO = 1 on every cost row whose VALIDITADA and VALIDITAA both equal the
    ''' arguments, limited to products that match all non-empty filters together (AND). It runs on
    ''' the caller's connection and transaction and never commits or rolls back, so when it returns
    ''' False the caller must undo its own work. With every string filter empty and
    ''' FiltroLivelloProd NonImpostato, every product in that validity period is confirmed.
    ''' </summary>
    Public Function ConfermaCostiDiMassa(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction,
                                         ByVal ValiditaDa As Integer, ByVal ValiditaA As Integer,
                                         ByVal FiltroLivelloProd As FunzioniProdotti.LivelloProdotto,
                                         ByVal FiltroClsMerc As String, ByVal FiltroFamiglia As String,
                                         ByVal FiltroMacroFamiglia As String, ByVal FiltroRaggMacroFamiglia As String,
                                         ByVal FiltroGruppo As String, ByVal FiltroSottoGruppo As String,
                                         ByVal FiltroMacroSottoGruppo As String, ByVal FiltroTipoProdotto As String,
                                         ByVal FiltroTipologia As String, ByVal FiltroMacroTipologia As String,
                                         ByVal FiltroMarca As String) As Boolean

        Try

            ' The licence check comes before any SQL, so an unlicensed session gets False without
            ' touching the database.
            If Not Login.validLicense Then
                Throw New Exception("er_validLicence")
            End If

            ' Leggo i parametri delle configurazioni generali della ditta
            Dim ConfigDitta As Dictionary(Of String, String) = Utility.GetParameters("GestioneProdotti", "", True)

            ' Each entry is a complete condition on an_prod columns. Later they are joined with
            ' AND inside a PRODOTTO IN subquery, so a product must satisfy all of them.
            Dim FiltriProdotto As New List(Of String)

            ' The enum is cast to its integer explicitly, so the column is compared with a number.
            If FiltroLivelloProd <> LivelloProdotto.NonImpostato Then FiltriProdotto.Add("LIVELLOPROD = " & CInt(FiltroLivelloProd))
            If FiltroClsMerc.IsNotEmpty Then FiltriProdotto.Add("CLASSEMERCEOLOGICA IN ('" & String.Join("','", FiltroClsMerc.Split(","c).Select(Function(f) Utility.ValidateString(f)).ToArray) & "')")
            If FiltroFamiglia.IsNotEmpty Then FiltriProdotto.Add("FAMIGLIA IN ('" & String.Join("','", FiltroFamiglia.Split(","c).Select(Function(f) Utility.ValidateString(f)).ToArray) & "')")
            ' The macro-family filter never compares the product directly. It selects from
            ' an_prod_fam, scoped by Utility.SQL_DittaStato, the families whose MACROFAM is in the
            ' list, and keeps products belonging to those families.
            If FiltroMacroFamiglia.IsNotEmpty Then FiltriProdotto.Add("FAMIGLIA IN ( SELECT CODICE FROM an_prod_fam WHERE " & Utility.SQL_DittaStato(True, True, "DITTA", "") & " AND MACROFAM IN ('" & String.Join("','", FiltroMacroFamiglia.Split(","c).Select(Function(f) Utility.ValidateString(f)).ToArray) & "'))")
            ' This filter goes down two levels: grouping codes select macro families in
            ' an_prod_macfam, those select families in an_prod_fam, and those select products.
            ' Each level is scoped by Utility.SQL_DittaStato.
            If FiltroRaggMacroFamiglia.IsNotEmpty Then FiltriProdotto.Add("FAMIGLIA IN ( SELECT CODICE FROM an_prod_fam WHERE " & Utility.SQL_DittaStato(True, True, "DITTA", "") & " AND MACROFAM IN (" &
                                                                            "   SELECT CODICE FROM an_prod_macfam WHERE " & Utility.SQL_DittaStato(True, True, "DITTA", "") &
                                                                            "   AND CODICERAGGR IN ('" & String.Join("','", FiltroRaggMacroFamiglia.Split(","c).Select(Function(f) Utility.ValidateString(f)).ToArray) & "') ))")
            If FiltroGruppo.IsNotEmpty Then FiltriProdotto.Add("GRUPPO IN ('" & String.Join("','", FiltroGruppo.Split(","c).Select(Function(f) Utility.ValidateString(f)).ToArray) & "')")
            If FiltroSottoGruppo.IsNotEmpty Then FiltriProdotto.Add("SOTTOGRUPPO IN ('" & String.Join("','", FiltroSottoGruppo.Split(","c).Select(Function(f) Utility.ValidateString(f)).ToArray) & "')")
            If FiltroMacroSottoGruppo.IsNotEmpty Then FiltriProdotto.Add("SOTTOGRUPPO IN ( SELECT CODICE FROM an_prod_stgr WHERE " & Utility.SQL_DittaStato(True, True, "DITTA", "") & " AND MACROSTGR IN ('" & String.Join("','", FiltroMacroSottoGruppo.Split(","c).Select(Function(f) Utility.ValidateString(f)).ToArray) & "'))")
            If FiltroTipoProdotto.IsNotEmpty Then FiltriProdotto.Add("TIPOPRODOTTO IN ('" & String.Join("','", FiltroTipoProdotto.Split(","c).Select(Function(f) Utility.ValidateString(f)).ToArray) & "')")
            If FiltroTipologia.IsNotEmpty Then FiltriProdotto.Add("TIPOLOGIA IN ('" & String.Join("','", FiltroTipologia.Split(","c).Select(Function(f) Utility.ValidateString(f)).ToArray) & "')")
            If FiltroMacroTipologia.IsNotEmpty Then FiltriProdotto.Add("TIPOLOGIA IN ( SELECT CODICE FROM an_prod_tplg WHERE " & Utility.SQL_DittaStato(True, True, "DITTA", "") & " AND MACROTPLG IN ('" & String.Join("','", FiltroMacroTipologia.Split(","c).Select(Function(f) Utility.ValidateString(f)).ToArray) & "'))")
            If FiltroMarca.IsNotEmpty Then
                ' The brand is treated as a list of codes only when the company parameter is
                ' present and parses as True. A stored value that Boolean.Parse rejects throws,
                ' and the method then returns False.
                If ConfigDitta.ContainsKey("C_PRODOTTI_MARCA_TABELLATO") AndAlso Boolean.Parse(ConfigDitta("C_PRODOTTI_MARCA_TABELLATO")) Then
                    FiltriProdotto.Add("MARCA IN ('" & String.Join("','", FiltroMarca.Split(","c).Select(Function(f) Utility.ValidateString(f)).ToArray) & "')")
                Else
                    ' Otherwise the whole filter text, commas included, is one pattern with only a
                    ' leading wildcard, so it matches brands ending with it: "ACME" matches
                    ' "SUPERACME" but not "ACMEPRO".
                    FiltriProdotto.Add("MARCA LIKE '%" & Utility.ValidateString(FiltroMarca) & "'")
                End If
            End If

            ' Creo l'istruzione SQL
            Dim StrSql As String = "UPDATE st_coststprod SET CONFERMATO = 1" &
                                   " WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND (STATO IS NULL OR STATO = '')"

            ' Both bounds are compared for equality, not as a range. A row whose period only
            ' overlaps the requested one is left unconfirmed.
            StrSql &= " AND VALIDITADA = " & ValiditaDa
            StrSql &= " AND VALIDITAA = " & ValiditaA

            ' With no product filter the subquery is left out, so no product restriction applies.
            If FiltriProdotto.Count > 0 Then
                StrSql &= " AND PRODOTTO IN ("
                StrSql &= "     SELECT CODICE FROM an_prod"
                ' The product subquery applies the same company rule as the cost rows.
                StrSql &= "     WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "')"
                StrSql &= "     AND " & String.Join(" AND ", FiltriProdotto.ToArray)
                StrSql &= " )"
            End If

            ' Passo l'istruzione alla classe OdbcCommand
            Dim OleDbCommand As New OdbcCommand(StrSql, DBData, DBDataTran)

            ' Eseguo l'istruzione di aggiornamento
            If OleDbCommand.ExecuteNonQuery() <= 0 Then
                ' An update that touches zero rows counts as a failure. The exception carries both
                ' bounds and is turned into False by the handler below.
                Throw New Exception("er_ConfermaCostiDiMassa_" & ValiditaDa & "_" & ValiditaA)
            End If

            Return True

        Catch ex As Exception
            ' The exception is logged and not rethrown. Callers only see the Boolean.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

#End Region

#Region " MAGGIORAZIONI COSTI DI MASSA "

    ''' <summary>
    ''' Copies the row the enumerator currently points at into a new ConfigMagg, reading each field
    ''' by column name. The caller must already have called MoveNext successfully. The values are
    ''' assigned through implicit conversion. A missing column or a failed conversion is logged and
    ''' yields Nothing, and the list overload then stores Nothing at that position.
    ''' </summary>
    Private Function RiempiStrutturaConfigMagg(ByVal RigheDati As IEnumerator) As ConfigMagg
        Try
            Return New ConfigMagg With {
                .Chiave = RigheDati.Current("CHIAVE"),
                .Descrizione = RigheDati.Current("DESCRIZIONE"),
                .TipoCost = RigheDati.Current("TIPOCOSTO"),
                .TipoVal = RigheDati.Current("TIPOVAL"),
                .Valore = RigheDati.Current("VALORE"),
                .ClsMerc = RigheDati.Current("CLSMERC"),
                .Famiglia = RigheDati.Current("FAMIGLIA"),
                .LivelloProd = RigheDati.Current("LIVELLOPROD"),
                .Rae = RigheDati.Current("RAE"),
                .Conai = RigheDati.Current("CONAI"),
                .Aggiunta = RigheDati.Current("AGGIUNTA"),
                .Maggiorare = RigheDati.Current("MAGGIORARE")
            }
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens a private connection and runs the lookup without a transaction. The Finally block
    ''' closes the connection on the error path too. A connection failure returns Nothing, the same
    ''' as a query failure.
    ''' </summary>
    Public Function RecuperaConfigurazioneMaggiorazione(ByVal Chiave As Integer) As ConfigMagg
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim Righe As ConfigMagg = RecuperaConfigurazioneMaggiorazione(DBData, Nothing, Chiave)
            DBData.Close()
            Return Righe
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' For callers that already hold an open connection but no transaction. It only forwards with a
    ''' Nothing transaction.
    ''' </summary>
    Public Function RecuperaConfigurazioneMaggiorazione(ByRef DBData As OdbcConnection,
                                                        ByVal Chiave As Integer) As ConfigMagg
        Try
            Return RecuperaConfigurazioneMaggiorazione(DBData, Nothing, Chiave)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Loads the configuration with the given CHIAVE. With no matching row it returns the freshly
    ''' created ConfigMagg with no fields read. With several rows the last one read wins. Nothing is
    ''' returned only after an exception, which is how a failure can be told apart from a miss.
    ''' </summary>
    Public Function RecuperaConfigurazioneMaggiorazione(ByRef DBData As OdbcConnection,
                                                        ByRef DBDataTran As OdbcTransaction,
                                                        ByVal Chiave As Integer) As ConfigMagg
        Try

            Dim StrSql As String = "SELECT * FROM pw_calcoststpr WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND (STATO IS NULL OR STATO = '')"
            StrSql &= " AND CHIAVE = " & Chiave

            Dim cmd As OdbcCommand = Nothing

            ' The transaction is attached only when one is given. The ODBC provider requires a
            ' command on a connection with a pending transaction to carry that transaction.
            If DBDataTran Is Nothing Then
                cmd = New OdbcCommand(StrSql, DBData)
            Else
                cmd = New OdbcCommand(StrSql, DBData, DBDataTran)

            End If

            Dim da As New OdbcDataAdapter(cmd)
            Dim dt As New DataTable

            da.Fill(dt)
            Dim RigheDati As System.Collections.IEnumerator = dt.Rows.GetEnumerator()

            ' This default is what the caller gets when the loop finds no row.
            Dim retConfig As New ConfigMagg
            ' Each row overwrites the previous result, so only the last row survives.
            While RigheDati.MoveNext()
                retConfig = RiempiStrutturaConfigMagg(RigheDati)
            End While

            Return retConfig

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens and closes its own connection around the transactional overload. Any failure,
    ''' including opening the connection, returns Nothing.
    ''' </summary>
    Public Function RecuperaConfigurazioniMaggiorazioneDaParametri(ByVal TipoCost As TipoCosto,
                                                                   ByVal ClsMerc As String,
                                                                   ByVal Famiglia As String,
                                                                   ByVal LivelloProd As LivelloProdotto,
                                                                   ByVal Rae As UtilizzareRae,
                                                                   ByVal Conai As Utilizzare) As ArrayList
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim Righe As ArrayList = RecuperaConfigurazioniMaggiorazioneDaParametri(DBData, Nothing, TipoCost, ClsMerc,
                                                                                    Famiglia, LivelloProd, Rae, Conai)
            DBData.Close()
            Return Righe
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Forwards with a Nothing transaction for callers that already have an open connection.
    ''' </summary>
    Public Function RecuperaConfigurazioniMaggiorazioneDaParametri(ByRef DBData As OdbcConnection,
                                                                   ByVal TipoCost As TipoCosto,
                                                                   ByVal ClsMerc As String,
                                                                   ByVal Famiglia As String,
                                                                   ByVal LivelloProd As LivelloProdotto,
                                                                   ByVal Rae As UtilizzareRae,
                                                                   ByVal Conai As Utilizzare) As ArrayList
        Try
            Return RecuperaConfigurazioniMaggiorazioneDaParametri(DBData, Nothing, TipoCost, ClsMerc,
                                                                  Famiglia, LivelloProd, Rae, Conai)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Finds every configuration for the cost type whose criteria fit the given product. For each
    ''' criterion a row passes when its column holds the catch-all value ('' for text, -1 for
    ''' numbers) or, if the argument is set, exactly the argument. Example: ClsMerc "A1", Famiglia
    ''' Nothing, LivelloProd NonImpostato matches rows with CLSMERC '' or 'A1', but only FAMIGLIA ''
    ''' and only LIVELLOPROD -1. So a row bound to a specific family is excluded when no family is
    ''' passed.
    ''' </summary>
    Public Function RecuperaConfigurazioniMaggiorazioneDaParametri(ByRef DBData As OdbcConnection,
                                                                   ByRef DBDataTran As OdbcTransaction,
                                                                   ByVal TipoCost As TipoCosto,
                                                                   ByVal ClsMerc As String,
                                                                   ByVal Famiglia As String,
                                                                   ByVal LivelloProd As LivelloProdotto,
                                                                   ByVal Rae As UtilizzareRae,
                                                                   ByVal Conai As Utilizzare) As ArrayList
        Try

            Dim StrSql As String = "SELECT * FROM pw_calcoststpr WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND (STATO IS NULL OR STATO = '')"

            ' tipo costo
            StrSql &= " AND TIPOCOSTO = " & TipoCost

            ' classe merceologica
            StrSql &= " AND (CLSMERC = '' "
            ' Nothing or whitespace-only input adds no alternative, leaving only the catch-all
            ' rows. A real value is trimmed before comparison.
            If (ClsMerc IsNot Nothing) AndAlso (ClsMerc.Trim <> "") Then
                StrSql &= " OR CLSMERC = '" & Utility.ValidateString(If(ClsMerc Is Nothing, "", ClsMerc.Trim)) & "'"
            End If
            StrSql &= " )"

            ' famiglia
            StrSql &= " AND (FAMIGLIA = '' "
            If (Famiglia IsNot Nothing) AndAlso (Famiglia.Trim <> "") Then
                StrSql &= " OR FAMIGLIA = '" & Utility.ValidateString(If(Famiglia Is Nothing, "", Famiglia.Trim)) & "'"
            End If
            StrSql &= " )"

            ' livello prodotto
            StrSql &= " AND (LIVELLOPROD = " & -1
            ' NonImpostato is never compared with the column. It only omits the specific
            ' alternative, and RAE and CONAI below follow the same rule.
            If LivelloProd <> LivelloProdotto.NonImpostato Then
                StrSql &= " OR LIVELLOPROD = " & LivelloProd
            End If
            StrSql &= " )"

            ' utilizzare RAE
            StrSql &= " AND (RAE = " & -1
            If Rae <> UtilizzareRae.NonImpostato Then
                StrSql &= " OR RAE = " & Rae
            End If
            StrSql &= " )"

            ' utilizzare CONAI
            StrSql &= " AND (CONAI = " & -1
            If Conai <> Utilizzare.NonImpostato Then
                StrSql &= " OR CONAI = " & Conai
            End If
            StrSql &= " )"

            Dim cmd As OdbcCommand = Nothing

            If DBDataTran Is Nothing Then
                cmd = New OdbcCommand(StrSql, DBData)
            Else
                cmd = New OdbcCommand(StrSql, DBData, DBDataTran)

            End If

            Dim da As New OdbcDataAdapter(cmd)
            Dim dt As New DataTable

            da.Fill(dt)
            Dim RigheDati As System.Collections.IEnumerator = dt.Rows.GetEnumerator()

            Dim retList As New ArrayList

            ' The list gets one entry per row, in whatever order the database returns them, since
            ' there is no ORDER BY. No match gives an empty list, while Nothing means an error.
            While RigheDati.MoveNext()
                retList.Add(RiempiStrutturaConfigMagg(RigheDati))
            End While

            Return retList

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Inserts one markup configuration in its own connection and transaction. It returns True only
    ''' after the commit has succeeded.
    ''' </summary>
    Public Function InserisciMaggiorazione(ByVal Descrizione As String,
                                            ByVal TipoCost As TipoCosto,
                                            ByVal ClsMerc As String,
                                            ByVal Famiglia As String,
                                            ByVal LivProd As LivelloProdotto,
                                            ByVal Rae As UtilizzareRae,
                                            ByVal Conai As Utilizzare,
                                            ByVal Tipo As TipoValore,
                                            ByVal Valore As Decimal,
                                            ByVal Aggiunta As DoveAggiungere,
                                            ByVal Maggiorare As CosaMaggiorare) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            ' The transaction wraps the inner insert. A False from it is turned into an exception
            ' so that the catch block rolls back.
            DBDataTran = DBData.BeginTransaction()

            If Not InserisciMaggiorazione(DBData, DBDataTran, Descrizione, TipoCost, ClsMerc, Famiglia, LivProd,
                                          Rae, Conai, Tipo, Valore, Aggiunta, Maggiorare) Then
                Throw New Exception("er_InserisciMaggiorazione")
            End If

            DBDataTran.Commit()
            DBData.Close()
            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' DBDataTran stays Nothing when Open or BeginTransaction failed, so a rollback is
            ' attempted only once a transaction exists.
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Builds a single INSERT with every value inline and runs it on the caller's transaction. It
    ''' returns False on any failure without rolling back, leaving that to the caller. The new key
    ''' is not returned.
    ''' </summary>
    Public Function InserisciMaggiorazione(ByRef DBData As OdbcConnection,
                                           ByRef DBDataTran As OdbcTransaction,
                                           ByVal Descrizione As String,
                                           ByVal TipoCost As TipoCosto,
                                           ByVal ClsMerc As String,
                                           ByVal Famiglia As String,
                                           ByVal LivProd As LivelloProdotto,
                                           ByVal Rae As UtilizzareRae,
                                           ByVal Conai As Utilizzare,
                                           ByVal Tipo As TipoValore,
                                           ByVal Valore As Decimal,
                                           ByVal Aggiunta As DoveAggiungere,
                                           ByVal Maggiorare As CosaMaggiorare) As Boolean
        Try

            ' Without a valid licence nothing is written and the method returns False.
            If Not Login.validLicense Then
                Throw New Exception("er_validLicense")
            End If

            'Compongo l'istruzione SQL di INSERT
            Dim StrSql As String = "INSERT INTO pw_calcoststpr(INUSE, USERINUSE, PRGINUSE, PWDATA, PWUTENTE, PWPROGRAMMA, DITTA, STATO, CHIAVE, DESCRIZIONE, CLSMERC, FAMIGLIA, LIVELLOPROD, RAE, CONAI, TIPOVAL, VALORE, AGGIUNTA, MAGGIORARE, TIPOCOSTO) VALUES"
            ' The row starts not in use, with empty lock user and program. It gets the database's
            ' current timestamp, the user and program from Login, the current company and an empty
            ' STATO, so the reads above can find it.
            StrSql &= "(0, '', '', CURRENT_TIMESTAMP, '" & Login.Utente & "', '" & Login.ApplicazioneDelTab & "', '" & Login.Azienda & "', '',"
            ' The database computes the key inside the INSERT: one more than the highest CHIAVE of
            ' any row in the table, whatever its company, or 1 when the table is empty. For
            ' example, a highest key of 41 gives 42.
            StrSql &= "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM pw_calcoststpr AS NEWK),"
            ' Nothing becomes an empty string and other text is trimmed. An empty ClsMerc or
            ' Famiglia stores the catch-all value that the parameter search treats as matching any
            ' product.
            StrSql &= "'" & Utility.ValidateString(If(Descrizione Is Nothing, "", Descrizione.Trim)) & "',"
            StrSql &= "'" & Utility.ValidateString(If(ClsMerc Is Nothing, "", ClsMerc.Trim)) & "',"
            StrSql &= "'" & Utility.ValidateString(If(Famiglia Is Nothing, "", Famiglia.Trim)) & "',"
            ' The enums are written as numbers in the same order as the column list. TipoCost
            ' comes last because TIPOCOSTO is the final column.
            StrSql &= LivProd & ","
            StrSql &= Rae & ","
            StrSql &= Conai & ","
            StrSql &= Tipo & ","
            ' The value is rounded to 6 decimals away from zero, then written with a dot as the
            ' decimal separator whatever the culture of the process:
            ' 1234,5678905 becomes "1234.567891".
            StrSql &= Math.Round(Valore, 6, MidpointRounding.AwayFromZero).ToString(System.Globalization.CultureInfo.InvariantCulture) & ","
            StrSql &= Aggiunta & ","
            StrSql &= Maggiorare & ","
            StrSql &= TipoCost
            StrSql &= ")"

            'Passo l'istruzione alla classe OdbcCommand
            Dim OleDbCommand As New OdbcCommand(StrSql, DBData, DBDataTran)

            'Eseguo l'istruzione di inserimento
            If OleDbCommand.ExecuteNonQuery() <= 0 Then
                ' The message includes the full SQL text, so the log shows exactly what affected
                ' no rows.
                Throw New Exception("er_InserisciMaggiorazione " & StrSql)
            Else
                Return True
            End If

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Modifies the configuration identified by Chiave in its own connection and transaction. It
    ''' commits only when the transactional overload returns True.
    ''' </summary>
    Public Function ModificaMaggiorazione(ByVal Chiave As Integer,
                                          ByVal Descrizione As String,
                                          ByVal TipoCost As TipoCosto,
                                          ByVal ClsMerc As String,
                                          ByVal Famiglia As String,
                                          ByVal LivProd As LivelloProdotto,
                                          ByVal Rae As UtilizzareRae,
                                          ByVal Conai As Utilizzare,
                                          ByVal Tipo As TipoValore,
                                          ByVal Valore As Decimal,
                                          ByVal Aggiunta As DoveAggiungere,
                                          ByVal Maggiorare As CosaMaggiorare) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()

            If Not ModificaMaggiorazione(DBData, DBDataTran, Chiave, Descrizione, TipoCost, ClsMerc, Famiglia,
                                         LivProd, Rae, Conai, Tipo, Valore, Aggiunta, Maggiorare) Then
                ' A False from the inner overload becomes an exception carrying the key. The catch
                ' block then rolls back and returns False.
                Throw New Exception("er_ModificaMaggiorazione_" & Chiave)
            End If

            DBDataTran.Commit()
            DBData.Close()
            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' The rollback runs only if BeginTransaction succeeded. The Finally block closes the
            ' connection either way.
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

#End Region

End Class
