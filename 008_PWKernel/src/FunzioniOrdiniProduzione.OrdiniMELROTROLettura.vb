' Reads production orders from the ODBC table pdpro00f and turns each matching row into an
' OrdineProduzioneMELROTRO. Most queries come as three overloads that chain downward: the first
' opens and closes its own connection using the Login connection strings, the second takes an open
' connection, and the third also takes an optional transaction and does the work. The working
' overload builds the SQL, binds Login.Azienda and any text filter as positional ODBC parameters,
' fills a DataTable and hands an enumerator, positioned on each row, to
' RiempiStrutturaOrdineProduzioneMELROTRO. Every public method catches exceptions, logs them
' through Utility.LogRecord with Login.Utente and returns Nothing, so callers must test the result
' instead of catching. The list queries accept rows whose DITTA is null, empty or the current
' company and whose STATO is null or empty.
Partial Public Class FunzioniOrdiniProduzione

#Region "Metodi Specifici Melrotro"
    ''' <summary>
    ''' Maps the current row of the enumerator onto one order; the caller must already have called
    ''' MoveNext. A DBNull is read as an empty string or as zero; an unconvertible value in any field
    ''' but PDERR throws. That exception is logged here and Nothing is returned, so list callers can
    ''' hold Nothing elements and single-order callers cannot tell a bad row from a missing one.
    ''' </summary>
    Private Function RiempiStrutturaOrdineProduzioneMELROTRO(ByVal RigheDati As IEnumerator(Of DataRow)) As OrdineProduzioneMELROTRO
        Try
            Dim ordineMELROTRO As New OrdineProduzioneMELROTRO
            ' Worked case: a NULL PDPRG becomes Nothing through NonNullo, and CType(Nothing,
            ' Integer) gives 0, so Chiave is 0. A text value such as "abc" in an integer field
            ' throws here and sends control to the Catch.
            ordineMELROTRO.Chiave = CType(NonNullo(RigheDati.Current("PDPRG")), Integer)
            ' Concatenating with "" uses VB's & operator, which turns DBNull into "" and any other
            ' value into its string form, so a numeric 12 becomes "12". Every string field below
            ' relies on this instead of NonNullo.
            ordineMELROTRO.Reparto = CType(RigheDati.Current("PDFAM") & "", String)
            ordineMELROTRO.Prodotto = CType(RigheDati.Current("PDPAR") & "", String)
            ordineMELROTRO.DescProd = CType(RigheDati.Current("PDDEP") & "", String)
            ordineMELROTRO.NumeroOrdine = CType(NonNullo(RigheDati.Current("PDNOC")), Integer)
            ordineMELROTRO.NumeroRiga = CType(NonNullo(RigheDati.Current("PDROC")), Integer)
            ordineMELROTRO.DataOrdineClie = CType(NonNullo(RigheDati.Current("PDDOC")), Integer)
            ordineMELROTRO.DataConsegnaRich = CType(NonNullo(RigheDati.Current("PDCOC")), Integer)
            ordineMELROTRO.CodiceOrdine = CType(RigheDati.Current("PDORP") & "", String)
            ordineMELROTRO.Lotto = CType(RigheDati.Current("PDLOT") & "", String)
            ordineMELROTRO.CodiceCommessa = CType(RigheDati.Current("PDCOM") & "", String)
            ordineMELROTRO.CodCliente = CType(RigheDati.Current("PDCLI") & "", String)
            ordineMELROTRO.RagioneSocialeClie = CType(RigheDati.Current("PDRAS") & "", String)
            ordineMELROTRO.DataOrdineProd = CType(NonNullo(RigheDati.Current("PDDOP")), Integer)
            ordineMELROTRO.LineaProd = CType(RigheDati.Current("PDLNP") & "", String)
            ordineMELROTRO.SeqDiProduzione = CType(NonNullo(RigheDati.Current("PDSEQ")), Integer)
            ordineMELROTRO.DataProduzione = CType(NonNullo(RigheDati.Current("PDDTP")), Integer)
            ordineMELROTRO.ConfermaDef = CType(RigheDati.Current("PDDEF") & "", String)
            ' The quantities are read as Decimal and keep their fractional part. The Integer
            ' fields go through CType to Integer, which rounds a fractional source value with
            ' banker's rounding, so 2.5 becomes 2 and 3.5 becomes 4.
            ordineMELROTRO.QtaOrdine = CType(NonNullo(RigheDati.Current("PDORD")), Decimal)
            ordineMELROTRO.QtaConsegnata = CType(NonNullo(RigheDati.Current("PDENT")), Decimal)
            ordineMELROTRO.Disponibilità = CType(NonNullo(RigheDati.Current("PDDSP")), Integer)
            ordineMELROTRO.Scorta = CType(NonNullo(RigheDati.Current("PDSCO")), Integer)
            ordineMELROTRO.DscImballo = CType(RigheDati.Current("PDIMD") & "", String)
            ordineMELROTRO.NrImballi = CType(NonNullo(RigheDati.Current("PDIMN")), Integer)
            ordineMELROTRO.CapacImballi = CType(NonNullo(RigheDati.Current("PDIMC")), Integer)
            ordineMELROTRO.Nota1 = CType(RigheDati.Current("PDNT1") & "", String)
            ordineMELROTRO.Nota2 = CType(RigheDati.Current("PDNT2") & "", String)
            ordineMELROTRO.Nota3 = CType(RigheDati.Current("PDNT3") & "", String)
            ordineMELROTRO.Nota4 = CType(RigheDati.Current("PDNT4") & "", String)
            ordineMELROTRO.Nota5 = CType(RigheDati.Current("PDNT5") & "", String)
            ordineMELROTRO.ValiditaDB = CType(RigheDati.Current("PDVDB") & "", String)
            ordineMELROTRO.ProdRaffinato = CType(RigheDati.Current("PDRAFF") & "", String)
            ordineMELROTRO.SchieraAllergeni = CType(RigheDati.Current("PDALG") & "", String)
            ordineMELROTRO.SchieraIncompatibilita = CType(RigheDati.Current("PDINC") & "", String)
            ordineMELROTRO.SchieraImpConsentiti = CType(RigheDati.Current("PDIMI") & "", String)
            ordineMELROTRO.SchieraImpEsclusi = CType(RigheDati.Current("PDIME") & "", String)
            ordineMELROTRO.RigaValida = CType(RigheDati.Current("PDVAL") & "", String)
            ' A null, empty or whitespace-only PDERR is tested before any conversion and mapped to
            ' FlagErrore.NoErrore, because converting "" to Integer would throw and lose the whole
            ' row.
            If (RigheDati.Current("PDERR") & "").trim <> "" Then
                ordineMELROTRO.FlagErrore = CType(RigheDati.Current("PDERR"), Integer)
            Else
                ordineMELROTRO.FlagErrore = FlagErrore.NoErrore
            End If
            ordineMELROTRO.DescErrore = CType(RigheDati.Current("PDERD") & "", String)
            ordineMELROTRO.DataModifica = CType(NonNullo(RigheDati.Current("PDDATM")), Integer)
            ordineMELROTRO.OraModifica = CType(NonNullo(RigheDati.Current("PDTIMM")), Integer)
            ordineMELROTRO.FlagModificato = CType(RigheDati.Current("PDFLGM") & "", String)
            ordineMELROTRO.TollTipColonnaSospesi = CType(RigheDati.Current("PDTOL1") & "", String)
            ordineMELROTRO.TooltipCalendario = CType(RigheDati.Current("PDTOL2") & "", String)

            ' These last three fields are read the same way as the ones above. PDSQF is the
            ' generation sequence that the lookups below filter or sort on, including the value
            ' 9999 that RecuperaOrdiniProdMELROTRO_DaLineaProd excludes.
            ordineMELROTRO.QtaXLotto = CType(NonNullo(RigheDati.Current("PDQTL")), Integer)
            ordineMELROTRO.PresenzaInterm = CType(RigheDati.Current("PDINTM") & "", String)
            ordineMELROTRO.SequenzaGenerazione = CType(NonNullo(RigheDati.Current("PDSQF")), Integer)
            Return ordineMELROTRO
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Replaces DBNull with Nothing and passes any other value through unchanged. CType then
    ''' converts Nothing to 0 for Integer and Decimal targets, whereas CType(DBNull.Value, Integer)
    ''' would throw.
    ''' </summary>
    Private Function NonNullo(ByVal Valore As Object) As Object
        If IsDBNull(Valore) Then Return Nothing
        Return Valore
    End Function

    ''' <summary>
    ''' Opens its own connection for one order identified by the pair PDPRG = Chiave and PDSQF =
    ''' SeqGenerazione. The connection is closed before returning, whether or not the lookup
    ''' succeeds.
    ''' </summary>
    Public Function RecuperaOrdineProduzioneMELROTRO(ByVal Chiave As Integer, ByVal SeqGenerazione As Integer,
                                               ByVal Libreria As String) As OrdineProduzioneMELROTRO
        Dim ConnessioneDati As New Odbc.OdbcConnection
        Try
            ' A non-blank Libreria selects the second company connection string, which pairs with
            ' the library-qualified table name built by the working overload. A blank or Nothing
            ' Libreria uses the normal company database.
            If (Libreria & "").Trim <> "" Then
                ConnessioneDati.ConnectionString = Login.DBAzienda2String
            Else
                ConnessioneDati.ConnectionString = Login.DBAziendaString
            End If
            ConnessioneDati.Open()
            ' The inner overloads catch their own exceptions, so a failed query arrives here as
            ' Nothing rather than as an exception. The Close just below therefore runs in both
            ' cases.
            Dim blnReturn As OrdineProduzioneMELROTRO = RecuperaOrdineProduzioneMELROTRO(ConnessioneDati, Chiave, SeqGenerazione, Libreria)
            ConnessioneDati.Close()
            Return blnReturn
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            ' This covers an exception thrown after Open, for example in the delegated call, so
            ' that the connection is not left open. Close is skipped when the connection already
            ' reached the Closed state.
            If ConnessioneDati.State <> ConnectionState.Closed Then ConnessioneDati.Close()
        End Try
    End Function

    ''' <summary>
    ''' Uses the caller's open connection without a transaction and never opens or closes it.
    ''' Ownership of the connection stays with the caller.
    ''' </summary>
    Public Function RecuperaOrdineProduzioneMELROTRO(ByRef DBdata As Odbc.OdbcConnection, ByVal Chiave As Integer,
                                            ByVal SeqGenerazione As Integer, ByVal Libreria As String) As OrdineProduzioneMELROTRO
        Try
            Return RecuperaOrdineProduzioneMELROTRO(DBdata, Nothing, Chiave, SeqGenerazione, Libreria)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' When DBdataTran is not Nothing, the command is enlisted in it, which ODBC requires for a
    ''' connection that has a pending transaction.
    ''' </summary>
    Public Function RecuperaOrdineProduzioneMELROTRO(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction,
    ByVal Chiave As Integer, ByVal SeqGenerazione As Integer, ByVal Libreria As String) As OrdineProduzioneMELROTRO
        Try
            Dim strSQL As String = "SELECT * FROM "
            ' Libreria is prefixed straight onto the table name, so the caller must include any
            ' separator the database expects, such as a trailing dot. In this branch no DITTA
            ' filter and no parameter are used.
            If (Libreria & "").Trim <> "" Then
                strSQL += Libreria + "pdpro00f  WHERE "
            Else
                ' Without a library, the row must belong exactly to the current company. Unlike
                ' the list queries, a null or empty DITTA does not match here, and STATO is not
                ' checked in either branch.
                strSQL += " pdpro00f WHERE DITTA=? AND "
            End If
            ' Both keys are Integers and are concatenated as literals, so Chiave 15 and
            ' SeqGenerazione 2 give "PDPRG=15 AND PDSQF=2". No parameter is needed for them.
            strSQL += "PDPRG=" & Chiave & " AND PDSQF=" & SeqGenerazione


            Dim cmdArticoli As Odbc.OdbcCommand = Nothing
            If DBdataTran IsNot Nothing Then
                cmdArticoli = New Odbc.OdbcCommand(strSQL, DBdata, DBdataTran)
            Else
                cmdArticoli = New Odbc.OdbcCommand(strSQL, DBdata)
            End If
            ' The parameter is added only when the SQL contains the DITTA placeholder, so the
            ' number of parameters always matches the number of "?" marks. ODBC binds by position
            ' and ignores the "@DITTA" name.
            If (Libreria & "").Trim = "" Then
                cmdArticoli.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            End If

            Dim DaArticoli As New Odbc.OdbcDataAdapter(cmdArticoli)
            Dim DTArticoli As New DataTable
            DaArticoli.Fill(DTArticoli)

            Dim dictionaryEnumerator As IEnumerator(Of DataRow)
            Dim TestataOrdine As OrdineProduzioneMELROTRO
            dictionaryEnumerator = DTArticoli.Rows.GetEnumerator

            ' Each row overwrites TestataOrdine, so if two rows share the key, the order built
            ' from the last row read is returned.
            Do While dictionaryEnumerator.MoveNext()
                TestataOrdine = RiempiStrutturaOrdineProduzioneMELROTRO(dictionaryEnumerator)
            Loop

            ' When no row matches, the loop body never runs and TestataOrdine keeps its default of
            ' Nothing, the same result as a failed query or a row that failed to map.
            Return TestataOrdine
        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Always uses Login.DBAziendaString; this family of lookups has no library variant.
    ''' </summary>
    Public Function RecuperaOrdiniProdMELROTRO_DaLineaProd(ByVal LineaProd As String, ByVal Data As Integer) As ArrayList
        Dim ConnessioneDati As New Odbc.OdbcConnection
        Try
            ConnessioneDati.ConnectionString = Login.DBAziendaString
            ConnessioneDati.Open()
            Dim ElencoOrdini As ArrayList = RecuperaOrdiniProdMELROTRO_DaLineaProd(ConnessioneDati, Nothing, LineaProd, Data)
            ConnessioneDati.Close()
            Return ElencoOrdini
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If ConnessioneDati.State <> ConnectionState.Closed Then ConnessioneDati.Close()
        End Try
    End Function

    Public Function RecuperaOrdiniProdMELROTRO_DaLineaProd(ByRef DBdata As Odbc.OdbcConnection, ByVal LineaProd As String,
                    ByVal Data As Integer) As ArrayList
        Try
            Return RecuperaOrdiniProdMELROTRO_DaLineaProd(DBdata, Nothing, LineaProd, Data)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function RecuperaOrdiniProdMELROTRO_DaLineaProd(ByRef DBdata As Odbc.OdbcConnection,
        ByRef DBdataTran As Odbc.OdbcTransaction, ByVal LineaProd As String, ByVal Data As Integer) As ArrayList
        Try
            Dim listaOrdiniProdMELROTRO As New ArrayList
            Dim OrdiniMELROTRO As OrdineProduzioneMELROTRO

            ' A row passes when DITTA is null, empty or equal to the bound company, and STATO is
            ' null or empty, so rows shared by all companies are returned too.
            Dim strSQL As String = "SELECT * FROM pdpro00f WHERE (DITTA IS NULL  OR DITTA='' OR DITTA=?) AND (STATO='' OR STATO IS NULL) "
            ' Rows whose generation sequence is 9999 are excluded here. RecuperaListaSuddivisioni
            ' and the load queries do not exclude them.
            strSQL += " AND PDLNP=? AND PDSQF<>9999"

            ' A Data of 0 or less leaves the date out, so every date for the line is returned. A
            ' positive value such as 20240105 is appended as the literal "AND PDDTP=20240105".
            If Data > 0 Then
                strSQL += " AND PDDTP=" & Data
            End If
            ' Rows come back in production-sequence order (PDSEQ), which is the order the list
            ' keeps, because rows are appended as they are read.
            strSQL += " ORDER By PDSEQ"
            Dim cmdRighe As Odbc.OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                cmdRighe = New Odbc.OdbcCommand(strSQL, DBdata)
            Else
                cmdRighe = New Odbc.OdbcCommand(strSQL, DBdata, DBdataTran)
            End If
            ' The parameters are added in the same order as the "?" marks in the SQL, DITTA first
            ' and then PDLNP. Swapping these two lines would bind the line code to DITTA.
            cmdRighe.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            cmdRighe.Parameters.AddWithValue("@PDLNP", LineaProd & "")
            Dim DaRighe As New Odbc.OdbcDataAdapter(cmdRighe)
            Dim DTRighe As New DataTable
            DaRighe.Fill(DTRighe)

            Dim dictionaryEnumerator As IEnumerator(Of DataRow)
            dictionaryEnumerator = DTRighe.Rows.GetEnumerator

            ' A row that fails to map still adds an element, as Nothing, so consumers of the list
            ' must skip Nothing entries. The list count always equals the number of rows read.
            Do While dictionaryEnumerator.MoveNext()
                OrdiniMELROTRO = RiempiStrutturaOrdineProduzioneMELROTRO(dictionaryEnumerator)
                listaOrdiniProdMELROTRO.Add(OrdiniMELROTRO)
            Loop

            ' A query with no matching rows returns an empty list, and only an exception yields
            ' Nothing, so the two outcomes can be told apart.
            Return listaOrdiniProdMELROTRO
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection and returns every valid order of department Reparto, that is, every
    ''' row whose PDFAM equals the argument.
    ''' </summary>
    Public Function RecuperaOrdiniProdMELROTRO_DaReparto(ByVal Reparto As String) As ArrayList
        Dim ConnessioneDati As New Odbc.OdbcConnection
        Try
            ConnessioneDati.ConnectionString = Login.DBAziendaString
            ConnessioneDati.Open()
            Dim ElencoOrdini As ArrayList = RecuperaOrdiniProdMELROTRO_DaReparto(ConnessioneDati, Nothing, Reparto)
            ConnessioneDati.Close()
            Return ElencoOrdini
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If ConnessioneDati.State <> ConnectionState.Closed Then ConnessioneDati.Close()
        End Try
    End Function

    ''' <summary>
    ''' Uses the caller's open connection without a transaction and passes Nothing as DBdataTran.
    ''' </summary>
    Public Function RecuperaOrdiniProdMELROTRO_DaReparto(ByRef DBdata As Odbc.OdbcConnection, ByVal Reparto As String) As ArrayList
        Try
            Return RecuperaOrdiniProdMELROTRO_DaReparto(DBdata, Nothing, Reparto)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function RecuperaOrdiniProdMELROTRO_DaReparto(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Reparto As String) As ArrayList
        Try
            Dim listaOrdiniProdMELROTRO As New ArrayList
            Dim OrdiniMELROTRO As OrdineProduzioneMELROTRO

            ' There is no ORDER BY and no PDSQF exclusion, so the rows come back in whatever order
            ' the database returns them.
            Dim strSQL As String = "SELECT * FROM pdpro00f WHERE (DITTA IS NULL  OR DITTA='' OR DITTA=?) AND (STATO='' OR STATO IS NULL) AND PDFAM=?"
            Dim cmdRighe As Odbc.OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                cmdRighe = New Odbc.OdbcCommand(strSQL, DBdata)
            Else
                cmdRighe = New Odbc.OdbcCommand(strSQL, DBdata, DBdataTran)
            End If
            ' Parameter order must follow the placeholders: DITTA first, then PDFAM.
            cmdRighe.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            cmdRighe.Parameters.AddWithValue("@PDFAM", Reparto & "")
            Dim DaRighe As New Odbc.OdbcDataAdapter(cmdRighe)
            Dim DTRighe As New DataTable
            DaRighe.Fill(DTRighe)

            Dim dictionaryEnumerator As IEnumerator(Of DataRow)
            dictionaryEnumerator = DTRighe.Rows.GetEnumerator

            Do While dictionaryEnumerator.MoveNext()
                OrdiniMELROTRO = RiempiStrutturaOrdineProduzioneMELROTRO(dictionaryEnumerator)
                listaOrdiniProdMELROTRO.Add(OrdiniMELROTRO)
            Loop

            Return listaOrdiniProdMELROTRO
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection and returns the production load of line LineaProd on the single
    ''' date Data.
    ''' </summary>
    Public Function RecuperaCaricoProduzioneLineaProdMELROTRO(ByVal LineaProd As String, ByVal Data As Integer) As ArrayList
        Dim ConnessioneDati As New Odbc.OdbcConnection
        Try
            ConnessioneDati.ConnectionString = Login.DBAziendaString
            ConnessioneDati.Open()
            Dim ElencoOrdini As ArrayList = RecuperaCaricoProduzioneLineaProdMELROTRO(ConnessioneDati, Nothing, LineaProd, Data)
            ConnessioneDati.Close()
            Return ElencoOrdini
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If ConnessioneDati.State <> ConnectionState.Closed Then ConnessioneDati.Close()
        End Try
    End Function

    ''' <summary>
    ''' Uses the caller's open connection without a transaction.
    ''' </summary>
    Public Function RecuperaCaricoProduzioneLineaProdMELROTRO(ByRef DBdata As Odbc.OdbcConnection, ByVal LineaProd As String, ByVal Data As Integer) As ArrayList
        Try
            Return RecuperaCaricoProduzioneLineaProdMELROTRO(DBdata, Nothing, LineaProd, Data)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Unlike RecuperaOrdiniProdMELROTRO_DaLineaProd, the date filter is always applied. A Data of
    ''' 0 only matches rows whose PDDTP is 0.
    ''' </summary>
    Public Function RecuperaCaricoProduzioneLineaProdMELROTRO(ByRef DBdata As Odbc.OdbcConnection,
        ByRef DBdataTran As Odbc.OdbcTransaction, ByVal LineaProd As String, ByVal Data As Integer) As ArrayList
        Try
            Dim listaOrdiniProdMELROTRO As New ArrayList
            Dim OrdiniMELROTRO As OrdineProduzioneMELROTRO

            Dim strSQL As String = "SELECT * FROM pdpro00f WHERE (DITTA IS NULL  OR DITTA='' OR DITTA=?) AND (STATO='' OR STATO IS NULL) "
            strSQL += " AND PDLNP=? AND PDDTP=" & Data
            ' DESC applies only to PDORP and PDDTP sorts ascending, so with one fixed date the
            ' list is in descending production-order code. Because PDORP is read as a string, the
            ' sort follows the database's text ordering.
            strSQL += " ORDER BY PDDTP,PDORP DESC"
            Dim cmdRighe As Odbc.OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                cmdRighe = New Odbc.OdbcCommand(strSQL, DBdata)
            Else
                cmdRighe = New Odbc.OdbcCommand(strSQL, DBdata, DBdataTran)
            End If
            cmdRighe.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            cmdRighe.Parameters.AddWithValue("@PDLNP", LineaProd & "")
            Dim DaRighe As New Odbc.OdbcDataAdapter(cmdRighe)
            Dim DTRighe As New DataTable
            DaRighe.Fill(DTRighe)

            Dim dictionaryEnumerator As IEnumerator(Of DataRow)
            dictionaryEnumerator = DTRighe.Rows.GetEnumerator

            Do While dictionaryEnumerator.MoveNext()
                OrdiniMELROTRO = RiempiStrutturaOrdineProduzioneMELROTRO(dictionaryEnumerator)
                listaOrdiniProdMELROTRO.Add(OrdiniMELROTRO)
            Loop

            Return listaOrdiniProdMELROTRO
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection and returns the load of the plant Impianto on the date Data.
    ''' </summary>
    Public Function RecuperaCaricoProduzioneImpiantoMelrotro(ByVal Impianto As String, ByVal Data As Integer) As ArrayList
        Dim ConnessioneDati As New Odbc.OdbcConnection
        Try
            ConnessioneDati.ConnectionString = Login.DBAziendaString
            ConnessioneDati.Open()
            Dim ElencoOrdini As ArrayList = RecuperaCaricoProduzioneImpiantoMelrotro(ConnessioneDati, Nothing, Impianto, Data)
            ConnessioneDati.Close()
            Return ElencoOrdini
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If ConnessioneDati.State <> ConnectionState.Closed Then ConnessioneDati.Close()
        End Try
    End Function

    ''' <summary>
    ''' Uses the caller's open connection without a transaction.
    ''' </summary>
    Public Function RecuperaCaricoProduzioneImpiantoMelrotro(ByRef DBdata As Odbc.OdbcConnection, ByVal Impianto As String, ByVal Data As Integer) As ArrayList
        Try
            Return RecuperaCaricoProduzioneImpiantoMelrotro(DBdata, Nothing, Impianto, Data)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function RecuperaCaricoProduzioneImpiantoMelrotro(ByRef DBdata As Odbc.OdbcConnection,
        ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Impianto As String, ByVal Data As Integer) As ArrayList
        Try
            Dim listaOrdiniProdMELROTRO As New ArrayList
            Dim OrdiniMELROTRO As OrdineProduzioneMELROTRO

            ' This query differs from RecuperaCaricoProduzioneLineaProdMELROTRO only in its sort
            ' key. The plant code is compared against PDLNP, the same column used for the
            ' production line.
            Dim strSQL As String = "SELECT * FROM pdpro00f WHERE (DITTA IS NULL  OR DITTA='' OR DITTA=?) AND (STATO='' OR STATO IS NULL) "
            strSQL += " AND PDLNP=? AND PDDTP=" & Data
            ' With one fixed date, the result is in descending order key (PDPRG), so the highest
            ' order number comes first.
            strSQL += " ORDER BY PDDTP,PDPRG DESC"
            Dim cmdRighe As Odbc.OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                cmdRighe = New Odbc.OdbcCommand(strSQL, DBdata)
            Else
                cmdRighe = New Odbc.OdbcCommand(strSQL, DBdata, DBdataTran)
            End If
            cmdRighe.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            cmdRighe.Parameters.AddWithValue("@PDLNP", Impianto & "")
            Dim DaRighe As New Odbc.OdbcDataAdapter(cmdRighe)
            Dim DTRighe As New DataTable
            DaRighe.Fill(DTRighe)

            Dim dictionaryEnumerator As IEnumerator(Of DataRow)
            dictionaryEnumerator = DTRighe.Rows.GetEnumerator

            Do While dictionaryEnumerator.MoveNext()
                OrdiniMELROTRO = RiempiStrutturaOrdineProduzioneMELROTRO(dictionaryEnumerator)
                listaOrdiniProdMELROTRO.Add(OrdiniMELROTRO)
            Loop

            Return listaOrdiniProdMELROTRO
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The key arrives as a String and is converted with CInt after the connection opens. A
    ''' non-numeric key throws, is logged, and yields Nothing, and the Finally still closes the
    ''' connection.
    ''' </summary>
    Public Function RecuperaListaSuddivisioni(ByVal KOrdineMelrotro As String) As ArrayList
        Dim ConnessioneDati As New Odbc.OdbcConnection
        Try
            ConnessioneDati.ConnectionString = Login.DBAziendaString
            ConnessioneDati.Open()
            ' CInt parses the text as a number and rounds it, so "12" gives 12 and "12.6" gives
            ' 13.
            Dim ListaSuddividiOrdini As ArrayList = RecuperaListaSuddivisioni(ConnessioneDati, Nothing, CInt(KOrdineMelrotro))
            ConnessioneDati.Close()
            Return ListaSuddividiOrdini
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If ConnessioneDati.State <> ConnectionState.Closed Then ConnessioneDati.Close()
        End Try
    End Function

    ''' <summary>
    ''' Called with a connection and one Integer, overload resolution selects this signature. It
    ''' returns the same list as RecuperaListaSuddivisioni for that order key, with no line or date
    ''' filter and no transaction.
    ''' </summary>
    Public Function RecuperaCaricoProduzioneImpiantoMelrotro(ByRef DBdata As Odbc.OdbcConnection, ByVal KOrdineMelrotro As Integer) As ArrayList
        Try
            Return RecuperaListaSuddivisioni(DBdata, Nothing, KOrdineMelrotro)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns every generation sequence of order KOrdineMelrotro in ascending PDSQF order,
    ''' including PDSQF 9999. It returns an empty list when the order has no rows.
    ''' </summary>
    Public Function RecuperaListaSuddivisioni(ByRef DBdata As Odbc.OdbcConnection,
        ByRef DBdataTran As Odbc.OdbcTransaction, ByVal KOrdineMelrotro As Integer) As ArrayList
        Try
            Dim listaOrdiniProdMELROTRO As New ArrayList
            Dim OrdiniMELROTRO As OrdineProduzioneMELROTRO
            Dim strSQL As String = "SELECT * FROM pdpro00f WHERE (DITTA IS NULL  OR DITTA='' OR DITTA=?) AND (STATO='' OR STATO IS NULL) "
            ' The order key is an Integer and is concatenated as a literal. DITTA is the only
            ' bound parameter.
            strSQL += " AND PDPRG=" & KOrdineMelrotro
            strSQL += " ORDER BY PDSQF ASC"
            Dim cmdRighe As Odbc.OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                cmdRighe = New Odbc.OdbcCommand(strSQL, DBdata)
            Else
                cmdRighe = New Odbc.OdbcCommand(strSQL, DBdata, DBdataTran)
            End If
            ' The only placeholder is DITTA, so exactly one parameter is bound.
            cmdRighe.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            Dim DaRighe As New Odbc.OdbcDataAdapter(cmdRighe)
            Dim DTRighe As New DataTable
            DaRighe.Fill(DTRighe)
            Dim dictionaryEnumerator As IEnumerator(Of DataRow)
            dictionaryEnumerator = DTRighe.Rows.GetEnumerator

            Do While dictionaryEnumerator.MoveNext()
                OrdiniMELROTRO = RiempiStrutturaOrdineProduzioneMELROTRO(dictionaryEnumerator)
                listaOrdiniProdMELROTRO.Add(OrdiniMELROTRO)
            Loop

            Return listaOrdiniProdMELROTRO
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function


#End Region

End Class
