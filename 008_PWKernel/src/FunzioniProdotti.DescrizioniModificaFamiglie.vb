' Reads and writes product descriptions and product families in the company database over ODBC.
' Most description operations come in pairs. One overload opens its own connection from
' Login.DBAziendaString, starts a transaction and calls the overload that takes a connection and
' transaction, then commits or rolls back. The inner overloads limit their filters to
' Login.Azienda and escape literal values with ValoreSql. ModificaDescrizione adds, updates or
' deletes description rows, then copies descriptions to products that share the same code parts.
' Family reads take rows from vl_prod_fam that are shared or belong to the current company and
' build each one with RiempiStrutturaFamiglia. Failures are logged through Utility.LogRecord and
' returned as False or Nothing rather than thrown.
Partial Public Class FunzioniProdotti

    ''' <summary>
    ''' Runs inside the caller's transaction and never commits or rolls back, so a False result
    ''' leaves the rollback to the caller. For each entry in ArrayValori it looks up the stored row.
    ''' A missing row with a non-blank value is inserted. An existing row with a blank value is
    ''' deleted. An existing row with a non-blank value is updated. When ArrayValori is Nothing or
    ''' empty, it deletes every long and short description listed on ObjProd instead.
    ''' </summary>
    Public Function ModificaDescrizione(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Tabella As String, ByVal ObjProd As Prodotto, ByVal ArrayValori As ArrayList, ByVal ParametriDaCopiareGriglia As ParametriDaCopiareConGriglia) As Boolean
        Try
            ' True when the product carries a non-blank Ditta; the UPDATE below then matches only
            ' rows of the current company or shared rows with an empty DITTA.
            Dim NumeroDitteDifferenti As Boolean = If(ObjProd.Ditta, "").Trim <> ""

            ' Collects the lookup results that came back with a blank Codice, meaning no stored
            ' row existed; the grid step below matches their Lingua and Valore against each
            ' sibling product's descriptions.
            Dim ArrayValoriEliminati As New ArrayList
            If Not ArrayValori Is Nothing AndAlso ArrayValori.Count > 0 Then
                For Each ValoreDaModificareOEliminare As DescrizioneProdotto In ArrayValori
                    ' Reads through the same connection and transaction, so it runs inside the
                    ' caller's ongoing transaction.
                    Dim DescrizioneAggiornata As DescrizioneProdotto = RecuperaDescrizioneLingua(DBdata, DBdataTran, Tabella, ValoreDaModificareOEliminare.Codice, ValoreDaModificareOEliminare.Lingua, ValoreDaModificareOEliminare.TipoDescrizione)
                    ' A blank Codice on the lookup means no row exists for this code, language and
                    ' type. For example, value "Red" for a language with no row is inserted, while
                    ' a blank value with no row writes nothing.
                    If If(DescrizioneAggiornata.Codice, "").Trim = "" Then
                        ArrayValoriEliminati.Add(DescrizioneAggiornata)
                        If If(ValoreDaModificareOEliminare.Valore, "").Trim <> "" Then
                            If Not InserisciDescrizione(DBdata, DBdataTran, Tabella, ValoreDaModificareOEliminare.Codice, ValoreDaModificareOEliminare.Lingua, ValoreDaModificareOEliminare.Valore, ValoreDaModificareOEliminare.TipoDescrizione) Then
                                Throw New Exception("er_InserisciDescrizione_" & ValoreDaModificareOEliminare.Codice & "_" & ValoreDaModificareOEliminare.Lingua)
                            End If
                        End If
                    Else
                        ' An existing row whose new value is blank is deleted rather than stored
                        ' as an empty string.
                        If If(ValoreDaModificareOEliminare.Valore, "").Trim = "" Then
                            If Not EliminaDescrizione(DBdata, DBdataTran, Tabella, ValoreDaModificareOEliminare.Codice, ValoreDaModificareOEliminare.Lingua, ValoreDaModificareOEliminare.TipoDescrizione) Then
                                Throw New Exception("er_EliminaDescrizione_" & ValoreDaModificareOEliminare.Codice & "_" & ValoreDaModificareOEliminare.Lingua & "_" & ValoreDaModificareOEliminare.TipoDescrizione)
                            End If
                        Else
                            Dim strQuery As String
                            ' ODBC binds the ? placeholders by position, not by the "@" names
                            ' given to the parameters, so the AddWithValue calls below must stay
                            ' in the same order as the placeholders.
                            strQuery = " UPDATE " & Tabella
                            ' PWDATA is taken from the database clock, while user and program come
                            ' from Login.
                            strQuery = strQuery & " SET PWDATA=CURRENT_TIMESTAMP,"
                            strQuery = strQuery & " PWUTENTE=?,"
                            strQuery = strQuery & " PWPROGRAMMA=?,"
                            strQuery = strQuery & " VALORE=?"
                            strQuery = strQuery & " WHERE CODICE=? AND LINGUA=? AND TIPODESC=?"
                            ' The DITTA condition goes last so that its parameter, added last,
                            ' lines up with the final placeholder.
                            If NumeroDitteDifferenti Then strQuery = strQuery & " AND (DITTA=? OR DITTA='')"
                            Dim ObjGestDB As Odbc.OdbcCommand

                            ObjGestDB = New Odbc.OdbcCommand(strQuery, DBdata, DBdataTran)
                            ObjGestDB.Parameters.AddWithValue("@PWUTENTE", If(Login.Utente, ""))
                            ObjGestDB.Parameters.AddWithValue("@PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))
                            ' The stored text passes through Utility.ValidateString with
                            ' StrictButPercent; a Nothing result is stored as an empty string.
                            ObjGestDB.Parameters.AddWithValue("@VALORE", If(Utility.ValidateString(If(ValoreDaModificareOEliminare.Valore, ""), TelnoVan.TelnoVan.MatchType.StrictButPercent), ""))
                            ObjGestDB.Parameters.AddWithValue("@CODICE", If(ValoreDaModificareOEliminare.Codice, ""))
                            ObjGestDB.Parameters.AddWithValue("@LINGUA", If(ValoreDaModificareOEliminare.Lingua, ""))
                            ' A TipoDescrizione that CInt cannot convert throws here, which is
                            ' caught below and returned as False.
                            ObjGestDB.Parameters.AddWithValue("@TIPODESC", CInt(ValoreDaModificareOEliminare.TipoDescrizione))
                            If NumeroDitteDifferenti Then ObjGestDB.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))
                            ' Zero affected rows counts as failure. This happens, for example,
                            ' when the row's DITTA is neither the current company nor empty.
                            If ObjGestDB.ExecuteNonQuery <= 0 Then
                                Throw New Exception("er_update_" & Tabella)
                            End If

                        End If
                    End If
                Next
            Else
                ' With no values supplied, the product's long and short descriptions are deleted
                ' from an_prod_desc and an_prod_desb by name, whatever Tabella says.
                If Not ObjProd.DescrizioniInLingua Is Nothing AndAlso ObjProd.DescrizioniInLingua.Count > 0 Then
                    For Each DescrizioneDaEliminare As DescrizioneProdotto In ObjProd.DescrizioniInLingua
                        If Not EliminaDescrizione(DBdata, DBdataTran, "an_prod_desc", DescrizioneDaEliminare.Codice, DescrizioneDaEliminare.Lingua, DescrizioneDaEliminare.TipoDescrizione) Then
                            Throw New Exception("er_EliminaDescrizione_" & DescrizioneDaEliminare.Codice & "_" & DescrizioneDaEliminare.Lingua & "_" & DescrizioneDaEliminare.TipoDescrizione)
                        End If
                    Next
                End If
                If Not ObjProd.DescrizioniBreviInLingua Is Nothing AndAlso ObjProd.DescrizioniBreviInLingua.Count > 0 Then
                    For Each DescrizioneDaEliminare As DescrizioneProdotto In ObjProd.DescrizioniBreviInLingua
                        If Not EliminaDescrizione(DBdata, DBdataTran, "an_prod_desb", DescrizioneDaEliminare.Codice, DescrizioneDaEliminare.Lingua, DescrizioneDaEliminare.TipoDescrizione) Then
                            Throw New Exception("er_EliminaDescrizione_" & DescrizioneDaEliminare.Codice & "_" & DescrizioneDaEliminare.Lingua & "_" & DescrizioneDaEliminare.TipoDescrizione)
                        End If
                    Next
                End If
            End If

            If If(ObjProd.CodiceGriglia, "").Trim <> "" Then
                Dim arrayProdotti As ArrayList = RecuperaListaProdottiDaCodiceParte(DBdata, DBdataTran, ObjProd.CodiceParte1, ObjProd.CodiceParte2)
                For Each ProdottoDellaGriglia As Prodotto In arrayProdotti
                    If ProdottoDellaGriglia.Codice <> ObjProd.Codice Then
                        Dim CodiciDaInserire As ArrayList = New ArrayList
                        ' Tabella "an_prod_desc" selects the long descriptions; any other table
                        ' name uses the short ones.
                        If If(Tabella, "").Trim = "an_prod_desc" Then
                            For Each DescrizioneNuova As DescrizioneProdotto In ObjProd.DescrizioniInLingua
                                For Each DescrizioneCorrente As DescrizioneProdotto In ProdottoDellaGriglia.DescrizioniInLingua
                                    ' For each new description and each sibling description, a
                                    ' blank lookup entry with the same language and a different
                                    ' value queues a copy of the new description under the
                                    ' sibling's code. The copy keeps the new description's
                                    ' language and type.
                                    For Each DescrizioneConfrontoFinale As DescrizioneProdotto In ArrayValoriEliminati
                                        If DescrizioneConfrontoFinale.Lingua = DescrizioneCorrente.Lingua Then
                                            If (DescrizioneConfrontoFinale.Valore.Trim <> DescrizioneCorrente.Valore) Then
                                                Dim descNew As New DescrizioneProdotto
                                                descNew.Lingua = DescrizioneNuova.Lingua
                                                descNew.Codice = ProdottoDellaGriglia.Codice
                                                descNew.Valore = DescrizioneNuova.Valore
                                                descNew.TipoDescrizione = DescrizioneNuova.TipoDescrizione
                                                CodiciDaInserire.Add(descNew)
                                                ' The entry is removed from the list being
                                                ' enumerated, and that is allowed only because Exit
                                                ' For follows at once. Continuing the loop would
                                                ' make the ArrayList enumerator throw. Removal also
                                                ' stops one entry from producing more copies in this
                                                ' branch. The short-description branch removes
                                                ' nothing.
                                                ArrayValoriEliminati.Remove(DescrizioneConfrontoFinale)
                                                Exit For
                                            End If
                                        End If
                                    Next
                                Next
                            Next
                        Else
                            For Each DescrizioneNuova As DescrizioneProdotto In ObjProd.DescrizioniBreviInLingua
                                For Each DescrizioneCorrente As DescrizioneProdotto In ProdottoDellaGriglia.DescrizioniBreviInLingua
                                    For Each DescrizioneConfrontoFinale As DescrizioneProdotto In ArrayValoriEliminati
                                        If DescrizioneConfrontoFinale.Lingua = DescrizioneCorrente.Lingua Then
                                            If (DescrizioneConfrontoFinale.Valore.Trim <> DescrizioneCorrente.Valore) Then
                                                Dim descNew As New DescrizioneProdotto
                                                descNew.Lingua = DescrizioneNuova.Lingua
                                                descNew.Codice = ProdottoDellaGriglia.Codice
                                                descNew.Valore = DescrizioneNuova.Valore
                                                descNew.TipoDescrizione = DescrizioneNuova.TipoDescrizione
                                                CodiciDaInserire.Add(descNew)
                                            End If
                                        End If
                                    Next
                                Next
                            Next
                        End If
                        ' Passes the queued copies with the sibling's code. A failure for any
                        ' sibling aborts the method with False, leaving earlier sibling writes in
                        ' the caller's transaction.
                        If Not ModificaDescrizione(DBdata, DBdataTran, Tabella, ProdottoDellaGriglia.Codice, CodiciDaInserire, ParametriDaCopiareGriglia) Then
                            Throw New Exception("er_ModificaDescrizioneGriglia")
                        End If
                    End If
                Next
            End If

            Return True
        Catch ex As Exception
            ' Only logs the error; the transaction belongs to the caller, who must roll it back on
            ' False.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Elimina una descrizione che non è in uso
    ''' </summary>
    ''' <param name="Tabella">Tabella contenente iprodotti</param>
    ''' <param name="Codice">Codice del prodotto</param>
    ''' <param name="Lingua">Codice della lingua della descrizione</param>
    ''' <param name="TipoDescrizione">Tipo di descrizione da eliminare</param>
    ''' <returns>TRUE se l'eliminazione è avvenuta con successo, FALSE altrimenti</returns>
    Public Function EliminaDescrizione(ByVal Tabella As String, ByVal Codice As String, ByVal Lingua As String, Optional ByVal TipoDescrizione As String = "") As Boolean
        ' Owns its connection and transaction: it commits only when the inner delete succeeds and
        ' rolls back on any exception.
        Dim ObjDB As New Odbc.OdbcConnection
        Dim ObjDBT As Odbc.OdbcTransaction = Nothing

        Try
            'apro la connessione al db
            ObjDB.ConnectionString = Login.DBAziendaString
            ObjDB.Open()

            ObjDBT = ObjDB.BeginTransaction
            'Elimino la descrizione richiesta x la tabella
            If Not EliminaDescrizione(ObjDB, ObjDBT, Tabella, Codice, Lingua, TipoDescrizione) Then
                Throw New Exception("er_EliminaDescrizione_" & Codice)
            End If

            ObjDBT.Commit()
            ObjDB.Close()
            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If ObjDBT IsNot Nothing Then ObjDBT.Rollback()
            Return False
        Finally
            ' Closes the connection on the failure path; on success it was already closed.
            If ObjDB.State = ConnectionState.Open Then ObjDB.Close()
        End Try
    End Function

    ''' <summary>
    ''' Elimina una descrizione che non è in uso
    ''' </summary>
    ''' <param name="Tabella">Tabella contenente iprodotti</param>
    ''' <param name="Codice">Codice del prodotto</param>
    ''' <param name="Lingua">Codice della lingua della descrizione</param>
    ''' <param name="TipoDescrizione">Tipo di descrizione da eliminare</param>
    ''' <returns>TRUE se l'eliminazione è avvenuta con successo, FALSE altrimenti</returns>
    Public Function EliminaDescrizione(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Tabella As String, ByVal Codice As String, ByVal Lingua As String, Optional ByVal TipoDescrizione As String = "") As Boolean
        ' CODICE and DITTA are always part of the filter; LINGUA and TIPODESC only when non-blank.
        ' For example, Codice "A1", Lingua "", TipoDescrizione "2" gives CODICE='A1',
        ' DITTA='<company>', TIPODESC=2, which covers every language of that type.
        Try
            Dim arrWhere As New Specialized.StringCollection

            arrWhere.Add("CODICE='" & ValoreSql(Codice) & "'")
            ' Rows with an empty DITTA are never matched here, unlike the UPDATE in
            ' ModificaDescrizione.
            arrWhere.Add("DITTA='" & ValoreSql(Login.Azienda) & "'")
            If If(Lingua, "").Trim <> "" Then arrWhere.Add("LINGUA='" & ValoreSql(Lingua) & "'")
            ' CInt throws on a non-numeric type; the exception is caught and reported as False.
            If If(TipoDescrizione, "").Trim <> "" Then arrWhere.Add("TIPODESC=" & CInt(TipoDescrizione))
            ' Only a negative result is a failure, so deleting a description that does not exist
            ' still returns True.
            If Utility.DeleteRecord(DBdata, DBdataTran, Tabella, arrWhere, True) < 0 Then
                Throw New Exception("er_EliminaDescrizione_" & Codice & "_Tabella_" & Tabella)
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Annulla una descrizione
    ''' </summary>
    ''' <param name="Tabella">Tabella contenente i Prodotti</param>
    ''' <param name="Codice">Codice della descrizione</param>
    ''' <param name="TipoDescrizione">Tipo descrizione</param>
    ''' <returns>TRUE se l'annullamento è avvenuto con successo, FALSE altrimenti</returns>
    Public Function AnnullaDescrizione(ByVal Tabella As String, ByVal Codice As String, Optional ByVal TipoDescrizione As String = "") As Boolean
        ' Owns its connection and transaction; the rows are changed only if the inner call
        ' succeeds and the commit runs.
        Dim ObjDB As New Odbc.OdbcConnection
        Dim ObjDBT As Odbc.OdbcTransaction = Nothing

        Try
            'apro la connessione al db
            ObjDB.ConnectionString = Login.DBAziendaString
            ObjDB.Open()
            ObjDBT = ObjDB.BeginTransaction()
            If Not AnnullaDescrizione(ObjDB, ObjDBT, Tabella, Codice, TipoDescrizione) Then
                Throw New Exception("er_AnnullaDescrizione_" & Codice & "_Tabella_" & Tabella)
            End If
            ObjDBT.Commit()
            ObjDB.Close()
            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If ObjDBT IsNot Nothing Then ObjDBT.Rollback()
            Return False
        Finally
            ' Closes any connection not already closed, including when an exception left it open.
            If ObjDB.State <> ConnectionState.Closed Then ObjDB.Close()
        End Try
    End Function

    ''' <summary>
    ''' Annulla una descrizione
    ''' </summary>
    ''' <param name="DBdata">Oggetto Connection in grado di accedere alla
    ''' tabella con le descrizioni</param>
    ''' <param name="DBdataTran">Transazione attiva</param>
    ''' <param name="Tabella">Tabella contenente i Prodotti</param>
    ''' <param name="Codice">Codice della descrizione</param>
    ''' <param name="TipoDescrizione">Tipo descrizione</param>
    ''' <returns>TRUE se l'annullamento è avvenuto con successo, FALSE altrimenti</returns>
    Public Function AnnullaDescrizione(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Tabella As String, ByVal Codice As String, Optional ByVal TipoDescrizione As String = "") As Boolean
        ' Marks rows as cancelled by writing "A" into STATO through Utility.SetFlag. There is no
        ' language filter, so every language of the code, optionally of one type, is marked.
        Try
            Dim arrWhere As New Specialized.StringCollection

            arrWhere.Add("CODICE='" & ValoreSql(Codice) & "'")
            arrWhere.Add("DITTA='" & ValoreSql(Login.Azienda) & "'")
            If If(TipoDescrizione, "").Trim <> "" Then arrWhere.Add("TIPODESC=" & CInt(TipoDescrizione))
            ' Zero matching rows is still success; only a negative result counts as failure.
            If Utility.SetFlag(DBdata, DBdataTran, Tabella, "A", "STATO", arrWhere) < 0 Then
                Throw New Exception("er_AnnullaDescrizione_" & Codice & "_Tabella_" & Tabella)
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Ripristina una descrizione
    ''' </summary>
    ''' <param name="Tabella">Tabella contenente i Prodotti</param>
    ''' <param name="Codice">Codice della descrizione da ripristinare</param>
    ''' <param name="TipoDescrizione">Tipo descrizione</param>
    ''' <returns>TRUE se il ripristino è avvenuto con successo, FALSE altrimenti</returns>
    Public Function RipristinaDescrizione(ByVal Tabella As String, ByVal Codice As String, Optional ByVal TipoDescrizione As String = "") As Boolean
        ' Same connection and transaction pattern as AnnullaDescrizione, so a failed inner call
        ' leaves STATO unchanged.
        Dim ObjDB As New Odbc.OdbcConnection
        Dim ObjDBT As Odbc.OdbcTransaction = Nothing

        Try
            'apro la connessione al db
            ObjDB.ConnectionString = Login.DBAziendaString
            ObjDB.Open()
            ObjDBT = ObjDB.BeginTransaction
            If Not RipristinaDescrizione(ObjDB, ObjDBT, Tabella, Codice, TipoDescrizione) Then
                Throw New Exception("er_RipristinaDescrizione_" & Codice & "_Tabella_" & Tabella)
            End If
            ObjDBT.Commit()
            ObjDB.Close()
            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If ObjDBT IsNot Nothing Then ObjDBT.Rollback()
            Return False
        Finally
            If ObjDB.State <> ConnectionState.Closed Then ObjDB.Close()
        End Try
    End Function

    ''' <summary>
    ''' Ripristina una descrizione
    ''' </summary>
    ''' <param name="DBdata">Oggetto Connection in grado di accedere alla
    ''' tabella con le descrizioni</param>
    ''' <param name="DBdataTran">Transazione attiva</param>
    ''' <param name="Tabella">Tabella contenente i Prodotti</param>
    ''' <param name="Codice">Codice della descrizione da ripristinare</param>
    ''' <param name="TipoDescrizione">Tipo descrizione</param>
    ''' <returns>TRUE se il ripristino è avvenuto con successo, FALSE altrimenti</returns>
    Public Function RipristinaDescrizione(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Tabella As String, ByVal Codice As String, Optional ByVal TipoDescrizione As String = "") As Boolean
        ' Reverses AnnullaDescrizione by writing an empty string into STATO, with the same CODICE,
        ' DITTA and optional TIPODESC filters.
        Try
            Dim arrWhere As New Specialized.StringCollection

            arrWhere.Add("CODICE='" & ValoreSql(Codice) & "'")
            arrWhere.Add("DITTA='" & ValoreSql(Login.Azienda) & "'")
            If If(TipoDescrizione, "").Trim <> "" Then arrWhere.Add("TIPODESC=" & CInt(TipoDescrizione))
            If Utility.SetFlag(DBdata, DBdataTran, Tabella, "", "STATO", arrWhere) < 0 Then
                Throw New Exception("er_RipristinaDescrizione_" & Codice & "_Tabella_" & Tabella)
            End If
            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Doubles single quotes so the value can sit inside a quoted SQL literal, for example O'Neil
    ''' becomes O''Neil; Nothing becomes an empty string.
    ''' </summary>
    Private Shared Function ValoreSql(ByVal Valore As String) As String
        Return If(Valore, "").Replace("'", "''")
    End Function

    '------------------------------------------------------------
    '---METODI PER LA GESTIONE DELLE FAMIGLIE--------------------
    '------------------------------------------------------------

    ''' <summary>
    ''' Private = riempie la struttura dati relativa ad una famiglia partendo dal DataReader
    ''' </summary>
    Private Function RiempiStrutturaFamiglia(ByVal RigheDati As IEnumerator(Of DataRow)) As Famiglia
        Try

            Dim ObjFamiglia As New Famiglia
            'Recupero i dati generici
            ObjFamiglia.Inuse = CBool(RigheDati.Current.Item("INUSE"))
            ObjFamiglia.UserInuse = CStr(RigheDati.Current.Item("USERINUSE"))
            ObjFamiglia.PrgInuse = CStr(RigheDati.Current.Item("PRGINUSE"))
            ObjFamiglia.PWData = CDate(RigheDati.Current.Item("PWDATA"))
            ObjFamiglia.PWUtente = CStr(RigheDati.Current.Item("PWUTENTE"))
            ObjFamiglia.PWProgramma = CStr(RigheDati.Current.Item("PWPROGRAMMA"))
            ObjFamiglia.Ditta = CStr(RigheDati.Current.Item("DITTA"))
            ObjFamiglia.Stato = CStr(RigheDati.Current.Item("STATO"))
            ObjFamiglia.Codice = CStr(RigheDati.Current.Item("CODICE"))
            ObjFamiglia.Descrizione = CStr(RigheDati.Current.Item("DESCRIZIONE"))
            ObjFamiglia.EscludiListaMov = CBool(RigheDati.Current.Item("ESCLUDILISTAMOV"))
            ObjFamiglia.CentroDiCosto = CStr(RigheDati.Current.Item("CENTRODICOSTO"))
            ObjFamiglia.VoceDiCosto = CStr(RigheDati.Current.Item("VOCEDICOSTO"))
            ObjFamiglia.ContoStdAcquisti = CStr(RigheDati.Current.Item("CONTOSTANDARDACQUISTI"))
            ObjFamiglia.ContoStdVendite = CStr(RigheDati.Current.Item("CONTOSTANDARDVENDITE"))
            ObjFamiglia.TariffaDoganale = CStr(RigheDati.Current.Item("TARIFFADOGANALE"))
            ' Appending "" lets these four columns hold DBNull, since VB's & operator treats
            ' DBNull as an empty string where a plain CStr would throw.
            ObjFamiglia.macroFamiglia = CStr(RigheDati.Current.Item("MACROFAM") & "")
            ObjFamiglia.DescMacroFamiglia = CStr(RigheDati.Current.Item("DESCMACROFAM") & "")
            ObjFamiglia.gruppoMacroFam = CStr(RigheDati.Current.Item("GRUPMACROFAM") & "")
            ObjFamiglia.DescGruppoMacroFam = CStr(RigheDati.Current.Item("DESCGRUPMACROFAM") & "")
            ObjFamiglia.VoceDiRicavo = CStr(RigheDati.Current.Item("VOCEDIRICAVO"))
            ObjFamiglia.escludiCalcPesoNet = CBool(RigheDati.Current.Item("ESCLUDICALCPESONET"))
            ObjFamiglia.Scomparto = CStr(RigheDati.Current.Item("SCOMPARTO"))
            ObjFamiglia.MadeIn = CStr(RigheDati.Current.Item("MADEIN"))
            ' The stored number is cast directly to the OriginePreferenziale enum.
            ObjFamiglia.OriPrefEU = CType(RigheDati.Current.Item("ORIPREFEU"), FunzioniProdotti.OriginePreferenziale)

            Return ObjFamiglia
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Pubblico = permette la lettura delle informazioni relative ad un anagrafica ditta
    ''' </summary>
    Public Function RecuperaFamiglia(ByVal Codice As String) As Famiglia
        ' Uses its own connection without a transaction and closes it once the read completes.
        Dim ObjDB As New Odbc.OdbcConnection

        Try

            'setto la connessione al DB aziende, applicazione che mi interessa
            ObjDB.ConnectionString = Login.DBAziendaString

            'Apro la connessione che uso solo come controllo
            ObjDB.Open()

            ' A Nothing transaction lets the read run outside any transaction.
            Dim retVal As Famiglia = RecuperaFamiglia(ObjDB, Nothing, Codice)

            ObjDB.Close()

            Return retVal
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Same read on a caller-supplied connection, without a transaction.
    ''' </summary>
    Public Function RecuperaFamiglia(ByRef DBdata As Odbc.OdbcConnection, ByVal Codice As String) As Famiglia
        Try
            Dim retVal As Famiglia = RecuperaFamiglia(DBdata, Nothing, Codice)
            Return retVal
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    Public Function RecuperaFamiglia(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Codice As String) As Famiglia
        Try
            ' Starts as an empty Famiglia, so a code with no matching row returns an empty object;
            ' Nothing is returned only on error.
            Dim RetVal As New Famiglia
            Dim strQuery As String

            ' Matches shared families (DITTA null or empty) as well as those of the current
            ' company.
            strQuery = "SELECT * FROM vl_prod_fam WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & ValoreSql(Login.Azienda) & "') AND CODICE='" & ValoreSql(Codice) & "'"
            Dim IEnumerator As IEnumerator(Of DataRow)
            IEnumerator = Utility.GetIEnumerator(DBdata, DBdataTran, strQuery, Nothing)
            If IEnumerator Is Nothing Then
                Throw New Exception("er_GetIEnumerator_" & strQuery)
            Else
                ' When more than one row matches, for example a shared row and a company row with
                ' the same code, the row read last wins. If that last row fails to convert, the
                ' result is Nothing.
                Do While IEnumerator.MoveNext
                    RetVal = RiempiStrutturaFamiglia(IEnumerator)
                Loop
            End If

            Return RetVal
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Pubblico = permette la lettura delle informazioni relative alle anagrafiche delle famiglie
    ''' </summary>
    ''' <returns>hashtable con dentro vettori di strutture</returns>
    Public Function RecuperaListaFamiglie(ByVal FiltraEscludiListaMov As TelnoVan.TelnoVan.BooleanFilter) As Hashtable
        ' Opens its own connection and reads without a transaction; the Finally closes the
        ' connection if an exception left it open.
        Dim ObjDB As New Odbc.OdbcConnection

        Try

            'setto la connessione al DB aziende, applicazione che mi interessa
            ObjDB.ConnectionString = Login.DBAziendaString

            'Apro la connessione che uso solo come controllo
            ObjDB.Open()

            Dim retVal As Hashtable = RecuperaListaFamiglie(ObjDB, Nothing, FiltraEscludiListaMov)

            ObjDB.Close()

            Return retVal
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If ObjDB.State <> ConnectionState.Closed Then ObjDB.Close()
        End Try
    End Function

    ''' <summary>
    ''' Pubblico = permette la lettura delle informazioni relative alle anagrafiche delle famiglie
    ''' </summary>
    ''' <param name="DBdata">Oggetto Connection in grado di accedere alla
    ''' tabella delle famiglie</param>
    ''' <returns>hashtable con dentro vettori di strutture</returns>
    Public Function RecuperaListaFamiglie(ByRef DBdata As Odbc.OdbcConnection, ByVal FiltraEscludiListaMov As TelnoVan.TelnoVan.BooleanFilter) As Hashtable
        ' Same list read on a caller-supplied connection, without a transaction.
        Try
            'Creo l'array che dovrò restituire
            Dim RetValue As Hashtable = RecuperaListaFamiglie(DBdata, Nothing, FiltraEscludiListaMov)

            Return RetValue
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Pubblico = permette la lettura delle informazioni relative alle anagrafiche delle famiglie
    ''' </summary>
    ''' <param name="DBdata">Oggetto Connection in grado di accedere alla
    ''' tabella delle famiglie</param>
    ''' <param name="DBdataTran">Transazione attiva</param>
    ''' <returns>hashtable con dentro vettori di strutture</returns>
    Public Function RecuperaListaFamiglie(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal FiltraEscludiListaMov As TelnoVan.TelnoVan.BooleanFilter) As Hashtable
        ' The result is keyed by each row's CODICE value, with the Famiglia built from that row as
        ' the value.
        Dim RetValue As New Hashtable
        Dim strQuery As String

        Try
            'Eseguo la query
            strQuery = "SELECT * FROM vl_prod_fam WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & ValoreSql(Login.Azienda) & "')"
            ' Any filter other than BooleanNoFilter is appended as its numeric enum value, because
            ' & turns the enum into its underlying number.
            If FiltraEscludiListaMov <> TelnoVan.TelnoVan.BooleanFilter.BooleanNoFilter Then strQuery = strQuery & " AND ESCLUDILISTAMOV=" & FiltraEscludiListaMov

            Dim IEnumerator As IEnumerator(Of DataRow)
            IEnumerator = Utility.GetIEnumerator(DBdata, DBdataTran, strQuery, Nothing)
            If IEnumerator Is Nothing Then
                Throw New Exception("er_GetIEnumerator_" & strQuery)
            Else
                Do While IEnumerator.MoveNext
                    ' A code that appears both as shared and as company-specific keeps the row
                    ' read last, as in RecuperaFamiglia. An
                    ' entry's value is Nothing if that row failed to convert.
                    RetValue(IEnumerator.Current.Item("CODICE")) = RiempiStrutturaFamiglia(IEnumerator)
                Loop
            End If

            Return RetValue
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

End Class
