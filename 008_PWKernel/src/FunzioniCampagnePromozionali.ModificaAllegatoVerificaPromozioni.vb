' Manages the attachments of promotional campaigns stored in dt_promo_all, and checks whether
' promotions apply to, or are referenced by, sales documents. Most operations come as a pair: an
' outer overload opens its own connection and transaction, calls an overload that works inside the
' caller's connection and transaction, and commits only when that call returns True. The inner
' overloads log any exception and return False instead of throwing, so each outer overload turns
' False into an exception to reach its rollback. Setting PREDEFINITO on one attachment clears it
' on the other rows with the same campaign, document type and image type.
Imports System.Data.Odbc

Partial Public Class FunzioniCampagnePromozionali

    ''' <summary>
    ''' Deletes an attachment row, its archived file and, when MultiLingua is set, its translated
    ''' descriptions, all inside the caller's two transactions. If the deleted row was the default
    ''' image, the remaining sibling with the highest key becomes the default. Returns False after
    ''' logging on any failure; earlier steps have already run by then, so the caller must roll back
    ''' both transactions.
    ''' </summary>
    Public Function EliminaAllegato(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef DBArchivio As OdbcConnection, ByRef DBArchivioTran As OdbcTransaction, Chiave As String, MultiLingua As Boolean) As Boolean
        Try
            ' The row is read before the delete because its CodiceDocumento, TipoDocumento and
            ' Predefinito are still needed after it is gone. A non-numeric Chiave makes CInt
            ' throw, which lands in the Catch and returns False.
            Dim Allegato As AllegatoCampagna = RecuperaAllegatoCampagna(DBdata, DBdataTran, CInt(Chiave), MultiLingua)
            If Allegato.Chiave <= 0 Then Throw New Exception("er_RecuperaAllegatoCampagna")

            Dim Condizioni As New Specialized.StringCollection
            Condizioni.Add("DITTA='" & Login.Azienda & "'")
            Condizioni.Add("CHIAVE=" & CInt(Chiave))
            ' DeleteRecord's result is treated as the number of deleted rows, so 0 means no
            ' attachment with this key exists for the current company.
            If Utility.DeleteRecord(DBdata, DBdataTran, "dt_promo_all", Condizioni, True) <= 0 Then Throw New Exception("er_EliminaAllegato")

            Dim DocTemp As New FunzioniDocumentale(Login)
            ' The attached file is removed through FunzioniDocumentale using the archive
            ' connection pair, which is why this method needs both transactions.
            If Not DocTemp.EliminaFile(DBdata, DBdataTran, DBArchivio, DBArchivioTran, CInt(Allegato.CodiceDocumento)) Then Throw New Exception("er_EliminaAllegato")

            If MultiLingua Then
                Dim LinDesc As New FunzioniLingue(Login)
                If Not LinDesc.EliminaValore(DBdata, DBdataTran, "dt_promo_all_desc", Chiave, True) Then Throw New Exception("er_EliminaValore_" & Chiave)
            End If

            ' Only a default image needs a successor; deleting a non-default row or another
            ' document type leaves PREDEFINITO on the other rows unchanged.
            If Allegato.TipoDocumento = "IMMAGINE" AndAlso Allegato.Predefinito Then
                ' This runs after the delete, so the removed row cannot be chosen. If the
                ' remaining siblings have keys 12 and 17, for example, MAX picks 17 and that row
                ' becomes the default.
                Dim sSql As String = "SELECT MAX(CHIAVE) FROM dt_promo_all WHERE DITTA=? AND CHIAVECAMPAGNA=? AND TIPODOCUMENTO=? AND TIPOIMMAGINE=?"
                Dim CmdSQL As New OdbcCommand(sSql, DBdata, DBdataTran)
                CmdSQL.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))
                CmdSQL.Parameters.AddWithValue("@CHIAVECAMPAGNA", Allegato.ChiaveCampagna)
                CmdSQL.Parameters.AddWithValue("@TIPODOCUMENTO", If(Allegato.TipoDocumento, ""))
                CmdSQL.Parameters.AddWithValue("@TIPOIMMAGINE", If(Allegato.TipoImmagine, ""))
                ' When no sibling is left, MAX returns NULL; appending "" turns that into an empty
                ' string, and the promotion step is skipped.
                Dim ChiaveAllegato As String = CmdSQL.ExecuteScalar & ""
                If ChiaveAllegato.Trim <> "" Then
                    Dim CondizioniPredefinito As New Specialized.StringCollection
                    CondizioniPredefinito.Add("DITTA='" & Login.Azienda & "'")
                    CondizioniPredefinito.Add("CHIAVE=" & Integer.Parse(ChiaveAllegato))
                    ' Exactly one row must change; any other count aborts the deletion with an
                    ' error.
                    If Utility.SetFlag(DBdata, DBdataTran, "dt_promo_all", "true", "PREDEFINITO", CondizioniPredefinito) <> 1 Then Throw New Exception("er_EliminaAllegato")
                End If
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Sets the default image in its own transaction on the company database. It commits only when
    ''' the inner overload succeeds.
    ''' </summary>
    Public Function ImpostaImmaginePredefinita(
                Chiave As String, ChiaveCampagna As Integer,
                TipoDocumento As String, TipoImmagine As String,
                MultiLingua As Boolean) As Boolean

        Dim DBData As New OdbcConnection(Login.DBAziendaString)
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            ' The inner overload reports failure by returning False, so throwing here is what
            ' routes control to the rollback.
            If Not ImpostaImmaginePredefinita(DBData, DBDataTran, Chiave, ChiaveCampagna, TipoDocumento, TipoImmagine, MultiLingua) Then Throw New Exception("er_ImpostaImmaginePredefinita")

            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            ' DBDataTran is still Nothing if Open or BeginTransaction failed, so a rollback is
            ' attempted only when a transaction was actually started.
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' On success the connection is already closed; this covers the failure paths.
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Marks one attachment as the default, then clears PREDEFINITO on the other rows with the same
    ''' campaign, document type and image type. These three values come from the parameters, not
    ''' from the stored row, so they must match the row's own values for its siblings to be cleared.
    ''' </summary>
    Public Function ImpostaImmaginePredefinita(
                ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction,
                Chiave As String, ChiaveCampagna As Integer,
                TipoDocumento As String, TipoImmagine As String,
                MultiLingua As Boolean) As Boolean

        Try
            ' The read only confirms that the key exists; none of its values are used afterwards.
            If RecuperaAllegatoCampagna(DBdata, DBdataTran, CInt(Chiave), MultiLingua).Chiave <= 0 Then Throw New Exception("er_RecuperaAllegato")

            Dim Condizioni As New Specialized.StringCollection
            Condizioni.Add("DITTA='" & Login.Azienda & "'")
            Condizioni.Add("CHIAVE='" & CInt(Chiave) & "'")
            ' Any positive count is accepted here, unlike the exact-one checks in the other
            ' methods.
            If Utility.SetFlag(DBdata, DBdataTran, "dt_promo_all", "true", "PREDEFINITO", Condizioni) <= 0 Then Throw New Exception("er_ImpostaImmaginePredefinita")

            Condizioni = New Specialized.StringCollection
            Condizioni.Add("DITTA='" & Login.Azienda & "'")
            Condizioni.Add("CHIAVE<>" & CInt(Chiave))
            Condizioni.Add("CHIAVECAMPAGNA=" & ChiaveCampagna)
            ' Doubling single quotes keeps a value that contains an apostrophe inside the SQL
            ' string literal.
            Condizioni.Add("TIPODOCUMENTO='" & Replace(TipoDocumento, "'", "''") & "'")
            Condizioni.Add("TIPOIMMAGINE='" & Replace(TipoImmagine, "'", "''") & "'")
            ' The result is ignored because 0 updated rows is normal, for example when this is the
            ' campaign's first image of that type.
            Utility.SetFlag(DBdata, DBdataTran, "dt_promo_all", "false", "PREDEFINITO", Condizioni)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Toggles web visibility of an attachment in its own transaction on the company database.
    ''' </summary>
    Public Function ImpostaVisualizzaWeb(Chiave As Integer) As Boolean
        Dim DBData As New OdbcConnection(Login.DBAziendaString)
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            If Not ImpostaVisualizzaWeb(DBData, DBDataTran, Chiave) Then Throw New Exception("er_ImpostaVisualizzaWeb")

            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Writes the negation of the stored VISUALIZZAWEB, so two calls in a row restore the original
    ''' value. The flag is passed as lowercase "true" or "false", the same form used for PREDEFINITO
    ''' in this file.
    ''' </summary>
    Public Function ImpostaVisualizzaWeb(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, Chiave As Integer) As Boolean
        Try
            Dim Allegato As AllegatoCampagna = RecuperaAllegatoCampagna(DBdata, DBdataTran, Chiave, False)
            ' Requires the returned key to equal the requested one, rather than only being
            ' positive as in the other methods.
            If Allegato.Chiave <> Chiave Then Throw New Exception("er_RecuperaAllegatoCampagna")

            Dim Condizioni As New Specialized.StringCollection
            Condizioni.Add("DITTA='" & Login.Azienda & "'")
            Condizioni.Add("CHIAVE='" & Chiave & "'")
            If Utility.SetFlag(DBdata, DBdataTran, "dt_promo_all", (Not Allegato.VisualizzaWeb).ToString.ToLower, "VISUALIZZAWEB", Condizioni) <> 1 Then Throw New Exception("er_ImpostaVisualizzaWeb")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Opens the company and archive connections, each with its own transaction, runs the inner
    ''' edit, and commits both only on success.
    ''' </summary>
    Public Function ModificaAllegato(Chiave As String, Descrizione As String, MultiLingua As Boolean, ArrayDescrizioniInLingua As ArrayList, Predefinito As Boolean, VisualizzaSulWeb As Boolean) As Boolean
        Dim DBDataData As New OdbcConnection(Login.DBAziendaString)
        Dim DBDataDataTran As OdbcTransaction = Nothing
        Dim DBDataArchivio As New OdbcConnection(Login.DBArchivioString)
        Dim DBDataArchivioTran As OdbcTransaction = Nothing

        Try
            DBDataData.Open()
            DBDataDataTran = DBDataData.BeginTransaction
            DBDataArchivio.Open()
            DBDataArchivioTran = DBDataArchivio.BeginTransaction

            If Not ModificaAllegato(DBDataData, DBDataDataTran, DBDataArchivio, DBDataArchivioTran, Chiave, Descrizione, MultiLingua, ArrayDescrizioniInLingua, Predefinito, VisualizzaSulWeb) Then Throw New Exception("er_ModificaAllegato")


            DBDataArchivioTran.Commit()
            ' The archive transaction is committed first and then set to Nothing. If the company
            ' commit that follows throws, the Catch skips rolling back a transaction that is
            ' already committed.
            DBDataArchivioTran = Nothing
            DBDataArchivio.Close()
            DBDataDataTran.Commit()
            DBDataData.Close()

            Return True
        Catch ex As Exception
            ' Each transaction that has not been committed is rolled back. One that was never
            ' started is still Nothing and is skipped.
            If DBDataDataTran IsNot Nothing Then DBDataDataTran.Rollback()
            If DBDataArchivioTran IsNot Nothing Then DBDataArchivioTran.Rollback()

            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBDataData.State <> ConnectionState.Closed Then DBDataData.Close()
            If DBDataArchivio.State <> ConnectionState.Closed Then DBDataArchivio.Close()
        End Try
    End Function

    ''' <summary>
    ''' Updates the description in dt_arch and dt_promo_all, and the translations when MultiLingua
    ''' is set. It then applies Predefinito and VisualizzaSulWeb only where they differ from the
    ''' stored row. Returns False after logging on any failure, leaving the rollback to the caller.
    ''' </summary>
    Public Function ModificaAllegato(
                ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction,
                ByRef DBArchivio As OdbcConnection, ByRef DBArchivioTran As OdbcTransaction,
                Chiave As String, Descrizione As String, MultiLingua As Boolean, ArrayDescrizioniInLingua As ArrayList,
                Predefinito As Boolean, VisualizzaSulWeb As Boolean) As Boolean

        Try
            ' The stored values are needed for the key check and for the change comparisons
            ' further down.
            Dim Allegato As AllegatoCampagna = RecuperaAllegatoCampagna(CInt(Chiave), MultiLingua)
            If Allegato.Chiave <= 0 Then Throw New Exception("er_RecuperaAllegato")

            ' The archived document row is found by the attachment's CodiceDocumento and receives
            ' the same description, passed through ValidateString.
            Dim sSQL As String = "UPDATE dt_arch SET DESCRIZIONE='" & Utility.ValidateString(Descrizione, TelnoVan.TelnoVan.MatchType.Contains) & "' " &
                                 "WHERE CODICE=" & Allegato.CodiceDocumento
            Dim CmdSQL As New OdbcCommand(sSQL, DBdata, DBdataTran)
            CmdSQL.ExecuteNonQuery()

            Dim Condizioni As New Specialized.StringCollection
            Condizioni.Add("DITTA='" & Login.Azienda & "'")
            Condizioni.Add("CHIAVE=" & CInt(Chiave))

            ' SetFlag writes a text value here, not a boolean; exactly one attachment row must be
            ' updated.
            If Utility.SetFlag(DBdata, DBdataTran, "dt_promo_all", Descrizione, "DESCRIZIONE", Condizioni) <> 1 Then Throw New Exception("er_ModificaAllegato")

            If MultiLingua Then
                Dim LinDesc As New FunzioniLingue(Login)
                ' The translated descriptions are written to dt_promo_all_desc in whatever form
                ' ArrayDescrizioniInLingua carries, as FunzioniLingue expects it.
                If Not LinDesc.ModificaValore(DBdata, DBdataTran, "dt_promo_all_desc", ArrayDescrizioniInLingua, True) Then Throw New Exception("er_ModificaValore")
            End If


            ' Only a real change is written. Turning the flag off does not choose a replacement
            ' default, unlike EliminaAllegato.
            If Allegato.Predefinito <> Predefinito Then

                Condizioni = New Specialized.StringCollection
                Condizioni.Add("DITTA='" & Login.Azienda & "'")
                Condizioni.Add("CHIAVE='" & CInt(Chiave) & "'")

                If Utility.SetFlag(DBdata, DBdataTran, "dt_promo_all", Predefinito.ToString.ToLower, "PREDEFINITO", Condizioni) <> 1 Then Throw New Exception("er_ImpostaImmaginePredefinita")

                ' Siblings are matched on the stored campaign, document type and image type, so
                ' the caller does not need to supply them.
                If Predefinito Then
                    Condizioni = New Specialized.StringCollection
                    Condizioni.Add("DITTA='" & Login.Azienda & "'")
                    Condizioni.Add("CHIAVE<>'" & CInt(Chiave) & "'")
                    Condizioni.Add("CHIAVECAMPAGNA='" & Allegato.ChiaveCampagna & "'")
                    Condizioni.Add("TIPODOCUMENTO='" & Replace(Allegato.TipoDocumento, "'", "''") & "'")
                    Condizioni.Add("TIPOIMMAGINE='" & Replace(Allegato.TipoImmagine, "'", "''") & "'")
                    Utility.SetFlag(DBdata, DBdataTran, "dt_promo_all", "false", "PREDEFINITO", Condizioni)
                End If


            End If


            ' Same pattern as PREDEFINITO: the flag is written only when the requested value
            ' differs from the stored one, and exactly one row must change.
            If Allegato.VisualizzaWeb <> VisualizzaSulWeb Then

                Condizioni = New Specialized.StringCollection
                Condizioni.Add("DITTA='" & Login.Azienda & "'")
                Condizioni.Add("CHIAVE='" & CInt(Chiave) & "'")

                If Utility.SetFlag(DBdata, DBdataTran, "dt_promo_all", VisualizzaSulWeb.ToString.ToLower, "VISUALIZZAWEB", Condizioni) <> 1 Then Throw New Exception("er_ImpostaVisualizzaWeb")
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Opens a connection without a transaction for the check. False is returned both when no
    ''' promotion applies and when an error occurred.
    ''' </summary>
    Public Function ControllaPossibilitaPromozioni(TipoDocumento As FunzioniCampagnePromozionali.TipoDocumento, Chiave As Integer, Elemento As String, Causale As String, Valuta As String, ChiaveListino As Integer) As Boolean
        Dim DBData As New OdbcConnection(Login.DBAziendaString)

        Try
            DBData.Open()

            Dim Risultato As Boolean = ControllaPossibilitaPromozioni(DBData, TipoDocumento, Chiave, Elemento, Causale, Valuta, ChiaveListino)

            DBData.Close()

            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Forwards to the transactional overload with no transaction.
    ''' </summary>
    Public Function ControllaPossibilitaPromozioni(ByRef DBdata As OdbcConnection, TipoDocumento As FunzioniCampagnePromozionali.TipoDocumento, Chiave As Integer, Elemento As String, Causale As String, Valuta As String, ChiaveListino As Integer) As Boolean
        Try
            Return ControllaPossibilitaPromozioni(DBdata, Nothing, TipoDocumento, Chiave, Elemento, Causale, Valuta, ChiaveListino)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Collects the article codes of promotion-free rows from pending transit rows (the …Tran
    ''' tables, filtered by Elemento, Valuta and Causale) or from a saved document's rows (filtered
    ''' by its key). It then asks RecuperaListaProdottiConPromozioni whether any of these codes has
    ''' a promotion for the customer. For saved documents, Elemento and the reference date are
    ''' replaced by the header's IntestatarioOriginale and document date.
    ''' </summary>
    Public Function ControllaPossibilitaPromozioni(ByRef DBdata As OdbcConnection, ByRef DBDataTran As OdbcTransaction, TipoDocumento As FunzioniCampagnePromozionali.TipoDocumento, Chiave As Integer, Elemento As String, Causale As String, Valuta As String, ChiaveListino As Integer) As Boolean
        Try

            Dim sSql As String = ""
            ' Today's date as an 8-digit integer of year, month and day, so values compare in
            ' chronological order. It is kept as the reference date only for the transit-row
            ' cases.
            Dim DataOriginale As Integer = CInt(Date.Now.ToString("yyyyMMdd"))

            Select Case TipoDocumento    'ricerco gli articoli condizione in testata originale
                Case FunzioniCampagnePromozionali.TipoDocumento.OffVenTran
                    sSql = "SELECT DISTINCT CODICEARTICOLO FROM dt_offven_tran WHERE " &
                        "ELEMENTO='" & Utility.ValidateString(Elemento, TelnoVan.TelnoVan.MatchType.Contains) & "' AND VALUTA='" & Utility.ValidateString(Valuta, TelnoVan.TelnoVan.MatchType.Contains) & "' AND CAUSALE='" & Utility.ValidateString(Causale, TelnoVan.TelnoVan.MatchType.Contains) & "' AND " &
                        "PROMOZIONE=0 AND CHIAVELISTINO=" & ChiaveListino
                Case FunzioniCampagnePromozionali.TipoDocumento.OffVen
                    sSql = "SELECT DISTINCT CODICEARTICOLO FROM dt_offven_rows WHERE CHIAVEOFFERTA=" & Chiave & " AND PROMOZIONE=0"
                    Dim Documento As New FunzioniOfferteVendita(Login)
                    Dim Testata As FunzioniOfferteVendita.TestataOffertaVendita = Documento.RecuperaTestataOffertaVendita(DBdata, DBDataTran, Chiave)
                    If Testata.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataOffertaVendita_" & Chiave)
                    ' Promotions are evaluated for the document's original holder, not the
                    ' Elemento passed in.
                    Elemento = Testata.IntestatarioOriginale
                    DataOriginale = Testata.DataOfferta
                Case FunzioniCampagnePromozionali.TipoDocumento.OrdVenTran
                    sSql = "SELECT DISTINCT CODICEARTICOLO FROM dt_ordven_tran WHERE " &
                       "ELEMENTO='" & Utility.ValidateString(Elemento, TelnoVan.TelnoVan.MatchType.Contains) & "' AND VALUTA='" & Utility.ValidateString(Valuta, TelnoVan.TelnoVan.MatchType.Contains) & "' AND CAUSALE='" & Utility.ValidateString(Causale, TelnoVan.TelnoVan.MatchType.Contains) & "' AND " &
                       "PROMOZIONE=0 AND CHIAVELISTINO=" & ChiaveListino
                Case FunzioniCampagnePromozionali.TipoDocumento.OrdVen
                    sSql = "SELECT DISTINCT CODICEARTICOLO FROM dt_ordven_rows WHERE CHIAVEORDINE=" & Chiave & " AND PROMOZIONE=0"
                    Dim Documento As New FunzioniOrdiniVendita(Login)
                    Dim Testata As FunzioniOrdiniVendita.TestataOrdineVendita = Documento.RecuperaTestataOrdineVendita(DBdata, DBDataTran, Chiave)
                    If Testata.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataOrdineVendita_" & Chiave)
                    Elemento = Testata.IntestatarioOriginale
                    DataOriginale = Testata.DataOrdine
                Case FunzioniCampagnePromozionali.TipoDocumento.DDTVenTran
                    ' Delivery-note and invoice rows are further limited to CHIAVERIGAORDINE=0 or
                    ' CHIAVERIGADDT=0 respectively.
                    sSql = "SELECT DISTINCT CODICEARTICOLO FROM dt_ddtven_tran WHERE " &
                       "ELEMENTO='" & Utility.ValidateString(Elemento, TelnoVan.TelnoVan.MatchType.Contains) & "' AND VALUTA='" & Utility.ValidateString(Valuta, TelnoVan.TelnoVan.MatchType.Contains) & "' AND CAUSALE='" & Utility.ValidateString(Causale, TelnoVan.TelnoVan.MatchType.Contains) & "' AND " &
                       "PROMOZIONE=0 AND CHIAVERIGAORDINE=0"
                Case FunzioniCampagnePromozionali.TipoDocumento.DDTVen
                    sSql = "SELECT DISTINCT CODICEARTICOLO FROM dt_ddtven_rows WHERE CHIAVEDDT=" & Chiave & " AND PROMOZIONE=0  AND CHIAVERIGAORDINE=0"
                    Dim Documento As New FunzioniDDTVendita(Login)
                    Dim Testata As FunzioniDDTVendita.TestataDDTVendita = Documento.RecuperaTestataDDTVendita(DBdata, DBDataTran, Chiave)
                    If Testata.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataDDTVendita_" & Chiave)
                    Elemento = Testata.IntestatarioOriginale
                    DataOriginale = Testata.DataDDT
                Case FunzioniCampagnePromozionali.TipoDocumento.FatVenTran
                    sSql = "SELECT DISTINCT CODICEARTICOLO FROM dt_fatven_tran WHERE " &
                       "ELEMENTO='" & Utility.ValidateString(Elemento, TelnoVan.TelnoVan.MatchType.Contains) & "' AND VALUTA='" & Utility.ValidateString(Valuta, TelnoVan.TelnoVan.MatchType.Contains) & "' AND CAUSALE='" & Utility.ValidateString(Causale, TelnoVan.TelnoVan.MatchType.Contains) & "' AND " &
                       "PROMOZIONE=0  AND CHIAVERIGADDT=0"
                Case FunzioniCampagnePromozionali.TipoDocumento.FatVen
                    sSql = "SELECT DISTINCT CODICEARTICOLO FROM dt_fatven_rows WHERE CHIAVEFATTURA=" & Chiave & " AND PROMOZIONE=0  AND CHIAVERIGADDT=0"
                    Dim Documento As New FunzioniFattureVendita(Login)
                    Dim Testata As FunzioniFattureVendita.TestataFatturaVendita = Documento.RecuperaTestataFatturaVendita(DBdata, DBDataTran, Chiave)
                    If Testata.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataFatturaVendita_" & Chiave)
                    Elemento = Testata.IntestatarioOriginale
                    DataOriginale = Testata.DataFattura
            End Select

            '[Inzio] Condizione Comune

            sSql &= " AND (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') " &
                    "AND (STATO IS NULL OR STATO='') " &
                    "AND TIPORIGA=1"

            '[Fine] Condizione Comune

            Dim CmdSql As New OdbcCommand(sSql, DBdata, DBDataTran)
            ' Before this point, the common filter was appended: DITTA is blank or the current
            ' company, STATO is empty, and TIPORIGA=1.
            Dim DBRead As OdbcDataReader = CmdSql.ExecuteReader
            Dim ElencoArticoli As String = ""

            While DBRead.Read    'carico gli articoli in un elenco per realizzare il seguente filtro con  Incassa
                ' Each code is followed by a comma, and the trailing one is trimmed below. For
                ' example, codes A1 and B2 give "A1,B2,", which becomes "A1,B2". The codes are not
                ' quoted.
                ElencoArticoli &= DBRead(0) & ","
            End While
            DBRead.Close()

            ElencoArticoli = ElencoArticoli.TrimEnd(","c)

            '[Inzio] Condizioni Incassa
            Dim Elementi As New FunzioniElementi(Login)
            Dim AnagraficaElemento As FunzioniElementi.AnagraficaElementi = Elementi.PrelevaAnagraficaElementi(DBdata, Elemento, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, False, False, False, False)
            ' An unknown customer throws, which makes the whole check return False.
            If AnagraficaElemento.Codice = "" Then Throw New Exception("er_PrelevaAnagraficaElementi_" & Elemento)

            Dim ListeAppartenenza As String = ""
            Dim ListeAppartenenzaElementi As ArrayList = Elementi.RecuperaListeAppartenenzaCalcolate(DBdata, AnagraficaElemento.Codice)
            ' When no membership list comes back, ListeAppartenenza stays an empty string.
            If ListeAppartenenzaElementi IsNot Nothing Then ListeAppartenenza = String.Join(",", ListeAppartenenzaElementi.ToArray)

            Dim PromozioneDisponibile As String = ""
            ' An empty article list skips the lookup, and the method returns False.
            If ElencoArticoli <> "" Then
                PromozioneDisponibile = RecuperaListaProdottiConPromozioni(DBdata, DBDataTran, AnagraficaElemento.Tipo, AnagraficaElemento.CategoriaAppartenenza, ListeAppartenenza, AnagraficaElemento.Codice, AnagraficaElemento.Associazione, False, AnagraficaElemento.Nazione, DataOriginale, ElencoArticoli)
            End If
            '[Fine] Condizione Incassa

            Return PromozioneDisponibile <> ""

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the name of the first document table that references the promotion detail, or "" if
    ''' none does. On error it returns CStr(False), that is "False", so callers must tell that value
    ''' apart from a table name.
    ''' </summary>
    Public Function VerificaUtilizzoPromozione(ChiaveDettaglio As Integer) As String
        Dim DBData As New OdbcConnection(Login.DBAziendaString)

        Try
            DBData.Open()

            Dim Risultato As String = VerificaUtilizzoPromozione(DBData, ChiaveDettaglio)

            DBData.Close()

            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return CStr(False)
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    Public Function VerificaUtilizzoPromozione(ByRef DBdata As OdbcConnection, ChiaveDettaglio As Integer) As String
        Try
            Return VerificaUtilizzoPromozione(DBdata, Nothing, ChiaveDettaglio)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return CStr(False)
        End Try
    End Function

    Public Function VerificaUtilizzoPromozione(ByRef DBdata As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ChiaveDettaglio As Integer) As String
        Try
            Dim sSql As String = ""
            ' Tables are checked in this order and the search stops at the first match, so the
            ' order decides which table is reported.
            Dim Tabelle() As String = {"dt_offven_tran", "dt_offven_rows", "dt_ordven_tran", "dt_ordven_rows", "elrelin_allven_tran", "dt_allven_tran", "dt_allven_rows", "dt_ddtven_tran", "dt_ddtven_rows", "dt_fatven_tran", "dt_fatven_rows"}

            For Each Tabella As String In Tabelle
                sSql = "SELECT COUNT(*) FROM " & Tabella & " WHERE PROMOZIONE=" & ChiaveDettaglio
                ' ExecuteScalar returns an Object; comparing it with 0 relies on Visual Basic's
                ' late-bound numeric conversion.
                If New OdbcCommand(sSql, DBdata, DBDataTran).ExecuteScalar > 0 Then Return Tabella
            Next

            Return ""
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return CStr(False)
        End Try
    End Function

    ''' <summary>
    ''' Gets the promotion details that apply to the customer and product, then returns one campaign
    ''' per distinct ChiaveCampagna, in order of first appearance. Returns Nothing on error, as
    ''' opposed to an empty list when nothing applies.
    ''' </summary>
    Public Function RecuperaPromozioniDisponibili(ByRef DBData As OdbcConnection, TipoElemento As String, CategoriaElemento As String, ListeAppartenenza As String, CodiceElemento As String, ValiditaWeb As Boolean, Nazione As Integer, Validita As Integer, CodiceProdotto As String, Associazioni As String) As ArrayList
        Try
            Dim Allegati As ArrayList = RecuperaPromozioniDisponibiliDettagli(DBData, TipoElemento, CategoriaElemento, ListeAppartenenza, CodiceElemento, ValiditaWeb, Nazione, Validita, CodiceProdotto, Associazioni)


            Dim Chiavi As New HashSet(Of Integer)
            Dim Campagne As New ArrayList
            For Each Allegato As DettaglioCampagna In Allegati
                ' HashSet.Add returns False for a key it already holds. For example, details with
                ' campaigns 5, 5 and 8 lead to two campaign reads.
                If Chiavi.Add(Allegato.ChiaveCampagna) Then Campagne.Add(RecuperaCampagnaPromozionale(DBData, Allegato.ChiaveCampagna, True))
            Next

            Return Campagne
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

End Class
