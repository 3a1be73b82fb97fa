' Updates, deletes and cancels promotional campaigns, checks that a campaign code is not already
' used, and fills a campaign detail from a data row. Several operations come in pairs. One
' overload opens its own ODBC connection from Login.DBAziendaString, and for delete and cancel
' also a transaction. It then hands the work to an overload that takes an open connection. That
' overload runs the SQL steps in order, logs any exception and returns False, so the outer
' overload commits only on True and rolls back otherwise. ModificaCampagna exists only in the
' transactional form, so its caller must commit or roll back.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Partial Public Class FunzioniCampagnePromozionali

    ''' <summary>
    ''' Writes the new header values to dt_promo, creates or updates the campaign's dt_urlrewrite
    ''' row, and copies validity and nation to every dt_promo_dett row of the campaign. Everything
    ''' runs inside the caller's transaction. On False the caller must roll back, because the
    ''' statements already executed are not undone here.
    ''' </summary>
    Public Function ModificaCampagna(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ChiaveCampagna As Integer, Descrizione As String, _
                                     ValiditaDa As Integer, ValiditaA As Integer, ValiditaWebDa As Integer, ValiditaWebA As Integer, _
                                     MultiLingua As Boolean, UrlRewrite As String, DescrizioniInLingua As ArrayList, Nazione As Integer, InsDescPromo As Boolean) As Boolean
        Try
            If MultiLingua Then
                ' Language values are saved first. The "IT" entry then replaces Descrizione, so
                ' dt_promo stores the Italian text. If there is no "IT" entry, the Descrizione
                ' passed in is kept.
                Dim objLingue As New FunzioniLingue(Login)
                If Not objLingue.ModificaValore(DBdata, DBdataTran, "dt_promo_desc", DescrizioniInLingua, True) Then Throw New Exception("er_ModificaValore")

                For Each objLingua As FunzioniLingue.StrutturaLingua In DescrizioniInLingua
                    If objLingua.Lingua = "IT" Then
                        Descrizione = objLingua.Valore
                    End If
                Next

            End If

            Dim StrSQL As String = "UPDATE dt_promo"
            StrSQL += " SET PWDATA=CURRENT_TIMESTAMP,"
            ' ODBC binds "?" markers by position, not by name. The parameters added below must
            ' follow the marker order: PWUTENTE, then PWPROGRAMMA.
            StrSQL += " PWUTENTE=?,"
            StrSQL += " PWPROGRAMMA=?,"
            ' Appending "" turns a Nothing description into an empty string before validation.
            ' Text values are inlined after Utility.ValidateString, and integers are inlined
            ' directly.
            StrSQL += " DESCRIZIONE='" & Utility.ValidateString(Descrizione & "", MatchType.Generic) & "',"
            StrSQL += " VALIDITADA=" & ValiditaDa & ","
            StrSQL += " VALIDITAA=" & ValiditaA & ","
            StrSQL += " VALIDITAWEBDA=" & ValiditaWebDa & ","
            StrSQL += " VALIDITAWEBA=" & ValiditaWebA & ","
            StrSQL += " URLREWRITE='" & Utility.ValidateString(UrlRewrite, MatchType.Generic) & "',"
            StrSQL += " NAZIONE=" & Nazione & ","
            StrSQL += " INSDESCPROMO=" & Utility.Convert_BooleanToInt(InsDescPromo)

            StrSQL += " WHERE CHIAVE=" & ChiaveCampagna
            Dim Cmd As New OdbcCommand(StrSQL, DBdata, DBdataTran)
            Cmd.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
            Cmd.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            ' Exactly one row must change. Zero means no campaign has this key, and that case is
            ' treated as a failure.
            If Cmd.ExecuteNonQuery <> 1 Then Throw New Exception("er_ModificaCampagna")

            ' aggiornamento url rewrite -- 
            If UrlRewrite <> "" Then
                ' CODICE holds the campaign key as text, so it is quoted. Example: key 15 is
                ' matched as CODICE='15' among rows with TIPOCODICE 'X'.
                StrSQL = "SELECT COUNT(*) FROM dt_urlrewrite WHERE TIPOCODICE='X' AND CODICE='" & ChiaveCampagna & "'"
                Cmd = New OdbcCommand(StrSQL, DBdata, DBdataTran)
                If Cmd.ExecuteScalar > 0 Then
                    StrSQL = "SELECT COUNT(*) FROM dt_urlrewrite WHERE TIPOCODICE='X' AND CODICE='" & ChiaveCampagna & "' AND URLREWRITE='" & Utility.ValidateString(UrlRewrite, MatchType.Generic) & "'"
                    Cmd = New OdbcCommand(StrSQL, DBdata, DBdataTran)
                    ' If the stored URL already equals the new one, nothing is written. If it
                    ' differs, the URL is replaced and CONFERMATO is reset to 'false'.
                    If Not (Cmd.ExecuteScalar > 0) Then
                        StrSQL = "UPDATE dt_urlrewrite SET CONFERMATO='false',URLREWRITE='" & Utility.ValidateString(UrlRewrite, MatchType.Generic) & "' WHERE TIPOCODICE='X' AND CODICE='" & ChiaveCampagna & "'"
                        Cmd = New OdbcCommand(StrSQL, DBdata, DBdataTran)
                        If Not Cmd.ExecuteNonQuery > 0 Then
                            Throw New Exception("er_inser")
                        End If
                    End If
                Else
                    ' No row exists yet for this campaign, so one is inserted unconfirmed. DITTA,
                    ' taken from Login.Azienda, is the only bound parameter.
                    StrSQL = "INSERT INTO dt_urlrewrite"
                    StrSQL += " (INUSE,USERINUSE,PRGINUSE,PWUTENTE,PWPROGRAMMA,DITTA,STATO,TIPOCODICE,CODICE,URLREWRITE,CONFERMATO) VALUES"
                    StrSQL += " (0,'','','','',?,'','X','" & ChiaveCampagna & "','" & Utility.ValidateString(UrlRewrite, MatchType.Generic) & "','false')"
                    Cmd = New OdbcCommand(StrSQL, DBdata, DBdataTran)
                    Cmd.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
                    If Cmd.ExecuteNonQuery <> 1 Then Throw New Exception("er_inser")
                End If
            End If


            StrSQL = "UPDATE dt_promo_dett"
            StrSQL += " SET PWDATA=CURRENT_TIMESTAMP,"
            StrSQL += " PWUTENTE=?,"
            StrSQL += " PWPROGRAMMA=?,"
            StrSQL += " VALIDITADA=" & ValiditaDa & ","
            StrSQL += " VALIDITAA=" & ValiditaA & ","
            StrSQL += " VALIDITAWEBDA=" & ValiditaWebDa & ","
            StrSQL += " VALIDITAWEBA=" & ValiditaWebA & ","
            StrSQL += " NAZIONE=" & Nazione

            StrSQL += " WHERE CHIAVECAMPAGNA=" & ChiaveCampagna
            Cmd = New OdbcCommand(StrSQL, DBdata, DBdataTran)
            Cmd.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
            Cmd.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            ' A campaign may have no detail rows, so zero updated rows is accepted. Only a
            ' negative count raises an error.
            If Cmd.ExecuteNonQuery < 0 Then Throw New Exception("er_UPDATE_dt_promo_dett")

            If MultiLingua Then
                Dim objLingue As New FunzioniLingue(Login)
                If Not objLingue.ModificaValore(DBdata, DBdataTran, "dt_promo_desc", DescrizioniInLingua, True) Then Throw New Exception("er_ModificaValore")
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Opens a dedicated connection for the check and closes it on every path. Because errors also
    ''' return False, False can mean either that the code is taken or that the check failed.
    ''' </summary>
    Public Function ControllaCodiceCampagnaUnivoco(CodiceCampagna As String, ChiaveCampagna As Integer) As Boolean
        Dim DBdata As New OdbcConnection(Login.DBAziendaString)
        Try
            DBdata.Open()
            Dim risultato As Boolean = ControllaCodiceCampagnaUnivoco(DBdata,
                                                                      CodiceCampagna, ChiaveCampagna)
            DBdata.Close()
            Return risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Counts dt_promo rows that have the same code. A non-zero ChiaveCampagna excludes that
    ''' campaign itself, so an existing record can keep its own code. Example: code "ABC" stored on
    ''' key 5; checking key 5 gives a count of 0 and returns True, while checking key 7 or key 0
    ''' gives a count of 1 and returns False.
    ''' </summary>
    Public Function ControllaCodiceCampagnaUnivoco(ByRef DBdata As OdbcConnection,
                                                   CodiceCampagna As String, ChiaveCampagna As Integer) As Boolean
        Try
            Dim StrSQL As String = "SELECT COUNT(*) FROM dt_promo " & _
                "WHERE CODICE='" & Utility.ValidateString(CodiceCampagna & "", MatchType.Generic) & "'"

            If ChiaveCampagna <> 0 Then StrSQL += " AND CHIAVE <> " & ChiaveCampagna

            Dim Cmd As New OdbcCommand(StrSQL, DBdata)
            ' A missing scalar is treated like a count of zero, which means the code is unique.
            Dim Valore As String = Cmd.ExecuteScalar
            If Not (Valore IsNot Nothing AndAlso
                Valore IsNot DBNull.Value) OrElse
                Integer.Parse(Valore) = 0 Then
                Return True
            End If
            Return False
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Wraps the delete in its own transaction. The transaction is rolled back if the inner
    ''' overload returns False or anything throws.
    ''' </summary>
    Public Function EliminaCampagna(ChiaveCampagna As Integer, MultiLingua As Boolean) As Boolean

        Using DBdata As New OdbcConnection(Login.DBAziendaString)
            Dim DBdataTran As OdbcTransaction = Nothing
            Try
                DBdata.Open()
                DBdataTran = DBdata.BeginTransaction
                If Not EliminaCampagna(DBdata,
                                       DBdataTran,
                                       ChiaveCampagna, MultiLingua) Then Throw New Exception("er_EliminaCampagna")
                DBdataTran.Commit()
                DBdata.Close()
                Return True
            Catch ex As Exception
                Utility.LogRecord(ex, Login.Utente)
                If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
                Return False
            Finally
                If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
            End Try
        End Using

    End Function
    ''' <summary>
    ''' Removes child data before the campaign row: details, then attachments, then multilingual
    ''' descriptions, and finally dt_promo. The first failing step throws and makes the method
    ''' return False.
    ''' </summary>
    Public Function EliminaCampagna(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ChiaveCampagna As Integer, MultiLingua As Boolean) As Boolean
        Try
            'Elimino i dettagli
            Dim ListaDettagli As ArrayList = RecuperaDettagliCampagna(DBdata, DBdataTran, ChiaveCampagna, False)
            Dim objDettaglio As DettaglioCampagna
            ' Each detail is deleted individually, and the failing key is put into the error text.
            For Each objDettaglio In ListaDettagli
                If Not EliminaDettaglioCampagna(DBdata, DBdataTran, objDettaglio.Chiave) Then Throw New Exception("er_EliminaDettaglioCampagna_" & objDettaglio.Chiave)
            Next

            'Elimino gli allegati
            Dim ListaAllegati As ArrayList = RecuperaAllegatiCampagna(DBdata, DBdataTran, ChiaveCampagna, MultiLingua, "", "")
            Dim objAllegato As AllegatoCampagna
            For Each objAllegato In ListaAllegati
                ' EliminaAllegato receives only the attachment key and the MultiLingua flag.
                ' Unlike the other steps, it is not given this connection or transaction.
                If Not EliminaAllegato(objAllegato.Chiave, MultiLingua) Then Throw New Exception("er_EliminaAllegato_" & objAllegato.Chiave)
            Next

            'elimina valori multilingua descrizione campagna
            If MultiLingua Then
                Dim objLingue As New FunzioniLingue(Login)
                If Not objLingue.EliminaValore(DBdata, DBdataTran, "dt_promo_desc", ChiaveCampagna, True) Then Throw New Exception("er_EliminaValore")
            End If

            ' The final delete must remove exactly one dt_promo row. Any other count is reported
            ' as a failure.
            If Utility.DeleteRecord(DBdata, DBdataTran, "dt_promo", _
                               New Specialized.StringCollection From {"CHIAVE=" & ChiaveCampagna}, True) <> 1 Then
                Throw New Exception("er_EliminaCampagna")
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs the cancellation in its own transaction. It commits only if every detail and the header
    ''' were cancelled.
    ''' </summary>
    Public Function AnnullaCampagna(ChiaveCampagna As Integer, MultiLingua As Boolean) As Boolean
        Using DBdata As New OdbcConnection(Login.DBAziendaString)
            Dim DBdataTran As OdbcTransaction = Nothing
            Try
                DBdata.Open()
                DBdataTran = DBdata.BeginTransaction
                If Not AnnullaCampagna(DBdata,
                                       DBdataTran,
                                       ChiaveCampagna, MultiLingua) Then
                    Throw New Exception("er_AnnullaCampagna_" & ChiaveCampagna)
                End If
                DBdataTran.Commit()
                DBdata.Close()
                Return True
            Catch ex As Exception
                If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
                Utility.LogRecord(ex, Login.Utente)
                Return False
            Finally
                If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
            End Try
        End Using
    End Function
    ''' <summary>
    ''' Cancels without deleting anything. Each detail goes through AnnullaDettaglioCampagna, then
    ''' the campaign's STATO is set to "A". Exactly one dt_promo row must be flagged.
    ''' </summary>
    Public Function AnnullaCampagna(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction,
                                  ChiaveCampagna As Integer, MultiLingua As Boolean) As Boolean
        Try
            'Elimino i dettagli
            Dim ListaDettagli As ArrayList = RecuperaDettagliCampagna(DBdata, DBdataTran, ChiaveCampagna, False)
            Dim objDettaglio As DettaglioCampagna
            For Each objDettaglio In ListaDettagli
                If Not AnnullaDettaglioCampagna(DBdata, DBdataTran, objDettaglio.Chiave) Then
                    Throw New Exception("er_AnnullaDettaglioCampagna_" & objDettaglio.Chiave)
                End If
            Next
            'Imposto lo stato annullato alla campagna
            If Utility.SetFlag(DBdata,
                                DBdataTran,
                                "dt_promo",
                                "A",
                                "STATO",
                                New Specialized.StringCollection From {"CHIAVE=" & ChiaveCampagna}) <> 1 Then
                Throw New Exception("er_AnnullaCampagna_" & ChiaveCampagna)
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Funzione per riempire la struttura della campagna promozionale con i dati
    ''' derivati dal database
    ''' </summary>
    ''' <param name="ListaGadgetInOmaggio">Gadget richiesti in omaggio per la campagna</param>
    ''' <param name="RigheDati">Valori da inserire nella struttura</param>
    ''' <returns>Struttura riempita, oppure struttura vuota se non ci riesce</returns>
    Public Function RiempiStrutturaDettaglioCampagna(ByRef RigheDati As IEnumerator(Of System.Data.DataRow), ByVal ListaGadgetInOmaggio As ArrayList) As DettaglioCampagna
        ' Reads only RigheDati.Current, so the caller must already have moved the enumerator onto
        ' a row with MoveNext. The gadget list comes from the argument, not from the row. Any
        ' conversion error is logged and Nothing is returned.
        Try
            Dim StructDettaglioCampagna As New DettaglioCampagna
            StructDettaglioCampagna.Chiave = RigheDati.Current("CHIAVE")
            StructDettaglioCampagna.ChiaveCampagna = RigheDati.Current("CHIAVECAMPAGNA")
            StructDettaglioCampagna.ChiaveDettaglio = RigheDati.Current("CHIAVEDETTAGLIO")
            StructDettaglioCampagna.TipoEntita = RigheDati.Current("TIPOENTITA")
            StructDettaglioCampagna.StrCodiciEntita = RigheDati.Current("CODICEENTITA")
            StructDettaglioCampagna.StrCategorieElemento = RigheDati.Current("CATEGORIAELEMENTO")
            StructDettaglioCampagna.ListaElementi = RigheDati.Current("LISTAELEMENTI")
            StructDettaglioCampagna.CodiceProdotto = RigheDati.Current("CODICEPRODOTTO")
            StructDettaglioCampagna.ValiditaDa = RigheDati.Current("VALIDITADA")
            StructDettaglioCampagna.ValiditaA = RigheDati.Current("VALIDITAA")
            StructDettaglioCampagna.ValiditaWebDa = RigheDati.Current("VALIDITAWEBDA")
            StructDettaglioCampagna.ValiditaWebA = RigheDati.Current("VALIDITAWEBA")

            StructDettaglioCampagna.Imballi = False
            ' IMBALLI defaults to False. It is parsed only when its trimmed text is not empty, so
            ' blank or null values give False. Text other than "True" or "False" makes
            ' Boolean.Parse throw, which ends in the Nothing result.
            If (RigheDati.Current("IMBALLI") & "").trim <> "" Then StructDettaglioCampagna.Imballi = Boolean.Parse(RigheDati.Current("IMBALLI") & "")
            StructDettaglioCampagna.NumeroScaglione = RigheDati.Current("NUMEROSCAGLIONE")
            StructDettaglioCampagna.QuantitaScaglione = RigheDati.Current("QUANTITASCAGLIONE")
            StructDettaglioCampagna.AzionePrezzo = RigheDati.Current("AZIONEPREZZO")
            StructDettaglioCampagna.PrezzoUnitario = RigheDati.Current("PREZZOUNITARIO")
            StructDettaglioCampagna.AzioneSconti = RigheDati.Current("AZIONESCONTI")
            StructDettaglioCampagna.Sconto1 = RigheDati.Current("SCONTO1")
            StructDettaglioCampagna.Sconto2 = RigheDati.Current("SCONTO2")
            StructDettaglioCampagna.Sconto3 = RigheDati.Current("SCONTO3")
            StructDettaglioCampagna.Sconto4 = RigheDati.Current("SCONTO4")
            StructDettaglioCampagna.Sconto5 = RigheDati.Current("SCONTO5")
            StructDettaglioCampagna.Sconto6 = RigheDati.Current("SCONTO6")
            StructDettaglioCampagna.Sconto7 = RigheDati.Current("SCONTO7")
            StructDettaglioCampagna.Sconto8 = RigheDati.Current("SCONTO8")
            StructDettaglioCampagna.Sconto9 = RigheDati.Current("SCONTO9")
            StructDettaglioCampagna.AzioneProAge = RigheDati.Current("AZIONEPROAGE")
            StructDettaglioCampagna.AzioneProCap = RigheDati.Current("AZIONEPROCAP")
            StructDettaglioCampagna.AzioneProNeg = RigheDati.Current("AZIONEPRONEG")
            StructDettaglioCampagna.ProvvigioneAgente = RigheDati.Current("PROVVIGIONEAGENTE")
            StructDettaglioCampagna.ProvvigioneCapozona = RigheDati.Current("PROVVIGIONECAPOZONA")
            StructDettaglioCampagna.ProvvigioneNegozio = RigheDati.Current("PROVVIGIONENEGOZIO")
            StructDettaglioCampagna.ListaGadgetInOmaggio = ListaGadgetInOmaggio
            ' Nazione and the association text are read last, after the gadget list from the
            ' argument has been attached.
            StructDettaglioCampagna.Nazione = RigheDati.Current("NAZIONE")
            StructDettaglioCampagna.StrAssociazioni = RigheDati.Current("ASSOCIAZIONI")
            Return StructDettaglioCampagna
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

End Class
