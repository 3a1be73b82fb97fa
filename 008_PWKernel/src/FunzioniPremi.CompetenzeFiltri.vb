' Stores and maintains the competence record of a premium in dt_premi_comp and its filter rows in
' dt_premi_filt, and maps filter and result rows from data tables into FiltroPremio and
' RisultatoPremio values. Most operations come in pairs. A public wrapper opens a connection from
' Login.DBAziendaString, begins a transaction and calls the overload that takes a connection and a
' transaction. It commits only when that overload returns True and rolls back otherwise. The inner
' overloads build SQL text by concatenation, run it and check the affected-row count; on failure
' they log and return False rather than throw, so each wrapper turns False into an exception to
' reach its rollback path.
Imports System.Collections.Specialized
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniPremi

#Region " Previsione "

#Region " Inserisci Competenze Premio "
    ''' <summary>
    ''' Metodo per l'inserimento della base dati della previsione
    ''' </summary>
    Public Function InserisciCompetenzePremio(ByRef DBData As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal KPremio As Integer, ByVal CausaleVendita As String, ByVal CodiceSpesa As String, ByVal ModalitaPagamento As String, ByVal ConsideraProvvigioni As Boolean, ByVal SuddivisionePremiClie As Boolean, ByVal ModalitaRiconoscimento As RiconoscimentoPremio, ByVal DataCalcolo As DataCalcoloPremio, ByVal UsaInCashflow As Boolean, ByVal Gruppo As String, ByVal ContoCashflow As String, ByVal Banca As String, ByVal TipoPostScad As FunzioniCashflow.TipoPosticipoScadenze, ByVal PostScad As Integer, ByVal Segno As FunzioniCashflow.Segno, ByVal CentroDiCosto As String, ByVal VoceDiCosto As String, ByVal Entita As String, ByVal TipoValoriz As FunzioniAnagraficheCoge.TipoValorizzazioneBudget, ByVal ModRiportaInCashflow As FunzioniAnagraficheCoge.ModRiportoCashflow) As Boolean

        ' Builds one INSERT for dt_premi_comp and succeeds only if exactly one row is written. Any
        ' failure, including the licence check, is logged and returned as False. The caller owns
        ' the connection and the transaction, so nothing is committed here.
        Try

            'Controllo licenza
            If Not Login.validLicense Then Throw New Exception("er_validLicence")

            'dati x la store
            Dim sStoreEseguibile As String = "INSERT INTO dt_premi_comp " & _
                        "(INUSE,PRGINUSE,USERINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,KPREMIO,CAUSALE,CODICESPESA," & _
                        "MODALITAPAGAMENTO,CONSIDERAPROVVIGIONI,SUDDIVISIONECLIENTIPREMI,MODALITARICONOSCIMENTO,DATACALCOLO,USAINCASHFLOW," & _
                        "CODGRUPPO,CONTOCASHFLOW,BANCA,TIPOPOSTSCAD,POSTSCAD,SEGNO,CENTRODICOSTO,VOCEDICOSTO,CODICEELEMENTO,TIPOVALORIZ,MODRIPORTAINCASHFLOW)"
            ' The bookkeeping columns are fixed. INUSE is 0, PRGINUSE, USERINUSE and STATO are
            ' empty, and PWDATA comes from the database clock. PWUTENTE, PWPROGRAMMA and DITTA
            ' come from the current Login session.
            sStoreEseguibile &= " VALUES(0,'','',CURRENT_TIMESTAMP,'" & Login.Utente & "','" & Login.ApplicazioneDelTab & "','" & Login.Azienda & "','',"
            sStoreEseguibile &= KPremio & ","
            ' Text values pass through Utility.ValidateString with MatchType.DataBase before being
            ' wrapped in single quotes. The VALUES order must match the column list above one for
            ' one, so a new column needs an entry in both places.
            sStoreEseguibile &= "'" & Utility.ValidateString(CausaleVendita, MatchType.DataBase) & "',"
            sStoreEseguibile &= "'" & Utility.ValidateString(CodiceSpesa, MatchType.DataBase) & "',"
            sStoreEseguibile &= "'" & Utility.ValidateString(ModalitaPagamento, MatchType.DataBase) & "',"
            ' Booleans are stored as whatever integer Utility.Convert_BooleanToInt yields, not as
            ' SQL boolean literals.
            sStoreEseguibile &= Utility.Convert_BooleanToInt(ConsideraProvvigioni) & ","
            sStoreEseguibile &= Utility.Convert_BooleanToInt(SuddivisionePremiClie) & ","
            ' Enum arguments are concatenated directly, which in Visual Basic writes their
            ' underlying numeric value. For example, a member whose value is 2 writes 2 into the
            ' column.
            sStoreEseguibile &= ModalitaRiconoscimento & ","
            sStoreEseguibile &= DataCalcolo & ","
            sStoreEseguibile &= Utility.Convert_BooleanToInt(UsaInCashflow) & ","
            sStoreEseguibile &= "'" & Utility.ValidateString(Gruppo, MatchType.DataBase) & "',"
            sStoreEseguibile &= "'" & Utility.ValidateString(ContoCashflow, MatchType.DataBase) & "',"
            sStoreEseguibile &= "'" & Utility.ValidateString(Banca, MatchType.DataBase) & "',"
            sStoreEseguibile &= TipoPostScad & ","
            sStoreEseguibile &= PostScad & ","
            sStoreEseguibile &= Segno & ","
            sStoreEseguibile &= "'" & Utility.ValidateString(CentroDiCosto, MatchType.DataBase) & "',"
            sStoreEseguibile &= "'" & Utility.ValidateString(VoceDiCosto, MatchType.DataBase) & "',"
            sStoreEseguibile &= "'" & Utility.ValidateString(Entita, MatchType.DataBase) & "',"
            sStoreEseguibile &= TipoValoriz & ","
            sStoreEseguibile &= ModRiportaInCashflow & ")"

            Dim DbC As OdbcCommand = Nothing
            ' A Nothing transaction selects the two-argument constructor, so the insert can also
            ' run outside any transaction when the caller has none.
            If DBdataTran Is Nothing Then
                DbC = New OdbcCommand(sStoreEseguibile, DBData)
            Else
                DbC = New OdbcCommand(sStoreEseguibile, DBData, DBdataTran)
            End If

            ' Any count other than one, including zero, is treated as failure, and the message
            ' code is what gets logged.
            If DbC.ExecuteNonQuery <> 1 Then Throw New Exception("er_INSERT INTO dt_premi_comp")

            Return True
        Catch ex As Exception
            ' Errors are logged here and swallowed, so callers must test the return value. A
            ' caller holding a transaction should roll back when this returns False.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
#End Region

#Region " Modifica Competenza "
    ''' <summary>
    ''' Standalone form of ModificaCompetenza: it opens its own connection and transaction,
    ''' delegates to the overload below and commits only when that overload reports success. Because
    ''' the inner overload returns False instead of throwing, the False is turned into an exception
    ''' so the Catch block rolls back. The failure is therefore logged twice, once at each level.
    ''' </summary>
    Public Function ModificaCompetenza(ByVal KPremio As Integer, ByVal CausaleVendita As String, ByVal CodiceSpesa As String, ByVal ModalitaPagamento As String, ByVal ConsideraProvvigioni As Boolean, ByVal SuddivisionePremiClie As Boolean, ByVal ModalitaRiconoscimento As RiconoscimentoPremio, ByVal DataCalcolo As DataCalcoloPremio, ByVal UsaInCashflow As Boolean, ByVal Gruppo As String, ByVal ContoCashflow As String, ByVal Banca As String, ByVal TipoPostScad As FunzioniCashflow.TipoPosticipoScadenze, ByVal PostScad As Integer, ByVal Segno As FunzioniCashflow.Segno, ByVal CentroDiCosto As String, ByVal VoceDiCosto As String, ByVal Entita As String, ByVal TipoValoriz As FunzioniAnagraficheCoge.TipoValorizzazioneBudget, ByVal ModRiportaInCashflow As FunzioniAnagraficheCoge.ModRiportoCashflow) As Boolean

        Dim OdbcDB As New OdbcConnection
        Dim DbT As OdbcTransaction = Nothing

        Try
            OdbcDB.ConnectionString = Login.DBAziendaString
            OdbcDB.Open()
            DbT = OdbcDB.BeginTransaction

            If Not ModificaCompetenza(OdbcDB, DbT, KPremio, CausaleVendita, CodiceSpesa, ModalitaPagamento, ConsideraProvvigioni, SuddivisionePremiClie, _
                                      ModalitaRiconoscimento, DataCalcolo, UsaInCashflow, Gruppo, ContoCashflow, Banca, TipoPostScad, PostScad, Segno, _
                                      CentroDiCosto, VoceDiCosto, Entita, TipoValoriz, ModRiportaInCashflow) Then Throw New Exception("er_ModificaCompetenza_" & KPremio)

            DbT.Commit()
            OdbcDB.Close()
            Return True
        Catch ex As Exception
            ' DbT is still Nothing if opening the connection or starting the transaction failed,
            ' so in that case there is nothing to roll back.
            If DbT IsNot Nothing Then DbT.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' Closes the connection on every path where the success branch did not already close
            ' it.
            If OdbcDB.State <> ConnectionState.Closed Then OdbcDB.Close()
        End Try
    End Function

    ''' <summary>
    ''' Overwrites every competence field of the dt_premi_comp row for KPremio with the given values
    ''' and refreshes the PWDATA, PWUTENTE and PWPROGRAMMA stamps. DITTA, STATO and the in-use
    ''' columns are left as they are.
    ''' </summary>
    Public Function ModificaCompetenza(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal KPremio As Integer, ByVal CausaleVendita As String, ByVal CodiceSpesa As String, ByVal ModalitaPagamento As String, ByVal ConsideraProvvigioni As Boolean, ByVal SuddivisionePremiClie As Boolean, ByVal ModalitaRiconoscimento As RiconoscimentoPremio, ByVal DataCalcolo As DataCalcoloPremio, ByVal UsaInCashflow As Boolean, ByVal Gruppo As String, ByVal ContoCashflow As String, ByVal Banca As String, ByVal TipoPostScad As FunzioniCashflow.TipoPosticipoScadenze, ByVal PostScad As Integer, ByVal Segno As FunzioniCashflow.Segno, ByVal CentroDiCosto As String, ByVal VoceDiCosto As String, ByVal Entita As String, ByVal TipoValoriz As FunzioniAnagraficheCoge.TipoValorizzazioneBudget, ByVal ModRiportaInCashflow As FunzioniAnagraficheCoge.ModRiportoCashflow) As Boolean
        Try
            'Controllo licenza
            If Not Login.validLicense Then Throw New Exception("er_validLicence")

            Dim sStore As String = "UPDATE dt_premi_comp "
            sStore &= " SET PWDATA=CURRENT_TIMESTAMP,"
            sStore &= " PWUTENTE='" & Login.Utente & "',"
            sStore &= " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            sStore &= " CAUSALE='" & Utility.ValidateString(CausaleVendita, MatchType.DataBase) & "',"
            sStore &= " CODICESPESA='" & Utility.ValidateString(CodiceSpesa, MatchType.DataBase) & "',"
            sStore &= " MODALITAPAGAMENTO='" & Utility.ValidateString(ModalitaPagamento, MatchType.DataBase) & "',"
            sStore &= " CONSIDERAPROVVIGIONI=" & Utility.Convert_BooleanToInt(ConsideraProvvigioni) & ","
            sStore &= " SUDDIVISIONECLIENTIPREMI =" & Utility.Convert_BooleanToInt(SuddivisionePremiClie) & ","
            sStore &= " MODALITARICONOSCIMENTO =" & ModalitaRiconoscimento & ","
            sStore &= " DATACALCOLO =" & DataCalcolo & ","
            sStore &= " USAINCASHFLOW =" & Utility.Convert_BooleanToInt(UsaInCashflow) & ","
            sStore &= " CODGRUPPO ='" & Utility.ValidateString(Gruppo, MatchType.DataBase) & "',"
            sStore &= " CONTOCASHFLOW ='" & Utility.ValidateString(ContoCashflow, MatchType.DataBase) & "',"
            sStore &= " BANCA ='" & Utility.ValidateString(Banca, MatchType.DataBase) & "',"
            sStore &= " TIPOPOSTSCAD =" & TipoPostScad & ","
            sStore &= " POSTSCAD =" & PostScad & ","
            sStore &= " SEGNO =" & Segno & ","
            sStore &= " CENTRODICOSTO ='" & Utility.ValidateString(CentroDiCosto, MatchType.DataBase) & "',"
            sStore &= " VOCEDICOSTO ='" & Utility.ValidateString(VoceDiCosto, MatchType.DataBase) & "',"
            sStore &= " CODICEELEMENTO ='" & Utility.ValidateString(Entita, MatchType.DataBase) & "',"
            sStore &= " TIPOVALORIZ =" & TipoValoriz & ","
            sStore &= " MODRIPORTAINCASHFLOW =" & ModRiportaInCashflow
            ' Rows are matched on KPREMIO alone, with no DITTA or STATO condition. The check below
            ' demands exactly one affected row, so a premium with no competence row, or with more
            ' than one, makes the update report failure, and the wrapper then rolls it back.
            sStore &= " WHERE KPREMIO=" & KPremio

            ' The transaction is passed as given. Through the wrapper above it is always set,
            ' while a caller using this overload directly decides the transaction scope.
            Dim DbC As New OdbcCommand(sStore, DBdata, DBdataTran)
            If DbC.ExecuteNonQuery <> 1 Then Throw New Exception("er_ModificaCompetenza")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
#End Region

#Region " Elimina Competenza Premio "
    ''' <summary>
    ''' Deletes one competence row in its own transaction, following the same open, delegate and
    ''' commit-or-rollback pattern as the ModificaCompetenza wrapper.
    ''' </summary>
    Public Function EliminaCompetenzaPremio(ByVal Chiave As Integer) As Boolean

        Dim OdbcDB As New OdbcConnection
        Dim DbT As OdbcTransaction = Nothing

        Try
            OdbcDB.ConnectionString = Login.DBAziendaString
            OdbcDB.Open()
            DbT = OdbcDB.BeginTransaction

            If Not EliminaCompetenzaPremio(OdbcDB, DbT, Chiave) Then Throw New Exception("er_EliminaCompetenza_" & Chiave)

            DbT.Commit()
            OdbcDB.Close()
            Return True
        Catch ex As Exception
            If DbT IsNot Nothing Then DbT.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If OdbcDB.State <> ConnectionState.Closed Then OdbcDB.Close()
        End Try
    End Function

    ''' <summary>
    ''' The update finds its row by KPREMIO, but this delete matches on the CHIAVE column. Chiave
    ''' must therefore be the row key of the competence record rather than the premium key.
    ''' </summary>
    Public Function EliminaCompetenzaPremio(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer) As Boolean
        Try
            'Controllo licenza
            If Not Login.validLicense Then Throw New Exception("er_validLicence")

            Dim colWhere As New System.Collections.Specialized.StringCollection
            colWhere.Add("CHIAVE=" & Chiave)

            ' Utility.DeleteRecord receives the WHERE conditions as a collection. Exactly one
            ' deleted row counts as success, so a key that matches nothing fails.
            If Utility.DeleteRecord(DBdata, DBdataTran, "dt_premi_comp", colWhere, True) <> 1 Then Throw New Exception("er_EliminaCompetenzaPremio_" & Chiave)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try


    End Function
#End Region

#Region " Filtri Premio "
    ''' <summary>
    ''' Copies the CAMPO, MODALITA, VALORE1 and VALORE2 columns of the row the enumerator currently
    ''' points at into a FiltroPremio, so the caller must already have called MoveNext. The row is
    ''' read through late binding on Current, so a missing column or an unconvertible value raises
    ''' at run time. That error is logged here instead of being rethrown, and RetVal is returned as
    ''' it stands.
    ''' </summary>
    Private Function RiempiStrutturaFiltroPremio(ByVal RigheDati As System.Collections.IEnumerator) As FiltroPremio
        Dim RetVal As FiltroPremio
        Try

            RetVal = New FiltroPremio With {.Campo = RigheDati.Current("CAMPO"), _
                                            .Modalita = RigheDati.Current("MODALITA"), _
                                            .Valore1 = RigheDati.Current("VALORE1"), _
                                            .Valore2 = RigheDati.Current("VALORE2")}

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
        Return RetVal
    End Function

    ''' <summary>
    ''' Opens a connection only for reading, with no transaction, and returns the filters of KPremio
    ''' keyed by field name, or Nothing on any error. An empty FiltraCampo returns every filter of
    ''' the premium, while a non-empty one narrows the result to that single field.
    ''' </summary>
    Public Function RecuperaFiltriPremio(ByVal KPremio As Integer, Optional ByVal FiltraCampo As String = "") As Hashtable
        Dim OdbcDB As New OdbcConnection
        Try
            OdbcDB.ConnectionString = Login.DBAziendaString
            OdbcDB.Open()

            Dim RetVal As Hashtable = RecuperaFiltriPremio(OdbcDB, Nothing, KPremio, FiltraCampo)

            OdbcDB.Close()
            Return RetVal
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If OdbcDB.State <> ConnectionState.Closed Then OdbcDB.Close()
        End Try
    End Function

    ''' <summary>
    ''' Convenience overload for callers that hold a connection but no transaction; it passes
    ''' Nothing as the transaction.
    ''' </summary>
    Public Function RecuperaFiltriPremio(ByRef DBdata As OdbcConnection, ByVal KPremio As Integer, Optional ByVal FiltraCampo As String = "") As Hashtable
        Try
            Return RecuperaFiltriPremio(DBdata, Nothing, KPremio, FiltraCampo)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function RecuperaFiltriPremio(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal KPremio As Integer, Optional ByVal FiltraCampo As String = "") As Hashtable
        Try
            ' Only active rows are read: STATO must be null or empty, and DITTA must be null,
            ' empty or the current company, so rows without a company are shared by all companies.
            ' Rows written by InserisciFiltriPremio carry STATO '' and the current company, so
            ' they pass this filter.
            Dim sSelect As String = "SELECT * FROM dt_premi_filt WHERE (STATO IS NULL OR STATO = '') AND (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND KPREMIO=" & KPremio
            If FiltraCampo <> "" Then sSelect &= " AND CAMPO='" & Utility.ValidateString(FiltraCampo, MatchType.DataBase) & "'"

            Dim DbC As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                DbC = New OdbcCommand(sSelect, DBdata)
            Else
                DbC = New OdbcCommand(sSelect, DBdata, DBdataTran)
            End If

            ' The whole result is loaded into a DataTable first, so the mapping loop below works
            ' on in-memory rows.
            Dim cDbDati As New OdbcDataAdapter(DbC)
            Dim tDati As New DataTable
            cDbDati.Fill(tDati)

            Dim RigheDati As System.Collections.IEnumerator = tDati.Rows.GetEnumerator()
            Dim FltPremio As FiltroPremio
            Dim Filtri As New Hashtable

            Do While RigheDati.MoveNext()

                FltPremio = RiempiStrutturaFiltroPremio(RigheDati)
                ' Hashtable.Add throws on a duplicate key. Two active filters with the same CAMPO
                ' for one premium, for example one with an empty DITTA and one with the current
                ' company, make the whole call log and return Nothing rather than a partial table.
                Filtri.Add(FltPremio.Campo, FltPremio)

            Loop

            Return Filtri

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Removes the filters of KPremio, or only the one for Campo when Campo is given, inside its
    ''' own transaction.
    ''' </summary>
    Public Function EliminaFiltriPremio(ByVal KPremio As Integer, Optional ByVal Campo As String = "") As Boolean

        Dim OdbcDB As New OdbcConnection
        Dim DbT As OdbcTransaction = Nothing

        Try
            OdbcDB.ConnectionString = Login.DBAziendaString
            OdbcDB.Open()
            DbT = OdbcDB.BeginTransaction

            If Not EliminaFiltriPremio(OdbcDB, DbT, KPremio, Campo) Then Throw New Exception("Er_EliminaFiltriPremio_" & KPremio)

            DbT.Commit()
            OdbcDB.Close()
            Return True
        Catch ex As Exception
            If DbT IsNot Nothing Then DbT.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If OdbcDB.State <> ConnectionState.Closed Then OdbcDB.Close()
        End Try
    End Function

    Public Function EliminaFiltriPremio(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal KPremio As Integer, Optional ByVal Campo As String = "") As Boolean
        Try
            Dim colWhere As New System.Collections.Specialized.StringCollection
            colWhere.Add("KPREMIO=" & KPremio)
            If Campo <> "" Then colWhere.Add("CAMPO='" & Utility.ValidateString(Campo, MatchType.DataBase) & "'")

            ' Any non-negative count is success, so deleting zero rows, as for a premium with no
            ' filters, is not an error. Callers can therefore clear filters before inserting new
            ' ones without first checking whether any exist. The conditions do not restrict DITTA
            ' or STATO, so matching rows are removed whatever their company.
            If Utility.DeleteRecord(DBdata, DBdataTran, "dt_premi_filt", colWhere, True) < 0 Then Throw New Exception("Er_EliminaFiltriPremio_" & KPremio)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Adds one filter row in its own transaction, with the same commit-or-rollback pattern as the
    ''' other wrappers.
    ''' </summary>
    Public Function InserisciFiltriPremio(ByVal KPremio As Integer, ByVal Campo As String, ByVal Valore1 As String, ByVal Valore2 As String, ByVal Modalita As String) As Boolean

        Dim OdbcDB As New OdbcConnection
        Dim DbT As OdbcTransaction = Nothing

        Try
            OdbcDB.ConnectionString = Login.DBAziendaString
            OdbcDB.Open()
            DbT = OdbcDB.BeginTransaction

            If Not InserisciFiltriPremio(OdbcDB, DbT, KPremio, Campo, Valore1, Valore2, Modalita) Then Throw New Exception("er_InserisciFiltriPremio_" & KPremio)

            DbT.Commit()
            OdbcDB.Close()
            Return True
        Catch ex As Exception
            If DbT IsNot Nothing Then DbT.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If OdbcDB.State <> ConnectionState.Closed Then OdbcDB.Close()
        End Try
    End Function

    Public Function InserisciFiltriPremio(ByRef DBData As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal KPremio As Integer, ByVal Campo As String, ByVal Valore1 As String, ByVal Valore2 As String, ByVal Modalita As String) As Boolean
        Try
            ' Each filter row stores the premium key, the field name, two values and a mode as
            ' text. The bookkeeping columns are set as in InserisciCompetenzePremio, giving STATO
            ' '' and DITTA equal to the current company, so RecuperaFiltriPremio can see the new
            ' row.
            Dim sStore As String = "INSERT INTO dt_premi_filt (INUSE,PRGINUSE,USERINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,KPREMIO,CAMPO,VALORE1,VALORE2,MODALITA)"
            sStore &= "VALUES(0,'','',CURRENT_TIMESTAMP,'" & Login.Utente & "','" & Login.ApplicazioneDelTab & "','" & Login.Azienda & "',''," & KPremio & ","
            sStore &= "'" & Utility.ValidateString(Campo, MatchType.DataBase) & "',"
            sStore &= "'" & Utility.ValidateString(Valore1, MatchType.DataBase) & "',"
            sStore &= "'" & Utility.ValidateString(Valore2, MatchType.DataBase) & "',"
            sStore &= "'" & Utility.ValidateString(Modalita, MatchType.DataBase) & "')"

            Dim DbC As New OdbcCommand(sStore, DBData, DBdataTran)
            ' Exactly one inserted row is required, and the error text carries both the premium
            ' key and the field for the log.
            If DbC.ExecuteNonQuery <> 1 Then Throw New Exception("er_InserisciFiltriPremio_" & KPremio & " " & Campo)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
#End Region

#End Region

#Region " Risultati "

#Region " Risultati Premio "
    ''' <summary>
    ''' Copies the seven columns CHIAVE, CHIAVEPREMIO, CHIAVEDETTAGLIO, IMPONIBILE, PREMIO,
    ''' RISULTATO and TIPOLOGIAPREMIO of the current row into a RisultatoPremio. It works like
    ''' RiempiStrutturaFiltroPremio, with the same logging on a failed read, and the enumerator must
    ''' already sit on a row.
    ''' </summary>
    Private Function RiempiStrutturaRisultatoPremio(ByVal RigheDati As System.Collections.IEnumerator) As RisultatoPremio
        Dim RetVal As RisultatoPremio
        Try

            RetVal = New RisultatoPremio With {.Chiave = RigheDati.Current("CHIAVE"), _
                                               .ChiavePremio = RigheDati.Current("CHIAVEPREMIO"), _
                                               .ChiaveDettaglio = RigheDati.Current("CHIAVEDETTAGLIO"), _
                                               .Imponibile = RigheDati.Current("IMPONIBILE"), _
                                               .Premio = RigheDati.Current("PREMIO"), _
                                               .Risultato = RigheDati.Current("RISULTATO"), _
                                               .TipologiaPremio = RigheDati.Current("TIPOLOGIAPREMIO")}

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
        Return RetVal
    End Function

#End Region

#End Region

End Class
