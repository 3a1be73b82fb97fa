' Renames a product code across the database inside an ODBC transaction supplied by the caller.
' The master row in an_prod is rewritten first. After that, a long series of dependent tables has
' every column that holds the old code switched to the new one. Each dependent table is touched
' only if Utility.DoesTableExists reports it present, so the same routine runs against databases
' that carry only some of these tables. Rows that list several codes in a comma-separated
' dt_cespiti_prat field are not updated directly; each is passed to
' FunzioniCespiti.aggCespitiSuPratica. A history record is written last through
' InserisciStoricoProdotto, and any failure is logged and turned into a False result, leaving
' commit or rollback of the shared transaction to the caller.
Imports TelnoVan
Imports PWKernel.CreaDocumento
Imports Siberix.ReportWriter

Partial Public Class FunzioniProdotti

#Region "RicodificaProdotto"
    ''' <summary>
    ''' Returns True only when every step, including the history insert, succeeds. Any exception is
    ''' caught below and yields False, whether the driver raised it or the code threw it on a bad
    ''' row count or a failed helper call. Every command is bound to DBdata and DBdataTran, so the
    ''' work stands or falls as one unit for whoever owns the transaction; this method neither
    ''' commits nor rolls back. OldCodice is used exactly as given, while NewCodice is replaced by
    ''' its validated form before the first write.
    ''' </summary>
    Function RicodificaProdotto(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal OldCodice As String, ByVal NewCodice As String) As Boolean
        Try
            Dim query As String = ""
            ' Created once up front and reused for every dt_cespiti_prat row found further down.
            ' It is built from the same Login as this instance, so both record the same user
            ' context.
            Dim funzioniCespiti As New FunzioniCespiti(Login)
            ' Defaults to True and is handed unchanged to aggCespitiSuPratica for each matching
            ' row. Only a non-empty USADITTA parameter can change it.
            Dim useDitta As Boolean = True
            ' Receives the result of InserisciStoricoProdotto at the very end; only a value above
            ' zero counts as success.
            Dim operationResult As Integer

            ' Reads the GestioneCespiti parameter set as string key/value pairs. Of that set, only
            ' USADITTA is consulted by this method.
            Dim mCespParam As Dictionary(Of String, String) = Utility.GetParameters("GestioneCespiti", "", True)
            ' A missing key or an empty value leaves the default True in place.
            If mCespParam.ContainsKey("USADITTA") AndAlso mCespParam("USADITTA") <> "" Then
                ' Boolean.Parse accepts True or False in any letter case, with surrounding blanks.
                ' Any other text throws here, before any table is updated, so the Catch logs it
                ' and the method returns False with nothing written.
                useDitta = Boolean.Parse(mCespParam("USADITTA"))
            End If

            ' String validation for the new product code
            NewCodice = Utility.ValidateString(NewCodice, TelnoVan.TelnoVan.MatchType.PWCode)

            'aggiorno la tabella delle anagrafiche
            query = "UPDATE an_prod SET PWDATA=CURRENT_TIMESTAMP, PWUTENTE=?, PWPROGRAMMA=?"
            ' CODICEPARTE1 and CODICENOREVISIONE both receive the whole new code and the other
            ' three parts are blanked, so after a rename the code is no longer split into parts.
            ' For example, renaming A1 to B2 leaves CODICE=B2, CODICEPARTE1=B2, CODICEPARTE2 to 4
            ' empty and CODICENOREVISIONE=B2.
            query += ", CODICE=?, CODICEPARTE1=?, CODICEPARTE2='', CODICEPARTE3='', CODICEPARTE4=''"
            query += ", CODICENOREVISIONE=? WHERE CODICE=?"
            ' ODBC placeholders are positional: the driver ignores the @p names, and only the
            ' order of the AddWithValue calls matters. That order must follow the question marks:
            ' user, program, three copies of the new code, then the old code for the WHERE. This
            ' cmd variable is reused for every later statement in the method.
            Dim cmd As New Odbc.OdbcCommand(query, DBdata, DBdataTran)
            ' PWUTENTE and PWPROGRAMMA record which user and which application made the change.
            ' PWDATA is taken from the database's CURRENT_TIMESTAMP, not from the client clock.
            cmd.Parameters.AddWithValue("@p1", Login.Utente)
            cmd.Parameters.AddWithValue("@p2", Login.ApplicazioneDelTab)
            ' @p3 to @p5 feed CODICE, CODICEPARTE1 and CODICENOREVISIONE, which all take the full
            ' new code; @p6 is the old key in the WHERE.
            cmd.Parameters.AddWithValue("@p3", NewCodice)
            cmd.Parameters.AddWithValue("@p4", NewCodice)
            cmd.Parameters.AddWithValue("@p5", NewCodice)
            cmd.Parameters.AddWithValue("@p6", OldCodice)
            ' Exactly one master row must change. Zero rows means OldCodice is not in an_prod;
            ' more than one means it is not unique. Either case aborts the rename before any
            ' dependent table is touched, so no child rows end up pointing at a code with no
            ' master.
            If cmd.ExecuteNonQuery <> 1 Then
                ' The message carries both codes into the log. For example, renaming A1 to B2
                ' gives er_RicodificaProdotto(an_prod)_OLD_A1_NEW_B2, and the dependent tables
                ' below use the same pattern with their own table name.
                Throw New Exception("er_RicodificaProdotto(an_prod)_OLD_" + OldCodice + "_NEW_" + NewCodice)
            End If

            'aggiorno le tabelle figlie tramite il codice prodotto
            Dim _aTableChild As String() = ("an_prod_all," & _
                                            "an_prod_app," & _
                                            "an_prod_attr," & _
                                            "an_prod_attr_anpc," & _
                                            "an_prod_attr_pcm," & _
                                            "an_prod_cesp," & _
                                            "an_prod_coqu," & _
                                            "an_prod_lcate," & _
                                            "an_prod_imb," & _
                                            "an_prod_note," & _
                                            "an_prod_pagg," & _
                                            "an_prod_ref," & _
                                            "an_prod_spetec," & _
                                            "an_prod_um").Split(",")
            ' Every loop below has the same shape: skip a table that is absent, otherwise run one
            ' UPDATE that swaps the old code for the new one in a single named column by exact
            ' equality. Table names come from the fixed lists in this method and are joined into
            ' the SQL text, while both codes go in as parameters.
            For Each _TableChild As String In _aTableChild
                ' A table that is not present is skipped without any error, so a database lacking
                ' some of these tables still completes the rename.
                If Utility.DoesTableExists(DBdata, DBdataTran, _TableChild) Then
                    query = "UPDATE " & _TableChild & " SET CODICEPRODOTTO=? WHERE CODICEPRODOTTO=?"
                    ' A new command is built for each statement; the one from the previous
                    ' statement is simply replaced.
                    cmd = New Odbc.OdbcCommand(query, DBdata, DBdataTran)
                    cmd.Parameters.AddWithValue("@p1", NewCodice)
                    cmd.Parameters.AddWithValue("@p2", OldCodice)
                    ' For an UPDATE, ExecuteNonQuery returns the number of rows changed, so zero
                    ' passes this check. A product with no rows in a given table is a normal case.
                    ' Only a negative count raises the error.
                    If cmd.ExecuteNonQuery() < 0 Then
                        Throw New Exception("er_RicodificaProdotto(" + _TableChild + ")_OLD_" + OldCodice + "_NEW_" + NewCodice)
                    End If
                End If
            Next
            'aggiorno le tabelle figlie tramite il codice del cespite
            _aTableChild = ("an_prod_cesp_cost," & _
                            "an_prod_cesp_ord," & _
                            "an_prod_cesp_ammo," & _
                            "dt_cespiti_prat_att").Split(",")
            ' Same pattern, but these tables hold the code in a CESPITE column.
            For Each _TableChild As String In _aTableChild
                If Utility.DoesTableExists(DBdata, DBdataTran, _TableChild) Then
                    query = "UPDATE " & _TableChild & " SET CESPITE=? WHERE CESPITE=?"
                    cmd = New Odbc.OdbcCommand(query, DBdata, DBdataTran)
                    cmd.Parameters.AddWithValue("@p1", NewCodice)
                    cmd.Parameters.AddWithValue("@p2", OldCodice)
                    If cmd.ExecuteNonQuery() < 0 Then
                        Throw New Exception("er_RicodificaProdotto(" + _TableChild + ")_OLD_" + OldCodice + "_NEW_" + NewCodice)
                    End If
                    ' an_prod_cesp_ammo also carries the code in a second column, COMPONENTE. That
                    ' column is renamed right after CESPITE within the same table, and its failure
                    ' uses the same message.
                    If _TableChild = "an_prod_cesp_ammo" Then
                        'aggiorno la tabella delle componenti dei cespiti
                        query = "UPDATE " & _TableChild & " SET COMPONENTE=? WHERE COMPONENTE=?"
                        cmd = New Odbc.OdbcCommand(query, DBdata, DBdataTran)
                        cmd.Parameters.AddWithValue("@p1", NewCodice)
                        cmd.Parameters.AddWithValue("@p2", OldCodice)
                        If cmd.ExecuteNonQuery() < 0 Then
                            Throw New Exception("er_RicodificaProdotto(" + _TableChild + ")_OLD_" + OldCodice + "_NEW_" + NewCodice)
                        End If
                    End If
                End If
            Next
            'aggiorno le tabelle collegate tramite il rif cespite
            _aTableChild = ("dt_coge_lg_ces," & _
                            "dt_fatfor_cesp").Split(",")
            ' These two tables refer to the code through CESPITERIF, again matched by exact
            ' equality.
            For Each _TableChild As String In _aTableChild
                If Utility.DoesTableExists(DBdata, DBdataTran, _TableChild) Then
                    query = "UPDATE " & _TableChild & " SET CESPITERIF=? WHERE CESPITERIF=?"
                    cmd = New Odbc.OdbcCommand(query, DBdata, DBdataTran)
                    cmd.Parameters.AddWithValue("@p1", NewCodice)
                    cmd.Parameters.AddWithValue("@p2", OldCodice)
                    If cmd.ExecuteNonQuery() < 0 Then
                        Throw New Exception("er_RicodificaProdotto(" + _TableChild + ")_OLD_" + OldCodice + "_NEW_" + NewCodice)
                    End If
                End If
            Next
            'aggiorno le tabelle opzioni con padre e figlio
            _aTableChild = ("an_prod_opt," & _
                            "an_prod_coll").Split(",")
            ' an_prod_opt and an_prod_coll link one code to another, so the old code may appear on
            ' either side. PADRE and FIGLIO are updated in two separate statements.
            For Each _TableChild As String In _aTableChild
                If Utility.DoesTableExists(DBdata, DBdataTran, _TableChild) Then
                    'padre
                    query = "UPDATE " & _TableChild & " SET PADRE=? WHERE PADRE=?"
                    ' Running the two UPDATEs separately also covers a row whose PADRE and FIGLIO
                    ' both hold the old code: the first statement changes PADRE and the second
                    ' changes FIGLIO.
                    cmd = New Odbc.OdbcCommand(query, DBdata, DBdataTran)
                    cmd.Parameters.AddWithValue("@p1", NewCodice)
                    cmd.Parameters.AddWithValue("@p2", OldCodice)
                    If cmd.ExecuteNonQuery() < 0 Then
                        Throw New Exception("er_RicodificaProdotto(" + _TableChild + ")_OLD_" + OldCodice + "_NEW_" + NewCodice)
                    End If
                    'figlio
                    query = "UPDATE " & _TableChild & " SET FIGLIO=? WHERE FIGLIO=?"
                    cmd = New Odbc.OdbcCommand(query, DBdata, DBdataTran)
                    cmd.Parameters.AddWithValue("@p1", NewCodice)
                    cmd.Parameters.AddWithValue("@p2", OldCodice)
                    If cmd.ExecuteNonQuery() < 0 Then
                        Throw New Exception("er_RicodificaProdotto(" + _TableChild + ")_OLD_" + OldCodice + "_NEW_" + NewCodice)
                    End If
                End If
            Next
            'aggiorno i cespiti
            If Utility.DoesTableExists(DBdata, DBdataTran, "dt_cespiti_prat") Then
                ' dt_cespiti_prat keeps several codes in one comma-separated CESPITI field, which
                ' an equality match cannot find. Three patterns are used instead: the code
                ' followed by a comma, the code preceded by a comma, or the code as the whole
                ' value. For OldCodice A1, 'A1,B2' matches the first, 'B2,A1' the second and 'A1'
                ' alone the third.
                query = "SELECT CHIAVE FROM dt_cespiti_prat WHERE CESPITI LIKE ?"
                query += " OR CESPITI LIKE ?"
                query += " OR CESPITI=?"

                cmd = New Odbc.OdbcCommand(query, DBdata, DBdataTran)
                ' The % wildcards and commas are added to the parameter value, not to the SQL
                ' text, so the code still reaches the database as a parameter.
                cmd.Parameters.AddWithValue("@p1", "%" & OldCodice & ",%")
                cmd.Parameters.AddWithValue("@p2", "%," & OldCodice & "%")
                cmd.Parameters.AddWithValue("@p3", OldCodice)
                ' The reader stays open while aggCespitiSuPratica runs on the same connection and
                ' transaction for each key. The Using block closes it when the loop ends or when
                ' an exception leaves it.
                Using myRiga As Odbc.OdbcDataReader = cmd.ExecuteReader()
                ' If no row matches, the loop body never runs and nothing in this section changes.
                Do While myRiga.Read
                    ' Each row's CHIAVE is passed along with the new code, the old code and the
                    ' USADITTA flag; what changes on that row is decided inside
                    ' aggCespitiSuPratica. A False result aborts the whole rename with an error
                    ' naming both codes.
                    If Not funzioniCespiti.aggCespitiSuPratica(DBdata, DBdataTran, myRiga("CHIAVE"), NewCodice, OldCodice, useDitta) Then
                        Throw New Exception("er_aggCespitiSuPratica_OLD_" + OldCodice + "_NEW_" + NewCodice)
                    End If
                Loop
                End Using
            End If

            'aggiorno la logistica
            query = ""
            'aggiorno le tabelle collegate tramite il codice
            _aTableChild = ("an_prod_desb," & _
                            "an_prod_desc," & _
                            "an_prod_pa").Split(",")
            ' These three tables hold the code in a column named just CODICE, like an_prod itself.
            For Each _TableChild As String In _aTableChild
                If Utility.DoesTableExists(DBdata, DBdataTran, _TableChild) Then
                    query = "UPDATE " & _TableChild & " SET CODICE=? WHERE CODICE=?"
                    cmd = New Odbc.OdbcCommand(query, DBdata, DBdataTran)
                    cmd.Parameters.AddWithValue("@p1", NewCodice)
                    cmd.Parameters.AddWithValue("@p2", OldCodice)
                    If cmd.ExecuteNonQuery() < 0 Then
                        Throw New Exception("er_RicodificaProdotto(" + _TableChild + ")_OLD_" + OldCodice + "_NEW_" + NewCodice)
                    End If
                End If
            Next

            'aggiorno le tabelle collegate tramite il codice articolo
            _aTableChild = ("dt_allven_tran," & _
                            "dt_allven_rows," & _
                            "dt_ddtven_tran," & _
                            "dt_ddtven_rows," & _
                            "dt_fatpro_rows," & _
                            "dt_fatven_rows," & _
                            "dt_fatven_tran," & _
                            "dt_offven_rows," & _
                            "dt_offven_tran," & _
                            "dt_ordven_rows," & _
                            "dt_ordven_tran").Split(",")
            ' dt_prospe and elrelin_allven_tran are appended to this list, so they are matched on
            ' CODICEARTICOLO, not on CODICEPRODOTTO.
            _aTableChild = _aTableChild.Concat(("dt_prospe," & _
                            "elrelin_allven_tran").Split(",")).ToArray
            ' The combined list of thirteen tables, the eleven above plus the two appended, is
            ' matched on CODICEARTICOLO.
            For Each _TableChild As String In _aTableChild
                If Utility.DoesTableExists(DBdata, DBdataTran, _TableChild) Then
                    query = "UPDATE " & _TableChild & " SET CODICEARTICOLO=? WHERE CODICEARTICOLO=?"
                    cmd = New Odbc.OdbcCommand(query, DBdata, DBdataTran)
                    cmd.Parameters.AddWithValue("@p1", NewCodice)
                    cmd.Parameters.AddWithValue("@p2", OldCodice)
                    If cmd.ExecuteNonQuery() < 0 Then
                        Throw New Exception("er_RicodificaProdotto(" + _TableChild + ")_OLD_" + OldCodice + "_NEW_" + NewCodice)
                    End If
                End If
            Next
            'aggiorno le tabelle collegate tramite il codice prodotto
            Dim _sTableChild As String = ("dt_attr_coman," & _
                            "dt_attr_comandaeff," & _
                            "dt_label," & _
                            "dt_label_sos," & _
                            "dt_invent_scon," & _
                            "dt_invent_rows," & _
                            "dt_lotti_prel," & _
                            "dt_lotti_prel_ril," & _
                            "dt_lotti_head," & _
                            "dt_lotti_giac," & _
                            "dt_maga_list_rows")
            ' This piece starts with a comma because the first string ends without one. Without
            ' it, dt_maga_list_rows and dt_mancanti would be joined into a single name, and
            ' neither table would be renamed as intended. When adding a name to any list here,
            ' keep the comma separators and add no spaces, since each split piece is used verbatim
            ' as a table name.
            _sTableChild &= ",dt_mancanti," & _
                           "dt_ordacq_tran," & _
                           "dt_ordacq_rows," & _
                           "dt_ordter_tran," & _
                           "dt_ordter_rows," & _
                           "dt_ordprz," & _
                           "dt_ordprz_dis," & _
                           "dt_ordprz_fasi," & _
                           "dt_ordprz_fspv," & _
                           "dt_ordprz_prog," & _
                           "dt_ordprz_prog_gg," & _
                           "dt_ordprz_ril," & _
                           "dt_ordprz_simu_gg," & _
                           "dt_pklist_rows," & _
                           "dt_pklist_rows_det," & _
                           "dt_promo_det," & _
                           "dt_promo_dett_omag," & _
                           "dt_promo_famprod_row," & _
                           "dt_prz_cicli," & _
                           "dt_provageprod," & _
                           "dt_ticket," & _
                           "dt_resi_rows," & _
                           "dt_ddtfor_imptxt," & _
                           "dt_ddtven_pevo," & _
                           "dt_ddttra_pevo"
            ' Split yields one table name per comma. The string has no trailing comma, so no empty
            ' name is produced.
            _aTableChild = _sTableChild.Split(",")
            For Each _TableChild As String In _aTableChild
                If Utility.DoesTableExists(DBdata, DBdataTran, _TableChild) Then
                    ' This list is matched on CODICEPRODOTTO, the same column as the first child
                    ' list near the top.
                    query = "UPDATE " & _TableChild & " SET CODICEPRODOTTO=? WHERE CODICEPRODOTTO=?"
                    cmd = New Odbc.OdbcCommand(query, DBdata, DBdataTran)
                    cmd.Parameters.AddWithValue("@p1", NewCodice)
                    cmd.Parameters.AddWithValue("@p2", OldCodice)
                    If cmd.ExecuteNonQuery() < 0 Then
                        Throw New Exception("er_RicodificaProdotto(" + _TableChild + ")_OLD_" + OldCodice + "_NEW_" + NewCodice)
                    End If
                End If
            Next
            'aggiorno le tabelle collegate tramite il codice finale
            _aTableChild = ("an_prod_attr_apr").Split(",")
            For Each _TableChild As String In _aTableChild
                If Utility.DoesTableExists(DBdata, DBdataTran, _TableChild) Then
                    ' Only rows with TIPOCODICEASSOCIAZIONE 0 are renamed; rows with any other
                    ' value keep their CODICEFINALE. The 0 is concatenated as literal text, so the
                    ' statement ends with AND TIPOCODICEASSOCIAZIONE = 0.
                    query = "UPDATE " & _TableChild & " SET CODICEFINALE=? WHERE CODICEFINALE=? AND TIPOCODICEASSOCIAZIONE = " & 0
                    cmd = New Odbc.OdbcCommand(query, DBdata, DBdataTran)
                    cmd.Parameters.AddWithValue("@p1", NewCodice)
                    cmd.Parameters.AddWithValue("@p2", OldCodice)
                    If cmd.ExecuteNonQuery() < 0 Then
                        Throw New Exception("er_RicodificaProdotto(" + _TableChild + ")_OLD_" + OldCodice + "_NEW_" + NewCodice)
                    End If
                End If
            Next
            ' The PRODOTTO list is built in three pieces: a Split on the comma character, then two
            ' Concat calls. Every name across the three pieces is matched on a column named
            ' PRODOTTO.
            _aTableChild = ("dt_arch_filt," & _
                            "dt_captco," & _
                            "dt_ddtfor_tran," & _
                            "dt_ddtfor_rows," & _
                            "dt_ddtfor_tran," & _
                            "dt_ddtfor_rows," & _
                            "dt_ddtven_rows_dis," & _
                            "dt_fatfor_tran," & _
                            "dt_fatfor_rows," & _
                            "dt_fatven_rows_dis," & _
                            "dt_listin_rows," & _
                            "dt_listin_margin," & _
                            "dt_lotti_rapnc").Split(","c)
            ' Concat yields a sequence, so ToArray is needed to store the result back into the
            ' String array _aTableChild.
            _aTableChild = _aTableChild.Concat(("dt_maga_gia," & _
                                                "dt_maga_mov," & _
                                                "dt_maga_movs," & _
                                                "dt_maga_movxprel," & _
                                                "dt_maga_sco_das," & _
                                                "dt_maga_sco_sco," & _
                                                "dt_maga_ubi_gia," & _
                                                "dt_maga_ubi_mov," & _
                                                "dt_offven_rows_dis," & _
                                                "dt_ordter_rows_dis," & _
                                                "dt_ordven_rows_dis," & _
                                                "dt_rich").Split(","c)).ToArray
            ' dt_cespiti_prat_att appears here for its PRODOTTO column, separate from the CESPITE
            ' column renamed earlier, so both of its columns end up carrying the new code.
            _aTableChild = _aTableChild.Concat(("an_prod_scmag," & _
                                                "dt_calcconsumi," & _
                                                "st_costefprod," & _
                                                "st_coststprod," & _
                                                "st_costforz," & _
                                                "st_maga," & _
                                                "st_maga_ori," & _
                                                "st_maga_giaprog," & _
                                                "st_vend_ori," & _
                                                "st_vend," & _
                                                "st_appr," & _
                                                "st_appr_ori," & _
                                                "dt_cespiti_prat_att").Split(","c)).ToArray
            For Each _TableChild As String In _aTableChild
                If Utility.DoesTableExists(DBdata, DBdataTran, _TableChild) Then
                    query = "UPDATE " & _TableChild & " SET PRODOTTO=? WHERE PRODOTTO=?"
                    cmd = New Odbc.OdbcCommand(query, DBdata, DBdataTran)
                    cmd.Parameters.AddWithValue("@p1", NewCodice)
                    cmd.Parameters.AddWithValue("@p2", OldCodice)
                    If cmd.ExecuteNonQuery() < 0 Then
                        Throw New Exception("er_RicodificaProdotto(" + _TableChild + ")_OLD_" + OldCodice + "_NEW_" + NewCodice)
                    End If
                End If
            Next
            'aggiorno le tabelle collegate tramite i campi padre e codice
            _aTableChild = ("dt_distin," & _
                            "dt_distin_alt," & _
                            "dt_distin_psc," & _
                            "dt_distin_tmp").Split(","c)
            ' dt_distin and its variants hold the code both as PADRE and as CODICE, so each gets
            ' two UPDATEs. As with the option tables, a row where both columns hold the old code
            ' ends up with both changed.
            For Each _TableChild As String In _aTableChild
                If Utility.DoesTableExists(DBdata, DBdataTran, _TableChild) Then
                    query = "UPDATE " & _TableChild & " SET PADRE=? WHERE PADRE=?"
                    cmd = New Odbc.OdbcCommand(query, DBdata, DBdataTran)
                    cmd.Parameters.AddWithValue("@p1", NewCodice)
                    cmd.Parameters.AddWithValue("@p2", OldCodice)
                    If cmd.ExecuteNonQuery() < 0 Then
                        Throw New Exception("er_RicodificaProdotto(" + _TableChild + ")_OLD_" + OldCodice + "_NEW_" + NewCodice)
                    End If
                    query = "UPDATE " & _TableChild & " SET CODICE=? WHERE CODICE=?"
                    cmd = New Odbc.OdbcCommand(query, DBdata, DBdataTran)
                    cmd.Parameters.AddWithValue("@p1", NewCodice)
                    cmd.Parameters.AddWithValue("@p2", OldCodice)
                    If cmd.ExecuteNonQuery() < 0 Then
                        Throw New Exception("er_RicodificaProdotto(" + _TableChild + ")_OLD_" + OldCodice + "_NEW_" + NewCodice)
                    End If
                End If
            Next
            'aggiorno le tabelle collegate tramite il campo prodotto finito
            _aTableChild = ("dt_arch_labelts").Split(","c)
            ' A list with one element: Split on a string without a comma returns just that name,
            ' so the loop runs once. FPRODOTTO is the column matched.
            For Each _TableChild As String In _aTableChild
                If Utility.DoesTableExists(DBdata, DBdataTran, _TableChild) Then
                    query = "UPDATE " & _TableChild & " SET FPRODOTTO=? WHERE FPRODOTTO=?"
                    cmd = New Odbc.OdbcCommand(query, DBdata, DBdataTran)
                    cmd.Parameters.AddWithValue("@p1", NewCodice)
                    cmd.Parameters.AddWithValue("@p2", OldCodice)
                    If cmd.ExecuteNonQuery() < 0 Then
                        Throw New Exception("er_RicodificaProdotto(" + _TableChild + ")_OLD_" + OldCodice + "_NEW_" + NewCodice)
                    End If
                End If
            Next
            'aggiorno le tabelle collegate tramite il riferimento al prodotto esistente
            _aTableChild = ("dt_camp_nopp," & _
                            "dt_camp_rich").Split(","c)
            ' Both tables here refer to the code through RIFPRODESIST.
            For Each _TableChild As String In _aTableChild
                If Utility.DoesTableExists(DBdata, DBdataTran, _TableChild) Then
                    query = "UPDATE " & _TableChild & " SET RIFPRODESIST=? WHERE RIFPRODESIST=?"
                    cmd = New Odbc.OdbcCommand(query, DBdata, DBdataTran)
                    cmd.Parameters.AddWithValue("@p1", NewCodice)
                    cmd.Parameters.AddWithValue("@p2", OldCodice)
                    If cmd.ExecuteNonQuery() < 0 Then
                        Throw New Exception("er_RicodificaProdotto(" + _TableChild + ")_OLD_" + OldCodice + "_NEW_" + NewCodice)
                    End If
                End If
            Next
            'aggiorno le tabelle collegate tramite il prodotto in commessa
            _aTableChild = ("dt_rich").Split(","c)
            ' dt_rich was already renamed on PRODOTTO in the long list above. This pass changes
            ' its separate PRODOTTOINCOMMESSA column.
            For Each _TableChild As String In _aTableChild
                If Utility.DoesTableExists(DBdata, DBdataTran, _TableChild) Then
                    query = "UPDATE " & _TableChild & " SET PRODOTTOINCOMMESSA=? WHERE PRODOTTOINCOMMESSA=?"
                    cmd = New Odbc.OdbcCommand(query, DBdata, DBdataTran)
                    cmd.Parameters.AddWithValue("@p1", NewCodice)
                    cmd.Parameters.AddWithValue("@p2", OldCodice)
                    If cmd.ExecuteNonQuery() < 0 Then
                        Throw New Exception("er_RicodificaProdotto(" + _TableChild + ")_OLD_" + OldCodice + "_NEW_" + NewCodice)
                    End If
                End If
            Next
            'aggiorno le tabelle collegate tramite il prodotto
            If Utility.DoesTableExists(DBdata, DBdataTran, "airp_ordprz") Then
                ' From here to the history insert, each optional table gets its own If block
                ' instead of a list entry. The error text names the table as a literal rather than
                ' building it from a loop variable.
                query = "UPDATE airp_ordprz SET ARTICOLO=? WHERE ARTICOLO=?"
                cmd = New Odbc.OdbcCommand(query, DBdata, DBdataTran)
                cmd.Parameters.AddWithValue("@p1", NewCodice)
                cmd.Parameters.AddWithValue("@p2", OldCodice)
                If cmd.ExecuteNonQuery() < 0 Then
                    Throw New Exception("er_RicodificaProdotto(airp_ordprz)_OLD_" + OldCodice + "_NEW_" + NewCodice)
                End If

                query = "UPDATE airp_ordprz_tm SET ARTICOLO=? WHERE ARTICOLO=?"
                cmd = New Odbc.OdbcCommand(query, DBdata, DBdataTran)
                cmd.Parameters.AddWithValue("@p1", NewCodice)
                cmd.Parameters.AddWithValue("@p2", OldCodice)
                If cmd.ExecuteNonQuery() < 0 Then
                    Throw New Exception("er_RicodificaProdotto(airp_ordprz)_OLD_" + OldCodice + "_NEW_" + NewCodice)
                End If
            End If
            ' Like the other single-table blocks, this is skipped when the table is absent, and
            ' zero changed rows is accepted.
            If Utility.DoesTableExists(DBdata, DBdataTran, "velvoro_an_prod_spetec") Then
                query = "UPDATE velvoro_an_prod_spetec SET CODICEPRODOTTO=? WHERE CODICEPRODOTTO=?"
                cmd = New Odbc.OdbcCommand(query, DBdata, DBdataTran)
                cmd.Parameters.AddWithValue("@p1", NewCodice)
                cmd.Parameters.AddWithValue("@p2", OldCodice)
                If cmd.ExecuteNonQuery() < 0 Then
                    Throw New Exception("er_RicodificaProdotto(velvoro_an_prod_spetec)_OLD_" + OldCodice + "_NEW_" + NewCodice)
                End If
            End If
            If Utility.DoesTableExists(DBdata, DBdataTran, "velvoro_prod_formul") Then
                query = "UPDATE velvoro_prod_formul SET CODICEPRODOTTO=? WHERE CODICEPRODOTTO=?"
                cmd = New Odbc.OdbcCommand(query, DBdata, DBdataTran)
                cmd.Parameters.AddWithValue("@p1", NewCodice)
                cmd.Parameters.AddWithValue("@p2", OldCodice)
                If cmd.ExecuteNonQuery() < 0 Then
                    Throw New Exception("er_RicodificaProdotto(velvoro_prod_formul)_OLD_" + OldCodice + "_NEW_" + NewCodice)
                End If
            End If
            If Utility.DoesTableExists(DBdata, DBdataTran, "velvoro_tm_imstvend") Then
                query = "UPDATE velvoro_tm_imstvend SET CODICEPRODOTTO=? WHERE CODICEPRODOTTO=?"
                cmd = New Odbc.OdbcCommand(query, DBdata, DBdataTran)
                cmd.Parameters.AddWithValue("@p1", NewCodice)
                cmd.Parameters.AddWithValue("@p2", OldCodice)
                If cmd.ExecuteNonQuery() < 0 Then
                    Throw New Exception("er_RicodificaProdotto(velvoro_tm_imstvend)_OLD_" + OldCodice + "_NEW_" + NewCodice)
                End If
            End If
            ' This block matches on PRODOTTO while the three before it use CODICEPRODOTTO. Check
            ' the column name when copying a block to add a new table.
            If Utility.DoesTableExists(DBdata, DBdataTran, "velvoro_st_albrici") Then
                query = "UPDATE velvoro_st_albrici SET PRODOTTO=? WHERE PRODOTTO=?"
                cmd = New Odbc.OdbcCommand(query, DBdata, DBdataTran)
                cmd.Parameters.AddWithValue("@p1", NewCodice)
                cmd.Parameters.AddWithValue("@p2", OldCodice)
                If cmd.ExecuteNonQuery() < 0 Then
                    Throw New Exception("er_RicodificaProdotto(velvoro_st_albrici)_OLD_" + OldCodice + "_NEW_" + NewCodice)
                End If
            End If
            If Utility.DoesTableExists(DBdata, DBdataTran, "elos_site_headhp") Then
                query = "UPDATE elos_site_headhp SET PRODOTTO=? WHERE PRODOTTO=?"
                cmd = New Odbc.OdbcCommand(query, DBdata, DBdataTran)
                cmd.Parameters.AddWithValue("@p1", NewCodice)
                cmd.Parameters.AddWithValue("@p2", OldCodice)
                If cmd.ExecuteNonQuery() < 0 Then
                    Throw New Exception("er_RicodificaProdotto(elos_site_headhp)_OLD_" + OldCodice + "_NEW_" + NewCodice)
                End If
            End If
            ' This table can hold the code in four columns: PRODOTTO, PRESSA, STAMPO and MESCOLA.
            ' Each column gets its own UPDATE, so a row carrying the old code in more than one of
            ' them has each occurrence replaced.
            If Utility.DoesTableExists(DBdata, DBdataTran, "dt_ordprz_prstme") Then
                query = "UPDATE dt_ordprz_prstme SET PRODOTTO=? WHERE PRODOTTO=?"
                cmd = New Odbc.OdbcCommand(query, DBdata, DBdataTran)
                cmd.Parameters.AddWithValue("@p1", NewCodice)
                cmd.Parameters.AddWithValue("@p2", OldCodice)
                If cmd.ExecuteNonQuery() < 0 Then
                    Throw New Exception("er_RicodificaProdotto(dt_ordprz_prstme)_OLD_" + OldCodice + "_NEW_" + NewCodice)
                End If
                query = "UPDATE dt_ordprz_prstme SET PRESSA=? WHERE PRESSA=?"
                cmd = New Odbc.OdbcCommand(query, DBdata, DBdataTran)
                cmd.Parameters.AddWithValue("@p1", NewCodice)
                cmd.Parameters.AddWithValue("@p2", OldCodice)
                If cmd.ExecuteNonQuery() < 0 Then
                    Throw New Exception("er_RicodificaProdotto(dt_ordprz_prstme)_OLD_" + OldCodice + "_NEW_" + NewCodice)
                End If
                query = "UPDATE dt_ordprz_prstme SET STAMPO=? WHERE STAMPO=?"
                cmd = New Odbc.OdbcCommand(query, DBdata, DBdataTran)
                cmd.Parameters.AddWithValue("@p1", NewCodice)
                cmd.Parameters.AddWithValue("@p2", OldCodice)
                If cmd.ExecuteNonQuery() < 0 Then
                    Throw New Exception("er_RicodificaProdotto(dt_ordprz_prstme)_OLD_" + OldCodice + "_NEW_" + NewCodice)
                End If
                query = "UPDATE dt_ordprz_prstme SET MESCOLA=? WHERE MESCOLA=?"
                cmd = New Odbc.OdbcCommand(query, DBdata, DBdataTran)
                cmd.Parameters.AddWithValue("@p1", NewCodice)
                cmd.Parameters.AddWithValue("@p2", OldCodice)
                If cmd.ExecuteNonQuery() < 0 Then
                    Throw New Exception("er_RicodificaProdotto(dt_ordprz_prstme)_OLD_" + OldCodice + "_NEW_" + NewCodice)
                End If
            End If
            ' Same four columns, in the same order, as the block above.
            If Utility.DoesTableExists(DBdata, DBdataTran, "dt_stamppresmesc") Then
                query = "UPDATE dt_stamppresmesc SET PRODOTTO=? WHERE PRODOTTO=?"
                cmd = New Odbc.OdbcCommand(query, DBdata, DBdataTran)
                cmd.Parameters.AddWithValue("@p1", NewCodice)
                cmd.Parameters.AddWithValue("@p2", OldCodice)
                If cmd.ExecuteNonQuery() < 0 Then
                    Throw New Exception("er_RicodificaProdotto(dt_stamppresmesc)_OLD_" + OldCodice + "_NEW_" + NewCodice)
                End If
                query = "UPDATE dt_stamppresmesc SET PRESSA=? WHERE PRESSA=?"
                cmd = New Odbc.OdbcCommand(query, DBdata, DBdataTran)
                cmd.Parameters.AddWithValue("@p1", NewCodice)
                cmd.Parameters.AddWithValue("@p2", OldCodice)
                If cmd.ExecuteNonQuery() < 0 Then
                    Throw New Exception("er_RicodificaProdotto(dt_stamppresmesc)_OLD_" + OldCodice + "_NEW_" + NewCodice)
                End If
                query = "UPDATE dt_stamppresmesc SET STAMPO=? WHERE STAMPO=?"
                cmd = New Odbc.OdbcCommand(query, DBdata, DBdataTran)
                cmd.Parameters.AddWithValue("@p1", NewCodice)
                cmd.Parameters.AddWithValue("@p2", OldCodice)
                If cmd.ExecuteNonQuery() < 0 Then
                    Throw New Exception("er_RicodificaProdotto(dt_stamppresmesc)_OLD_" + OldCodice + "_NEW_" + NewCodice)
                End If
                query = "UPDATE dt_stamppresmesc SET MESCOLA=? WHERE MESCOLA=?"
                cmd = New Odbc.OdbcCommand(query, DBdata, DBdataTran)
                cmd.Parameters.AddWithValue("@p1", NewCodice)
                cmd.Parameters.AddWithValue("@p2", OldCodice)
                If cmd.ExecuteNonQuery() < 0 Then
                    Throw New Exception("er_RicodificaProdotto(dt_stamppresmesc)_OLD_" + OldCodice + "_NEW_" + NewCodice)
                End If
            End If
            If Utility.DoesTableExists(DBdata, DBdataTran, "galdanex_ordprz_rilottoc") Then
                query = "UPDATE galdanex_ordprz_rilottoc SET PRODOTTO=? WHERE PRODOTTO=?"
                cmd = New Odbc.OdbcCommand(query, DBdata, DBdataTran)
                cmd.Parameters.AddWithValue("@p1", NewCodice)
                cmd.Parameters.AddWithValue("@p2", OldCodice)
                If cmd.ExecuteNonQuery() < 0 Then
                    Throw New Exception("er_RicodificaProdotto(galdanex_ordprz_rilottoc)_OLD_" + OldCodice + "_NEW_" + NewCodice)
                End If
            End If
            ' This table is matched on CODICEPRODOTTO.
            If Utility.DoesTableExists(DBdata, DBdataTran, "an_prod_detsta") Then
                query = "UPDATE an_prod_detsta SET CODICEPRODOTTO=? WHERE CODICEPRODOTTO=?"
                cmd = New Odbc.OdbcCommand(query, DBdata, DBdataTran)
                cmd.Parameters.AddWithValue("@p1", NewCodice)
                cmd.Parameters.AddWithValue("@p2", OldCodice)
                If cmd.ExecuteNonQuery() < 0 Then
                    Throw New Exception("er_RicodificaProdotto(an_prod_detsta)_OLD_" + OldCodice + "_NEW_" + NewCodice)
                End If
            End If
            If Utility.DoesTableExists(DBdata, DBdataTran, "lomb_prod_pagg") Then
                query = "UPDATE lomb_prod_pagg SET CODICEPRODOTTO=? WHERE CODICEPRODOTTO=?"
                cmd = New Odbc.OdbcCommand(query, DBdata, DBdataTran)
                cmd.Parameters.AddWithValue("@p1", NewCodice)
                cmd.Parameters.AddWithValue("@p2", OldCodice)
                If cmd.ExecuteNonQuery() < 0 Then
                    Throw New Exception("er_RicodificaProdotto(lomb_prod_pagg)_OLD_" + OldCodice + "_NEW_" + NewCodice)
                End If
            End If
            ' This table is matched on PRODOTTO.
            If Utility.DoesTableExists(DBdata, DBdataTran, "lomb_ricemercter") Then
                query = "UPDATE lomb_ricemercter SET PRODOTTO=? WHERE PRODOTTO=?"
                cmd = New Odbc.OdbcCommand(query, DBdata, DBdataTran)
                cmd.Parameters.AddWithValue("@p1", NewCodice)
                cmd.Parameters.AddWithValue("@p2", OldCodice)
                If cmd.ExecuteNonQuery() < 0 Then
                    Throw New Exception("er_RicodificaProdotto(lomb_ricemercter)_OLD_" + OldCodice + "_NEW_" + NewCodice)
                End If
            End If
            If Utility.DoesTableExists(DBdata, DBdataTran, "lomb_st_reg1") Then
                query = "UPDATE lomb_st_reg1 SET PRODOTTO=? WHERE PRODOTTO=?"
                cmd = New Odbc.OdbcCommand(query, DBdata, DBdataTran)
                cmd.Parameters.AddWithValue("@p1", NewCodice)
                cmd.Parameters.AddWithValue("@p2", OldCodice)
                If cmd.ExecuteNonQuery() < 0 Then
                    Throw New Exception("er_RicodificaProdotto(lomb_st_reg1)_OLD_" + OldCodice + "_NEW_" + NewCodice)
                End If
            End If
            If Utility.DoesTableExists(DBdata, DBdataTran, "lt_st_prz") Then
                query = "UPDATE lt_st_prz SET PRODOTTO=? WHERE PRODOTTO=?"
                cmd = New Odbc.OdbcCommand(query, DBdata, DBdataTran)
                cmd.Parameters.AddWithValue("@p1", NewCodice)
                cmd.Parameters.AddWithValue("@p2", OldCodice)
                If cmd.ExecuteNonQuery() < 0 Then
                    Throw New Exception("er_RicodificaProdotto(lt_st_prz)_OLD_" + OldCodice + "_NEW_" + NewCodice)
                End If
            End If
            ' The two blocks starting here both match on CODICEPRODOTTO.
            If Utility.DoesTableExists(DBdata, DBdataTran, "torrator_importdata_corr") Then
                query = "UPDATE torrator_importdata_corr SET CODICEPRODOTTO=? WHERE CODICEPRODOTTO=?"
                cmd = New Odbc.OdbcCommand(query, DBdata, DBdataTran)
                cmd.Parameters.AddWithValue("@p1", NewCodice)
                cmd.Parameters.AddWithValue("@p2", OldCodice)
                If cmd.ExecuteNonQuery() < 0 Then
                    Throw New Exception("er_RicodificaProdotto(torrator_importdata_corr)_OLD_" + OldCodice + "_NEW_" + NewCodice)
                End If
            End If
            If Utility.DoesTableExists(DBdata, DBdataTran, "torrator_tm_importdata") Then
                query = "UPDATE torrator_tm_importdata SET CODICEPRODOTTO=? WHERE CODICEPRODOTTO=?"
                cmd = New Odbc.OdbcCommand(query, DBdata, DBdataTran)
                cmd.Parameters.AddWithValue("@p1", NewCodice)
                cmd.Parameters.AddWithValue("@p2", OldCodice)
                If cmd.ExecuteNonQuery() < 0 Then
                    Throw New Exception("er_RicodificaProdotto(torrator_tm_importdata)_OLD_" + OldCodice + "_NEW_" + NewCodice)
                End If
            End If
            If Utility.DoesTableExists(DBdata, DBdataTran, "omnia_website_escprod") Then
                query = "UPDATE omnia_website_escprod SET CODICEPRODOTTO=? WHERE CODICEPRODOTTO=?"
                cmd = New Odbc.OdbcCommand(query, DBdata, DBdataTran)
                cmd.Parameters.AddWithValue("@p1", NewCodice)
                cmd.Parameters.AddWithValue("@p2", OldCodice)
                If cmd.ExecuteNonQuery() < 0 Then
                    Throw New Exception("er_RicodificaProdotto(omnia_website_escprod)_OLD_" + OldCodice + "_NEW_" + NewCodice)
                End If
            End If

            ' The next two blocks match on PRODOTTO; the two after them switch to CODICEPRODOTTO.
            If Utility.DoesTableExists(DBdata, DBdataTran, "cyvinor_tm_comm_remaga") Then
                query = "UPDATE cyvinor_tm_comm_remaga SET PRODOTTO=? WHERE PRODOTTO=?"
                cmd = New Odbc.OdbcCommand(query, DBdata, DBdataTran)
                cmd.Parameters.AddWithValue("@p1", NewCodice)
                cmd.Parameters.AddWithValue("@p2", OldCodice)
                If cmd.ExecuteNonQuery() < 0 Then
                    Throw New Exception("er_RicodificaProdotto(cyvinor_tm_comm_remaga)_OLD_" + OldCodice + "_NEW_" + NewCodice)
                End If
            End If
            If Utility.DoesTableExists(DBdata, DBdataTran, "cyvinor_tm_comm_report") Then
                query = "UPDATE cyvinor_tm_comm_report SET PRODOTTO=? WHERE PRODOTTO=?"
                cmd = New Odbc.OdbcCommand(query, DBdata, DBdataTran)
                cmd.Parameters.AddWithValue("@p1", NewCodice)
                cmd.Parameters.AddWithValue("@p2", OldCodice)
                If cmd.ExecuteNonQuery() < 0 Then
                    Throw New Exception("er_RicodificaProdotto(cyvinor_tm_comm_report)_OLD_" + OldCodice + "_NEW_" + NewCodice)
                End If
            End If
            If Utility.DoesTableExists(DBdata, DBdataTran, "cyvinor_tm_ordsleg") Then
                query = "UPDATE cyvinor_tm_ordsleg SET CODICEPRODOTTO=? WHERE CODICEPRODOTTO=?"
                cmd = New Odbc.OdbcCommand(query, DBdata, DBdataTran)
                cmd.Parameters.AddWithValue("@p1", NewCodice)
                cmd.Parameters.AddWithValue("@p2", OldCodice)
                If cmd.ExecuteNonQuery() < 0 Then
                    Throw New Exception("er_RicodificaProdotto(cyvinor_tm_ordsleg)_OLD_" + OldCodice + "_NEW_" + NewCodice)
                End If
            End If
            If Utility.DoesTableExists(DBdata, DBdataTran, "cyvinor_tm_ridcocdspde") Then
                query = "UPDATE cyvinor_tm_ridcocdspde SET CODICEPRODOTTO=? WHERE CODICEPRODOTTO=?"
                cmd = New Odbc.OdbcCommand(query, DBdata, DBdataTran)
                cmd.Parameters.AddWithValue("@p1", NewCodice)
                cmd.Parameters.AddWithValue("@p2", OldCodice)
                If cmd.ExecuteNonQuery() < 0 Then
                    Throw New Exception("er_RicodificaProdotto(cyvinor_tm_ridcocdspde)_OLD_" + OldCodice + "_NEW_" + NewCodice)
                End If
            End If
            If Utility.DoesTableExists(DBdata, DBdataTran, "cyvinor_tm_ridcost") Then
                query = "UPDATE cyvinor_tm_ridcost SET CODICEPRODOTTO=? WHERE CODICEPRODOTTO=?"
                cmd = New Odbc.OdbcCommand(query, DBdata, DBdataTran)
                cmd.Parameters.AddWithValue("@p1", NewCodice)
                cmd.Parameters.AddWithValue("@p2", OldCodice)
                If cmd.ExecuteNonQuery() < 0 Then
                    Throw New Exception("er_RicodificaProdotto(cyvinor_tm_ridcost)_OLD_" + OldCodice + "_NEW_" + NewCodice)
                End If
            End If
            If Utility.DoesTableExists(DBdata, DBdataTran, "cyvinor_prod_impplm") Then
                ' The code columns are set the same way as in the master update on an_prod: CODICE
                ' and CODICEPARTE1 get the new code and parts 2 to 4 are cleared. Unlike an_prod,
                ' no audit columns are set and zero changed rows is accepted. The parameter order
                ' is new, new, old.
                query = "UPDATE cyvinor_prod_impplm SET CODICE=?, CODICEPARTE1=?, CODICEPARTE2='', CODICEPARTE3='', CODICEPARTE4='' WHERE CODICE=?"
                cmd = New Odbc.OdbcCommand(query, DBdata, DBdataTran)
                cmd.Parameters.AddWithValue("@p1", NewCodice)
                cmd.Parameters.AddWithValue("@p2", NewCodice)
                cmd.Parameters.AddWithValue("@p3", OldCodice)
                If cmd.ExecuteNonQuery() < 0 Then
                    Throw New Exception("er_RicodificaProdotto(cyvinor_prod_impplm)_OLD_" + OldCodice + "_NEW_" + NewCodice)
                End If
            End If

            'aggiorno lo storico
            operationResult = InserisciStoricoProdotto(DBdata, DBdataTran, CInt(Date.Now.ToString("yyyyMMdd")), OldCodice, NewCodice, NewCodice)
            ' The history record is dated with today's local date as an eight-digit yyyyMMdd
            ' integer and stores the old code followed by the new code twice. A result of zero or
            ' less counts as failure, so the method reports False even though the updates above
            ' are already pending in the transaction.
            If operationResult <= 0 Then
                Throw New Exception("er_InserisciStoricoProdotto_" + OldCodice + "_" + NewCodice)
            End If

            ' Reached only after every update and the history insert have succeeded. The
            ' transaction is still open and uncommitted at this point.
            Return True
        Catch ex As Exception
            ' Every exception thrown above ends up here with the current user, including the
            ' messages that name the table and both codes.
            Utility.LogRecord(ex, Login.Utente)

            ' False tells the caller to undo the work. Updates that ran before the failure are
            ' still pending in DBdataTran, since nothing here rolls them back.
            Return False
        End Try
    End Function
#End Region

End Class
