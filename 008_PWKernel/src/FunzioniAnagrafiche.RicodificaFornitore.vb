' Renames a supplier code across the database, and reads or writes the intermediary record kept
' for each company. RicodificaFornitore runs a fixed series of UPDATE statements on a connection
' and transaction supplied by the caller, one per table and supplier column. When a warehouse has
' the same code as the supplier, it then runs a second series that renames that warehouse wherever
' it is referenced. The intermediary functions come as overloads that either open their own
' connection from Login.DBString or use one the caller passes: recuperaIntermediario queries
' an_aziende_interm and builds its result through RiempiStrutturaIntermediario, and
' InserisciIntermediario wraps its work in a transaction that it commits or rolls back itself.
' Each public function catches its own exceptions, logs them with Utility.LogRecord against
' Login.Utente, and returns False or Nothing instead of throwing.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniAnagrafiche

    ''' <summary>
    ''' Renames supplier code OldCodice to NewCodice in every listed table and column. Every command
    ''' uses the caller's connection and transaction, so all the UPDATEs are committed or rolled
    ''' back together by the caller; this method does neither. It returns True once every statement
    ''' has run, and False after logging when any step throws. A supplier that appears in no table
    ''' still returns True, because an UPDATE that matches zero rows is accepted.
    ''' </summary>
    Public Function RicodificaFornitore(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, OldCodice As String, NewCodice As String) As Boolean
        Try
            ' The parameter is passed by value, so only the local copy of NewCodice is replaced by
            ' the validated value, and that value is what every UPDATE below writes. OldCodice is
            ' matched exactly as passed.
            NewCodice = Utility.ValidateString(NewCodice, TelnoVan.TelnoVan.MatchType.Codice)
            Dim sql As String = ""
            ' Comando is rebuilt and reassigned for every statement, so each command carries only
            ' its own parameters.
            Dim Comando As OdbcCommand = Nothing

            ' TabellaDaScorrere is reused in each block as a comma-separated list of table names;
            ' the column to change is fixed per block in the SQL text.
            Dim TabellaDaScorrere As String = ""
            'an_enti_pfin			"CODFORNCORR"
            TabellaDaScorrere = "an_enti_pfin"
            ' Split turns the list into an array even when it holds a single name, so one-table
            ' blocks like this one share the loop shape of the longer lists;
            ' "an_prod,cyvinor_an_prod_impplm" further down, for example, gives two passes.
            Dim ArrayTabelle() As String = TabellaDaScorrere.Split(",")
            For Each Tabella As String In ArrayTabelle
                ' A table is updated only when Utility.DoesTableExists returns True for it; for
                ' any table where it returns False, no statement is sent.
                If Utility.DoesTableExists(DBdata, DBdataTran, Tabella, False) Then
                    ' Table and column names are concatenated from the literals in this method;
                    ' only the two code values travel as "?" parameters.
                    sql = "UPDATE " & Tabella & " SET CODFORNCORR=? WHERE CODFORNCORR=?"
                    Comando = New OdbcCommand(sql, DBdata, DBdataTran)
                    ' ODBC binds "?" markers by position, not by the names given to AddWithValue,
                    ' so NewCodice must be added first for SET and OldCodice second for WHERE;
                    ' swapping these two lines would rename in the opposite direction.
                    ' Concatenating with "" turns a Nothing code into an empty string. Example:
                    ' OldCodice "F001" and NewCodice "F002" give SET CODFORNCORR='F002' WHERE
                    ' CODFORNCORR='F001'.
                    Comando.Parameters.AddWithValue("NewCodice", NewCodice & "")
                    Comando.Parameters.AddWithValue("OldCodice", OldCodice & "")
                    ' ExecuteNonQuery returns the number of rows changed, so 0 (no row referenced
                    ' the old code) passes. Only a negative result raises, and the message, with
                    ' table and both codes, reaches the log through the Catch at the end.
                    If Comando.ExecuteNonQuery() < 0 Then Throw New Exception("er_RicodificaFornitore_(" & Tabella & ")_OLD_" & OldCodice & "_NEW_" & NewCodice)
                End If
            Next
            'article						"FORNITORESUGGERITO"
            TabellaDaScorrere = "an_prod,cyvinor_an_prod_impplm"
            ' FORNITORESUGGERITO is renamed in both tables of this list, with one UPDATE per
            ' table.
            Dim ArrayTabelle4() As String = TabellaDaScorrere.Split(",")
            For Each Tabella As String In ArrayTabelle4
                If Utility.DoesTableExists(DBdata, DBdataTran, Tabella, False) Then
                    sql = "UPDATE " & Tabella & " SET FORNITORESUGGERITO=? WHERE FORNITORESUGGERITO=?"
                    Comando = New OdbcCommand(sql, DBdata, DBdataTran)
                    Comando.Parameters.AddWithValue("NewCodice", NewCodice & "")
                    Comando.Parameters.AddWithValue("OldCodice", OldCodice & "")
                    If Comando.ExecuteNonQuery() < 0 Then Throw New Exception("er_RicodificaFornitore_" & Tabella & ")_OLD_" & OldCodice & "_NEW_" & NewCodice)
                End If
            Next
            'an_prod_app, article					"FORN"
            'dt_commes_detail, article STD			"CODICEFORNITORE"
            'dt_commes_rows, article STD			"CODICEFORNITORE"
            'dt_ddtfor_blkt,externalDDT				"CODICEFORNITORE"
            'dt_ddtfor_head,externalDDT				"CODICEFORNITORE"
            'dt_ddtfor_imptxt, article				"CODICEFORNITORE"
            'dt_ddtfor_rows, article STD			"CODICEFORNITORE"
            'dt_ddtfor_tran, article STD			"CODICEFORNITORE"
            'dt_fatfor_blkt,externalInvoice		"CODICEFORNITORE"
            'dt_ordacq_blkt -> dt_ordacq_head		"CODICEFORNITORE"
            'dt_ordacq_head,purchaseOrder			"CODICEFORNITORE"
            'dt_ordacq_rows,external PO rows		"CODICEFORNITORE"
            'dt_ordacq_tran,ext PO tranches		"CODICEFORNITORE"
            'dt_ordacq_voci,ext PO tranches		"CODICEFORNITORE"
            'dt_ordter_blkt, dt_ordter_head		"CODICEFORNITORE"
            'dt_ordter_head "CODICEFORNITORE"
            'dt_ordter_rows, article STD			"CODICEFORNITORE"
            'dt_ordter_tran, article internal or external tranches		"CODICEFORNITORE"
            'dt_ordter_voci, article internal  tranches					"CODICEFORNITORE"
            'tm_prod_impcsv
            TabellaDaScorrere = "an_prod_app,dt_commes_detail,dt_commes_rows,dt_ddtfor_blkt,dt_ddtfor_head,dt_ddtfor_imptxt,dt_ddtfor_rows,dt_ddtfor_tran,dt_fatfor_blkt,dt_ordacq_blkt,dt_ordacq_head,dt_ordacq_rows,"
            TabellaDaScorrere &= "dt_ordacq_tran,dt_ordacq_voci,dt_ordter_blkt,dt_ordter_head,dt_ordter_rows,dt_ordter_tran,dt_ordter_voci,tm_prod_impcsv"
            ' Each UPDATE in this method sets a single column, so a table named in several blocks
            ' is visited once per column. For example, dt_ddtfor_head changes CODICEFORNITORE
            ' here, CODICEFORNITORETRIANGOLAZIONE later, and MAGAZZINODESTINAZIONE and
            ' MAGAZZINOORIGINE when a warehouse shares the code.
            Dim ArrayTabelle5() As String = TabellaDaScorrere.Split(",")
            For Each Tabella As String In ArrayTabelle5
                If Utility.DoesTableExists(DBdata, DBdataTran, Tabella, False) Then
                    sql = "UPDATE " & Tabella & " SET CODICEFORNITORE=? WHERE CODICEFORNITORE=?"
                    Comando = New OdbcCommand(sql, DBdata, DBdataTran)
                    Comando.Parameters.AddWithValue("NewCodice", NewCodice & "")
                    Comando.Parameters.AddWithValue("OldCodice", OldCodice & "")
                    If Comando.ExecuteNonQuery() < 0 Then Throw New Exception("er_RicodificaFornitore_" & Tabella & ")_OLD_" & OldCodice & "_NEW_" & NewCodice)
                End If
            Next
            'dt_attr_coman,bom				"FORNITORE"
            'dt_cespiti_prat_att, asset		"FORNITORE"
            'dt_ditav,DITARIL/catalog		"FORNITORE"
            'dt_invent_rows,Inventory rows	"FORNITORE"
            'dt_invent_rows_tm,Inventory rows	"FORNITORE"
            'dt_invent_scon,Inventory rows	"FORNITORE"
            'dt_invent_scubi,Inventory rows	"FORNITORE"
            'dt_stamppresmesc, Print of estimates	"FORNITORE"
            'st_appr,prod approved standard costs"FORNITORE"
            'st_sitgiadt_rows, chiusure giacenza	"FORNITORE"
            'st_sitgiadt_ubi, chiusure giacenza	"FORNITORE"
            'dt_budget_spese
            TabellaDaScorrere = "an_prod_cesp_cost,an_prod_cesp_ord,an_prz_linee,dt_attr_coman,dt_cespiti_prat_att,dt_ditav,dt_invent_rows,dt_invent_rows_tm,dt_invent_scon,dt_invent_scubi,"
            TabellaDaScorrere &= "dt_stamppresmesc,st_appr,st_sitgiadt_rows,st_sitgiadt_ubi,dt_budget_spese"
            ' The string drives this loop, not the comment list above it; the string also names
            ' an_prod_cesp_cost, an_prod_cesp_ord and an_prz_linee. The inventory tables here have
            ' FORNITORE changed now and CODICEMAGAZZINO inside the warehouse block.
            Dim ArrayTabelle10() As String = TabellaDaScorrere.Split(",")
            For Each Tabella As String In ArrayTabelle10
                If Utility.DoesTableExists(DBdata, DBdataTran, Tabella, False) Then
                    sql = "UPDATE " & Tabella & " SET FORNITORE=? WHERE FORNITORE=?"
                    Comando = New OdbcCommand(sql, DBdata, DBdataTran)
                    Comando.Parameters.AddWithValue("NewCodice", NewCodice & "")
                    Comando.Parameters.AddWithValue("OldCodice", OldCodice & "")
                    If Comando.ExecuteNonQuery() < 0 Then Throw New Exception("er_RicodificaFornitore_" & Tabella & ")_OLD_" & OldCodice & "_NEW_" & NewCodice)
                End If
            Next

            'dt_scad					"INTESTATARIO"
            TabellaDaScorrere = "dt_scad"
            ' Here, and in the ELEMENTO, ELEMENTOASSOCIATO, CODICEELEMENTO and CODELEMENTO blocks,
            ' the WHERE tests only the code column. Every row holding OldCodice in that column is
            ' therefore renamed, with no check on what kind of party the row refers to.
            Dim ArrayTabelle6() As String = TabellaDaScorrere.Split(",")
            For Each Tabella As String In ArrayTabelle6
                If Utility.DoesTableExists(DBdata, DBdataTran, Tabella, False) Then
                    sql = "UPDATE " & Tabella & " SET INTESTATARIO=? WHERE INTESTATARIO=?"
                    Comando = New OdbcCommand(sql, DBdata, DBdataTran)
                    Comando.Parameters.AddWithValue("NewCodice", NewCodice & "")
                    Comando.Parameters.AddWithValue("OldCodice", OldCodice & "")
                    If Comando.ExecuteNonQuery() < 0 Then Throw New Exception("er_RicodificaFornitore_" & Tabella & ")_OLD_" & OldCodice & "_NEW_" & NewCodice)
                End If
            Next

            'garrorel_ddtfor_btsis_head, external document BTS		"cod_for"
            TabellaDaScorrere = "garrorel_ddtfor_btsis_head"
            Dim ArrayTabelle7() As String = TabellaDaScorrere.Split(",")
            For Each Tabella As String In ArrayTabelle7
                If Utility.DoesTableExists(DBdata, DBdataTran, Tabella, False) Then
                    sql = "UPDATE " & Tabella & " SET cod_for=? WHERE cod_for=?"
                    Comando = New OdbcCommand(sql, DBdata, DBdataTran)
                    Comando.Parameters.AddWithValue("NewCodice", NewCodice & "")
                    Comando.Parameters.AddWithValue("OldCodice", OldCodice & "")
                    If Comando.ExecuteNonQuery() < 0 Then Throw New Exception("er_RicodificaFornitore_" & Tabella & ")_OLD_" & OldCodice & "_NEW_" & NewCodice)
                End If
            Next

            'dt_ddtfor_head, external ddt				"CODICEFORNITORETRIANGOLAZIONE"
            TabellaDaScorrere = "dt_ddtfor_head"
            ' dt_ddtfor_head is opened again here for a second supplier column, after its
            ' CODICEFORNITORE pass above.
            Dim ArrayTabelle8() As String = TabellaDaScorrere.Split(",")
            For Each Tabella As String In ArrayTabelle8
                If Utility.DoesTableExists(DBdata, DBdataTran, Tabella, False) Then
                    sql = "UPDATE " & Tabella & " SET CODICEFORNITORETRIANGOLAZIONE=? WHERE CODICEFORNITORETRIANGOLAZIONE=?"
                    Comando = New OdbcCommand(sql, DBdata, DBdataTran)
                    Comando.Parameters.AddWithValue("NewCodice", NewCodice & "")
                    Comando.Parameters.AddWithValue("OldCodice", OldCodice & "")
                    If Comando.ExecuteNonQuery() < 0 Then Throw New Exception("er_RicodificaFornitore_" & Tabella & ")_OLD_" & OldCodice & "_NEW_" & NewCodice)
                End If
            Next

            'an_modpag_grpele, Invoice groups	"ELEMENTO"
            'an_prod_lcate, cat				"ELEMENTO"
            'an_provv_userele					"ELEMENTO"
            'dt_entilist_calc, pricelist		"ELEMENTO"
            'dt_label, labels					"ELEMENTO"
            'dt_label_sos, labels standard		"ELEMENTO"
            'dt_lotti_rapnc,into QC head		"ELEMENTO"
            'dt_prospe							"ELEMENTO"
            'dt_provvi, commesssions			"ELEMENTO"
            'dt_provvi_liq, commesssions		"ELEMENTO"
            'dt_reclami, qc						"ELEMENTO"
            'dt_royalt, royalties				"ELEMENTO"
            'dt_royalt_mat,royalties standard	"ELEMENTO"
            TabellaDaScorrere = "an_modpag_grpele,an_prod_lcate,an_provv_userele,dt_entilist_calc,dt_label,dt_label_sos,dt_lotti_rapnc,dt_prospe,dt_provvi,dt_provvi_liq,dt_reclami,dt_royalt,dt_royalt_mat,dt_reclami"
            ' dt_reclami occurs twice in this list. The second pass finds no row still holding
            ' OldCodice, changes zero rows, and is accepted.
            Dim ArrayTabelle11() As String = TabellaDaScorrere.Split(",")
            For Each Tabella As String In ArrayTabelle11
                If Utility.DoesTableExists(DBdata, DBdataTran, Tabella, False) Then
                    sql = "UPDATE " & Tabella & " SET ELEMENTO=? WHERE ELEMENTO=?"
                    Comando = New OdbcCommand(sql, DBdata, DBdataTran)
                    Comando.Parameters.AddWithValue("NewCodice", NewCodice & "")
                    Comando.Parameters.AddWithValue("OldCodice", OldCodice & "")
                    If Comando.ExecuteNonQuery() < 0 Then Throw New Exception("er_RicodificaFornitore_" & Tabella & ")_OLD_" & OldCodice & "_NEW_" & NewCodice)
                End If
            Next

            'an_tipidoc_regspool, Goods receipt po line spool	"ELEMENTOASSOCIATO"
            TabellaDaScorrere = "an_tipidoc_regspool"
            Dim ArrayTabelle12() As String = TabellaDaScorrere.Split(",")
            For Each Tabella As String In ArrayTabelle12
                If Utility.DoesTableExists(DBdata, DBdataTran, Tabella, False) Then
                    sql = "UPDATE " & Tabella & " SET ELEMENTOASSOCIATO=? WHERE ELEMENTOASSOCIATO=?"
                    Comando = New OdbcCommand(sql, DBdata, DBdataTran)
                    Comando.Parameters.AddWithValue("NewCodice", NewCodice & "")
                    Comando.Parameters.AddWithValue("OldCodice", OldCodice & "")
                    If Comando.ExecuteNonQuery() < 0 Then Throw New Exception("er_RicodificaFornitore_" & Tabella & ")_OLD_" & OldCodice & "_NEW_" & NewCodice)
                End If
            Next

            'cloud_coupon_aut,cloud, coupon authorizations	"CODICEELEMENTO"
            'dt_commes											"CODICEELEMENTO"
            'dt_commes_costi, customer orders costs 			"CODICEELEMENTO"
            'dt_coupon 											"CODICEELEMENTO"
            'dt_ddttra_blkt, Transfer requisition tranches  	"CODICEELEMENTO"	
            'dt_ddtra_head										"CODICEELEMENTO"	
            'dt_ddtra_rows										"CODICEELEMENTO"	
            'dt_ddtra_tran										"CODICEELEMENTO"	
            'dt_fatfor_racc										"CODICEELEMENTO"	
            'dt_fatfor_rsva										"CODICEELEMENTO"	
            'dt_fatfor_rsvano, external invoice			    	"CODICEELEMENTO"	
            'dt_fatfor_rsvtr, invoice VAT header			     "CODICEELEMENTO"	
            'dt_fatfor_rsvtrno, external invoice VAT header    "CODICEELEMENTO"	
            'dt_fatfor_tran										"CODICEELEMENTO"	
            'dt_reclami_comp,qc compl"CODICEELEMENTO"		
            'dt_maga_mov, materials mov			"CODICEELEMENTO"		
            'dt_maga_movs, serial particulars	"CODICEELEMENTO"			
            'dt_rich, Request/Offers			  	"CODICEELEMENTO"			
            'dt_ticket							"CODICEELEMENTO"			
            'an_prod_ref, cust chain			"CODICEELEMENTO"			
            'article price for vendor "CODICEELEMENTO"
            'dt_invent_head "CODICEELEMENTO"
            TabellaDaScorrere = "cloud_coupon_aut,dt_commes,dt_commes_costi,dt_coupon ,dt_ddttra_blkt,dt_ddtra_head,dt_ddtra_rows,dt_ddtra_tran,dt_fatfor_head,dt_fatfor_racc,dt_fatfor_ractr,dt_fatfor_rows,dt_fatfor_rsva,"
            TabellaDaScorrere &= "dt_fatfor_rsvano,dt_fatfor_rsvs,dt_fatfor_rsvtr,dt_fatfor_rsvtrno,dt_fatfor_tran ,dt_listin_head,dt_lotti_head,dt_maga_mov,dt_maga_movs,dt_reclami_comp, dt_rich, dt_ticket, lomb_opz_cpzxrep,an_prod_ref"
            ' Split does not trim, so entries written with spaces, such as "dt_coupon ", "
            ' dt_rich" and " dt_ticket", reach DoesTableExists and the SQL text with those spaces.
            ' This list also holds tables that the comment above does not name, such as
            ' dt_fatfor_head, dt_fatfor_rows, dt_listin_head and dt_lotti_head.
            Dim ArrayTabelle9() As String = TabellaDaScorrere.Split(",")
            For Each Tabella As String In ArrayTabelle9
                If Utility.DoesTableExists(DBdata, DBdataTran, Tabella, False) Then
                    sql = "UPDATE " & Tabella & " SET CODICEELEMENTO=? WHERE CODICEELEMENTO=?"
                    Comando = New OdbcCommand(sql, DBdata, DBdataTran)
                    Comando.Parameters.AddWithValue("NewCodice", NewCodice & "")
                    Comando.Parameters.AddWithValue("OldCodice", OldCodice & "")
                    If Comando.ExecuteNonQuery() < 0 Then Throw New Exception("er_RicodificaFornitore_" & Tabella & ")_OLD_" & OldCodice & "_NEW_" & NewCodice)
                End If
            Next

            'dt_reclami_segn"CODELEMENTO"		
            TabellaDaScorrere = "dt_reclami_segn"
            ' CODELEMENTO is the last supplier column renamed; everything after this block
            ' concerns a warehouse that shares the supplier's code.
            Dim ArrayTabelle13() As String = TabellaDaScorrere.Split(",")
            For Each Tabella As String In ArrayTabelle13
                If Utility.DoesTableExists(DBdata, DBdataTran, Tabella, False) Then
                    sql = "UPDATE " & Tabella & " SET CODELEMENTO=? WHERE CODELEMENTO=?"
                    Comando = New OdbcCommand(sql, DBdata, DBdataTran)
                    Comando.Parameters.AddWithValue("NewCodice", NewCodice & "")
                    Comando.Parameters.AddWithValue("OldCodice", OldCodice & "")
                    If Comando.ExecuteNonQuery() < 0 Then Throw New Exception("er_RicodificaFornitore_" & Tabella & ")_OLD_" & OldCodice & "_NEW_" & NewCodice)
                End If
            Next

            'an_magazzini, warehouse when site					
            sql = "SELECT CODICE FROM an_magazzini WHERE CODICEELEMENTOASSOCIATO=? AND TIPOELEMENTOASSOCIATO='FORNITORE' AND CODICE=?"
            ' ExecuteScalar returns the first column of the first matching row, or Nothing when no
            ' row matches. The & "" in the test turns Nothing into "", so when nothing matches the
            ' whole warehouse block is skipped. Both "?" markers take OldCodice: one for the
            ' supplier link and one for the warehouse code.
            Comando = New OdbcCommand(sql, DBdata, DBdataTran)
            Comando.Parameters.AddWithValue("OldCodice", OldCodice & "")
            Comando.Parameters.AddWithValue("OldCodiceMagazzino", OldCodice & "")
            ' The warehouse block runs only when an_magazzini has a row linked to OldCodice as a
            ' supplier and coded OldCodice as well. The CODICE read here is only tested for being
            ' non-empty. Every update below matches on OldCodice itself, so the block applies only
            ' when the linked warehouse has the same code as its supplier. Example: supplier F001 linked to warehouse
            ' F001, renamed to F002, ends with both the supplier and the warehouse coded F002.
            If (Comando.ExecuteScalar & "").Trim <> "" Then

                'an_coq_azco                    	"MAGAZZINODESTINAZIONE"
                'an_prz_actscarti scrap predefined	"MAGAZZINODESTINAZIONE"
                'dt_ddtfor_head, external ddt   	"MAGAZZINODESTINAZIONE"
                'dt_ddtfor_rows, external ddt   	"MAGAZZINODESTINAZIONE"
                'dt_ddtfor_tran, external ddt 	 	"MAGAZZINODESTINAZIONE"
                'dt_ddttra_blkt 	"MAGAZZINODESTINAZIONE"
                'dt_ddttra_head	"MAGAZZINODESTINAZIONE" 
                'dt_ddttra_rows	"MAGAZZINODESTINAZIONE" 
                'dt_ddttra_tran	"MAGAZZINODESTINAZIONE" 
                'dt_lotti_co, dt_lotti_labs		"MAGAZZINODESTINAZIONE"
                'dt_maga_list   "MAGAZZINODESTINAZIONE"
                'dt_maga_list_prel"MAGAZZINODESTINAZIONE"
                'dt_maga_list_rows"MAGAZZINODESTINAZIONE"
                TabellaDaScorrere = "an_coq_azco,an_prz_actscarti,dt_ddtfor_head,dt_ddtfor_rows,dt_ddtfor_tran,dt_ddttra_blkt,dt_ddttra_head,dt_ddttra_rows,dt_ddttra_tran,dt_lotti_co,dt_maga_list,dt_maga_list_prel,dt_maga_list_rows  "
                ' Inside this block OldCodice and NewCodice act as warehouse codes, and each loop
                ' renames one warehouse column in its listed tables. Their error messages use the
                ' er_RicodificaMagazzino prefix, so the log separates this phase from the supplier
                ' columns.
                Dim ArrayTabelle17() As String = TabellaDaScorrere.Split(",")
                For Each Tabella As String In ArrayTabelle17
                    If Utility.DoesTableExists(DBdata, DBdataTran, Tabella, False) Then
                        sql = "UPDATE " & Tabella & " SET MAGAZZINODESTINAZIONE=? WHERE MAGAZZINODESTINAZIONE=?"
                        Comando = New OdbcCommand(sql, DBdata, DBdataTran)
                        Comando.Parameters.AddWithValue("NewCodice", NewCodice & "")
                        Comando.Parameters.AddWithValue("OldCodice", OldCodice & "")
                        If Comando.ExecuteNonQuery() < 0 Then Throw New Exception("er_RicodificaMagazzino_" & Tabella & ")_OLD_" & OldCodice & "_NEW_" & NewCodice)
                    End If
                Next


                'an_prz_fasi, work cycles/works	"MAGAZZINOPRELIEVO"
                'dt_ordprz_fasi, prod works    	"MAGAZZINOPRELIEVO"
                'dt_prz_cicli                  	"MAGAZZINOPRELIEVO"
                TabellaDaScorrere = "an_prz_fasi,dt_ordprz_fasi,dt_prz_cicli"
                ' MAGAZZINOPRELIEVO here, and MAGAZZINOVERSAMENTO further down, are renamed in the
                ' same three tables by separate statements.
                Dim ArrayTabelle24() As String = TabellaDaScorrere.Split(",")
                For Each Tabella As String In ArrayTabelle24
                    If Utility.DoesTableExists(DBdata, DBdataTran, Tabella, False) Then
                        sql = "UPDATE " & Tabella & " SET MAGAZZINOPRELIEVO=? WHERE MAGAZZINOPRELIEVO=?"
                        Comando = New OdbcCommand(sql, DBdata, DBdataTran)
                        Comando.Parameters.AddWithValue("NewCodice", NewCodice & "")
                        Comando.Parameters.AddWithValue("OldCodice", OldCodice & "")
                        If Comando.ExecuteNonQuery() < 0 Then Throw New Exception("er_RicodificaMagazzino_" & Tabella & ")_OLD_" & OldCodice & "_NEW_" & NewCodice)
                    End If
                Next

                'an_prz_impianti"CODMAGA"
                TabellaDaScorrere = "an_prz_impianti"
                ' Within this method, an_prz_impianti is the only table whose warehouse column is
                ' CODMAGA.
                Dim ArrayTabelle18() As String = TabellaDaScorrere.Split(",")
                For Each Tabella As String In ArrayTabelle18
                    If Utility.DoesTableExists(DBdata, DBdataTran, Tabella, False) Then
                        sql = "UPDATE " & Tabella & " SET CODMAGA=? WHERE CODMAGA=?"
                        Comando = New OdbcCommand(sql, DBdata, DBdataTran)
                        Comando.Parameters.AddWithValue("NewCodice", NewCodice & "")
                        Comando.Parameters.AddWithValue("OldCodice", OldCodice & "")
                        If Comando.ExecuteNonQuery() < 0 Then Throw New Exception("er_RicodificaMagazzino_" & Tabella & ")_OLD_" & OldCodice & "_NEW_" & NewCodice)
                    End If
                Next

                'an_prod_scmag,departments by article	 "MAGAZZINO"
                'dt_listin_head,list cur			 "MAGAZZINO"
                'dt_lotti_giac,lots			     "MAGAZZINO"
                'dt_lotti_prel,lots		    		 "MAGAZZINO"
                'dt_maga_gia,article inventory   	 "MAGAZZINO"
                'dt_maga_mov,materials mov		     "MAGAZZINO"
                'dt_maga_movs,serial particulars with links"MAGAZZINO"
                'dt_maga_sco,posting table 			"MAGAZZINO"
                'dt_maga_sco_das,board   	 			"MAGAZZINO"
                'dt_maga_sco_sco,posting table			"MAGAZZINO"
                'dt_maga_ubi_gia,article inventory with location    "MAGAZZINO"
                'dt_maga_ubi_mov,materials mov draw case location   "MAGAZZINO"
                'dt_mrp_fabapp, mrp flags   	 		"MAGAZZINO"
                'dt_ordacq_head                     "MAGAZZINO"
                'dt_ordprz_imb,work order mats   	 	"MAGAZZINO"
                'dt_ordter_head                        "MAGAZZINO"
                'dt_ordter_rows_dis saldaccio petty    "MAGAZZINO"
                'dt_ordter_tran internal/external moves"MAGAZZINO"
                'st_consumi, product materials consumption "MAGAZZINO"

                TabellaDaScorrere = "an_prod_scmag,dt_listin_head,dt_lotti_giac,dt_lotti_prel,dt_maga_gia,dt_maga_mov,dt_maga_movs,dt_maga_sco,dt_maga_sco_das,dt_maga_sco_sco,dt_maga_ubi_gia,dt_maga_ubi_mov,dt_mrp_fabapp,"
                TabellaDaScorrere &= "dt_ordacq_head,dt_ordacq_rows,dt_ordacq_tran,dt_ordprz,dt_ordprz_dis,dt_ordprz_imb,dt_ordter_head,dt_ordter_rows,dt_ordter_rows_dis,dt_ordter_tran,"
                ' The list is built in three appends, the last one continued onto the next line.
                ' Names in this part are separated by ", ", so after Split each keeps a leading
                ' space.
                TabellaDaScorrere &= "bway_costmargini, bway_st_profven, garrorel_st_margini, garrorel_tm_st_margini, dt_calcconsumi, st_appr, st_consumi, st_costforz, st_coststprod, st_costunit, st_costunit_app, st_maga, " &
                    "st_vend, tm_ordacq_rows"
                ' Several tables here were already changed in the supplier phase through another
                ' column, for example dt_maga_mov through CODICEELEMENTO and st_appr through
                ' FORNITORE. Rows are matched on MAGAZZINO alone, so a row whose MAGAZZINO equals
                ' OldCodice is renamed whatever its supplier column holds.
                Dim ArrayTabelle14() As String = TabellaDaScorrere.Split(",")
                For Each Tabella As String In ArrayTabelle14
                    If Utility.DoesTableExists(DBdata, DBdataTran, Tabella, False) Then
                        sql = "UPDATE " & Tabella & " SET MAGAZZINO=? WHERE MAGAZZINO=?"
                        Comando = New OdbcCommand(sql, DBdata, DBdataTran)
                        Comando.Parameters.AddWithValue("NewCodice", NewCodice & "")
                        Comando.Parameters.AddWithValue("OldCodice", OldCodice & "")
                        If Comando.ExecuteNonQuery() < 0 Then Throw New Exception("er_RicodificaMagazzino_" & Tabella & ")_OLD_" & OldCodice & "_NEW_" & NewCodice)
                    End If
                Next


                'dt_ddtfor_head, external ddt     	"MAGAZZINOORIGINE"
                'dt_ddtfor_rows, external ddt     	"MAGAZZINOORIGINE"
                'dt_ddtfor_tran, external ddt  	 	"MAGAZZINOORIGINE"
                'dt_ddttra_blkt 	"MAGAZZINOORIGINE"
                'dt_ddttra_head	"MAGAZZINOORIGINE" 
                'dt_ddttra_rows	"MAGAZZINOORIGINE" 
                'dt_ddttra_tran	"MAGAZZINOORIGINE" 
                'dt_lotti_head, dt_lotti_labs		"MAGAZZINOORIGINE"
                'dt_maga_list   "MAGAZZINOORIGINE"
                'dt_maga_list_prel"MAGAZZINOORIGINE"
                'dt_maga_list_rows"MAGAZZINOORIGINE"
                TabellaDaScorrere = "dt_ddtfor_head, dt_ddtfor_rows, dt_ddtfor_tran, dt_ddttra_blkt, dt_ddttra_head, dt_ddttra_rows, dt_ddttra_tran, dt_lotti_head, dt_maga_list, dt_maga_list_prel, dt_maga_list_rows"
                ' Each name after the first in this list follows ", ", so it reaches
                ' DoesTableExists with a leading space; the same holds for the CODICEMAGAZZINO
                ' list below.
                Dim ArrayTabelle19() As String = TabellaDaScorrere.Split(",")
                For Each Tabella As String In ArrayTabelle19
                    If Utility.DoesTableExists(DBdata, DBdataTran, Tabella, False) Then
                        sql = "UPDATE " & Tabella & " SET MAGAZZINOORIGINE=? WHERE MAGAZZINOORIGINE=?"
                        Comando = New OdbcCommand(sql, DBdata, DBdataTran)
                        Comando.Parameters.AddWithValue("NewCodice", NewCodice & "")
                        Comando.Parameters.AddWithValue("OldCodice", OldCodice & "")
                        If Comando.ExecuteNonQuery() < 0 Then Throw New Exception("er_RicodificaMagazzino_" & Tabella & ")_OLD_" & OldCodice & "_NEW_" & NewCodice)
                    End If
                Next

                'an_prz_fasi, work cycles/works	 	"MAGAZZINOVERSAMENTO"
                'dt_ordprz_fasi, prod works     	"MAGAZZINOVERSAMENTO"
                'dt_prz_cicli                   	"MAGAZZINOVERSAMENTO"
                TabellaDaScorrere = "an_prz_fasi,dt_ordprz_fasi,dt_prz_cicli"
                Dim ArrayTabelle22() As String = TabellaDaScorrere.Split(",")
                For Each Tabella As String In ArrayTabelle22
                    If Utility.DoesTableExists(DBdata, DBdataTran, Tabella, False) Then
                        sql = "UPDATE " & Tabella & " SET MAGAZZINOVERSAMENTO=? WHERE MAGAZZINOVERSAMENTO=?"
                        Comando = New OdbcCommand(sql, DBdata, DBdataTran)
                        Comando.Parameters.AddWithValue("NewCodice", NewCodice & "")
                        Comando.Parameters.AddWithValue("OldCodice", OldCodice & "")
                        If Comando.ExecuteNonQuery() < 0 Then Throw New Exception("er_RicodificaMagazzino_" & Tabella & ")_OLD_" & OldCodice & "_NEW_" & NewCodice)
                    End If
                Next

                'dt_invent_rows                   "CODICEMAGAZZINO"
                'dt_invent_rows_tm                "CODICEMAGAZZINO"
                'dt_invent_scon                   "CODICEMAGAZZINO"
                'dt_invent_scubi                  "CODICEMAGAZZINO"
                'st_sitgiadt_rows,chiusure giacenza"CODICEMAGAZZINO"
                'st_sitgiadt_ubi, chiusure giacenza"CODICEMAGAZZINO"
                TabellaDaScorrere = "dt_invent_rows, dt_invent_rows_tm, dt_invent_scon, dt_invent_scubi, st_sitgiadt_rows, st_sitgiadt_ubi"
                ' The inventory and stock-closing tables updated here had their FORNITORE column
                ' renamed in the supplier phase; this pass changes their warehouse column.
                Dim ArrayTabelle23() As String = TabellaDaScorrere.Split(",")
                For Each Tabella As String In ArrayTabelle23
                    If Utility.DoesTableExists(DBdata, DBdataTran, Tabella, False) Then
                        sql = "UPDATE " & Tabella & " SET CODICEMAGAZZINO=? WHERE CODICEMAGAZZINO=?"
                        Comando = New OdbcCommand(sql, DBdata, DBdataTran)
                        Comando.Parameters.AddWithValue("NewCodice", NewCodice & "")
                        Comando.Parameters.AddWithValue("OldCodice", OldCodice & "")
                        If Comando.ExecuteNonQuery() < 0 Then Throw New Exception("er_RicodificaMagazzino_" & Tabella & ")_OLD_" & OldCodice & "_NEW_" & NewCodice)
                    End If
                Next

                'dt_lotti_rapnc		   "MAGAZZINODESTMERCE"
                TabellaDaScorrere = "dt_lotti_rapnc"
                Dim ArrayTabelle15() As String = TabellaDaScorrere.Split(",")
                For Each Tabella As String In ArrayTabelle15
                    If Utility.DoesTableExists(DBdata, DBdataTran, Tabella, False) Then
                        sql = "UPDATE " & Tabella & " SET MAGAZZINODESTMERCE=? WHERE MAGAZZINODESTMERCE=?"
                        Comando = New OdbcCommand(sql, DBdata, DBdataTran)
                        Comando.Parameters.AddWithValue("NewCodice", NewCodice & "")
                        Comando.Parameters.AddWithValue("OldCodice", OldCodice & "")
                        If Comando.ExecuteNonQuery() < 0 Then Throw New Exception("er_RicodificaMagazzino_" & Tabella & ")_OLD_" & OldCodice & "_NEW_" & NewCodice)
                    End If
                Next

                'dt_mancanti			"MAGAZZINOIMPEGNO"
                TabellaDaScorrere = "dt_mancanti"
                Dim ArrayTabelle16() As String = TabellaDaScorrere.Split(",")
                For Each Tabella As String In ArrayTabelle16
                    If Utility.DoesTableExists(DBdata, DBdataTran, Tabella, False) Then
                        sql = "UPDATE " & Tabella & " SET MAGAZZINOIMPEGNO=? WHERE MAGAZZINOIMPEGNO=?"
                        Comando = New OdbcCommand(sql, DBdata, DBdataTran)
                        Comando.Parameters.AddWithValue("NewCodice", NewCodice & "")
                        Comando.Parameters.AddWithValue("OldCodice", OldCodice & "")
                        If Comando.ExecuteNonQuery() < 0 Then Throw New Exception("er_RicodificaMagazzino_" & Tabella & ")_OLD_" & OldCodice & "_NEW_" & NewCodice)
                    End If
                Next

                'dt_ordter_tran internal tranches		"MAGAZZINOIMPEGNOCOMPONENTI"
                TabellaDaScorrere = "dt_ordter_tran"
                Dim ArrayTabelle25() As String = TabellaDaScorrere.Split(",")
                For Each Tabella As String In ArrayTabelle25
                    If Utility.DoesTableExists(DBdata, DBdataTran, Tabella, False) Then
                        sql = "UPDATE " & Tabella & " SET MAGAZZINOIMPEGNOCOMPONENTI=? WHERE MAGAZZINOIMPEGNOCOMPONENTI=?"
                        Comando = New OdbcCommand(sql, DBdata, DBdataTran)
                        Comando.Parameters.AddWithValue("NewCodice", NewCodice & "")
                        Comando.Parameters.AddWithValue("OldCodice", OldCodice & "")
                        If Comando.ExecuteNonQuery() < 0 Then Throw New Exception("er_RicodificaMagazzino_" & Tabella & ")_OLD_" & OldCodice & "_NEW_" & NewCodice)
                    End If
                Next

                'st_sitgiadt						"FILTRAMAGAZZINO"
                TabellaDaScorrere = "st_sitgiadt"
                Dim ArrayTabelle29() As String = TabellaDaScorrere.Split(",")
                For Each Tabella As String In ArrayTabelle29
                    If Utility.DoesTableExists(DBdata, DBdataTran, Tabella, False) Then
                        sql = "UPDATE " & Tabella & " SET FILTRAMAGAZZINO=? WHERE FILTRAMAGAZZINO=?"
                        Comando = New OdbcCommand(sql, DBdata, DBdataTran)
                        Comando.Parameters.AddWithValue("NewCodice", NewCodice & "")
                        Comando.Parameters.AddWithValue("OldCodice", OldCodice & "")
                        If Comando.ExecuteNonQuery() < 0 Then Throw New Exception("er_RicodificaMagazzino_" & Tabella & ")_OLD_" & OldCodice & "_NEW_" & NewCodice)
                    End If
                Next



                'an_magazzini, warehouse when site		"MAGAZZINO"			
                sql = "UPDATE an_magazzini set CODICE=?,CODICEELEMENTOASSOCIATO=? WHERE CODICE=?"
                ' The warehouse row itself is renamed last, after every column that points at it.
                ' The three "?" markers bind in order: new code, new link, old code. The WHERE
                ' tests CODICE only, so the row coded OldCodice takes NewCodice as both its code
                ' and its link in one statement.
                Comando = New OdbcCommand(sql, DBdata, DBdataTran)
                Comando.Parameters.AddWithValue("NewCodice", NewCodice & "")
                Comando.Parameters.AddWithValue("NewCodiceAssociato", NewCodice & "")
                Comando.Parameters.AddWithValue("OldCodice", OldCodice & "")
                If Comando.ExecuteNonQuery() < 0 Then Throw New Exception("er_RicodificaMagazzino_an_magazzini)_OLD_" & OldCodice & "_NEW_" & NewCodice)
            End If

            ' Warehouses linked to the supplier under a different code keep their code and only
            ' take the new supplier code as their link.
            sql = "UPDATE an_magazzini SET CODICEELEMENTOASSOCIATO=? WHERE CODICEELEMENTOASSOCIATO=? AND TIPOELEMENTOASSOCIATO='FORNITORE'"
            ' This statement runs whether or not the warehouse block ran. Example: supplier F001
            ' is linked to warehouses F001 and W9 and is renamed to F002. The block turns
            ' warehouse F001 into F002 with link F002, and this statement then sets W9's link to
            ' F002. The renamed row no longer has link F001, so it is not changed twice.
            Comando = New OdbcCommand(sql, DBdata, DBdataTran)
            Comando.Parameters.AddWithValue("NewCodice", NewCodice & "")
            Comando.Parameters.AddWithValue("OldCodice", OldCodice & "")
            If Comando.ExecuteNonQuery() < 0 Then Throw New Exception("er_RicodificaMagazzino_an_magazzini)_OLD_" & OldCodice & "_NEW_" & NewCodice)

            ' Reaching this point means every statement ran without throwing; the UPDATEs still
            ' sit in the caller's transaction until the caller commits.
            Return True
        Catch ex As Exception
            ' The exception is logged and False returned while DBdataTran stays open, so rolling
            ' back the statements already run is up to the caller.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Copies ten named columns of the current DataRow into a new Intermediario. RigheDati must
    ''' already have been advanced by a MoveNext that returned True, since every field is read from
    ''' Current. Current is typed Object, so each ("NAME") access is resolved at run time through
    ''' the row's column indexer. A missing column or a failed conversion throws, and the Catch logs
    ''' it and returns Nothing.
    ''' </summary>
    Public Function RiempiStrutturaIntermediario(ByVal RigheDati As IEnumerator) As Intermediario
        Try
            Dim Intermediario As New Intermediario
            Intermediario.Codice = RigheDati.Current("CODICE")
            Intermediario.RagioneSociale = RigheDati.Current("RAGIONESOCIALE")
            Intermediario.Nazione = RigheDati.Current("NAZIONE")
            Intermediario.PartitaIVA = RigheDati.Current("PARTITAIVA")
            Intermediario.CodiceFiscale = RigheDati.Current("CODICEFISCALE")
            Intermediario.Persona = RigheDati.Current("PERSONA")
            Intermediario.Nome = RigheDati.Current("NOME")
            Intermediario.Cognome = RigheDati.Current("COGNOME")
            Intermediario.TitoloOno = RigheDati.Current("TITOLOONO")
            Intermediario.CodEori = RigheDati.Current("CODEORI")

            Return Intermediario
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens a private connection from Login.DBString, delegates to the overload that takes a
    ''' connection, then closes it. Nothing comes back both when no intermediary exists and when
    ''' anything fails, so the result alone cannot tell the two cases apart.
    ''' </summary>
    Public Function recuperaIntermediario(ByVal CodiceAzienda As String) As Intermediario
        Dim DBSys As New OdbcConnection
        Try
            DBSys.ConnectionString = Login.DBString
            DBSys.Open()
            Dim recupero As Intermediario = recuperaIntermediario(DBSys, CodiceAzienda)
            DBSys.Close()
            Return recupero
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            ' The Finally closes the connection when an exception left it open; on the normal path
            ' the State check finds it already closed.
            If DBSys.State <> ConnectionState.Closed Then DBSys.Close()
        End Try
    End Function
    ''' <summary>
    ''' Passes Nothing as the transaction, which makes the three-argument overload build its command
    ''' without one.
    ''' </summary>
    Public Function recuperaIntermediario(ByRef DBSys As OdbcConnection, ByVal CodiceAzienda As String) As Intermediario
        Try
            Return recuperaIntermediario(DBSys, Nothing, CodiceAzienda)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Reads an_aziende_interm for the given company code, inside DBSysTran when one is given. The
    ''' whole result is loaded into a DataTable and walked row by row, and each row replaces the
    ''' previous result, so the last row wins. Example: with no row the result is Nothing; with rows
    ''' A then B it is the Intermediario built from B.
    ''' </summary>
    Public Function recuperaIntermediario(ByRef DBSys As OdbcConnection, ByRef DBSysTran As OdbcTransaction, ByVal CodiceAzienda As String) As Intermediario
        Try
            'definisco l'istruzione sql che recupera l'intermediario dell'azienda
            Dim sql As String
            sql = "SELECT * FROM an_aziende_interm WHERE CODICE = ?"
            Dim comando As OdbcCommand = Nothing
            ' ADO.NET refuses to run a command on a connection with an open local transaction
            ' unless the command is given that transaction, so the transaction is passed whenever
            ' the caller supplies one.
            If DBSysTran Is Nothing Then
                comando = New OdbcCommand(sql, DBSys)
            Else
                comando = New OdbcCommand(sql, DBSys, DBSysTran)
            End If
            ' The company code passes through Utility.ValidateString, as NewCodice does in
            ' RicodificaFornitore, and & "" turns a Nothing result into an empty string.
            comando.Parameters.AddWithValue("CODICE", Utility.ValidateString(CodiceAzienda, TelnoVan.TelnoVan.MatchType.Codice) & "")
            Dim adapter As New OdbcDataAdapter(comando)
            Dim DatiTotali As New DataTable
            ' Fill opens the connection itself only when it is closed, and closes it again
            ' afterwards; a connection passed in open stays open.
            adapter.Fill(DatiTotali)
            'esamino tutti gli elementi nel DataTable
            Dim RigheDati As IEnumerator = DatiTotali.Rows.GetEnumerator
            'definisco un intermediario di ritorno
            Dim resIntermediario As Intermediario
            resIntermediario = Nothing
            Dim Intermediario As Intermediario

            While RigheDati.MoveNext
                ' If RiempiStrutturaIntermediario fails for a row it returns Nothing, and that
                ' Nothing becomes the result unless a later row succeeds.
                Intermediario = RiempiStrutturaIntermediario(RigheDati)
                resIntermediario = Intermediario
            End While
            Return resIntermediario
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection and transaction, delegates to the overload that takes them, and
    ''' commits. The commit runs whenever that call returns, whether it returns True or False; only
    ''' an exception leads to a Rollback, after which False is returned. Nazione is passed as an
    ''' Integer.
    ''' </summary>
    Public Function InserisciIntermediario(Codice As String, Ragione As String, Nazione As Integer, PartitaIva As String, CodiceFiscale As String, Persona As String, Nome As String, Cognome As String, TitoloOnor As String, CodiceEORI As String) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()
            Dim risposta As Boolean = InserisciIntermediario(DBdata, DBdataTran, Codice, Ragione, Nazione, PartitaIva, CodiceFiscale, Persona, Nome, Cognome, TitoloOnor, CodiceEORI)
            DBdataTran.Commit()
            DBdata.Close()
            Return risposta
        Catch ex As Exception
            ' DBdataTran is still Nothing when Open or BeginTransaction threw, so Rollback is
            ' attempted only once a transaction exists.
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' Closing in the Finally covers exits through the Catch; after the normal path the
            ' State check finds the connection already closed.
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

End Class
