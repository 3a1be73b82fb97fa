' Updates and deletes existing sales-order rows in the dt_ordven_rows table. Each public method
' that takes plain values opens its own company-database connection and transaction. It then calls
' the overload of the same name that takes a connection and transaction, commits only when that
' overload returns True, and rolls back otherwise. The overloads that take a connection and
' transaction log their exceptions and return False instead of throwing. The wrappers turn that
' False back into an exception so their Catch block rolls back. Callers that pass their own
' connection and transaction therefore own the commit or rollback. ModificaRigaOrdineVendita_Dati
' rewrites every column of one row and merges the row's quantity/price variation state.
Imports System.Data.Odbc

Partial Public Class FunzioniOrdiniVendita

#Region " Dichiarazioni "

#End Region

#Region " Ordini Vendita "

    ''' <summary>
    ''' Reads the stored row and reads a days parameter over a separate connection. It then computes
    ''' the shipping and approval dates and builds one UPDATE that rewrites every listed column of
    ''' the row. It succeeds only if exactly one row is affected. Every failure is logged and
    ''' returns False; the caller's transaction is left for the caller to commit or roll back.
    ''' </summary>
    Private Function ModificaRigaOrdineVendita_Dati(ByRef DBdata As OdbcConnection,
                                                     ByRef DBdataTran As OdbcTransaction,
                                                      ByVal ChiaveRiga As Integer,
                                                      ByVal TipoRiga As TelnoVan.TelnoVan.TipoRigaCicloAttivo,
                                                      ByVal CodiceProdotto As String,
                                                      ByVal DataConsegnaRichiesta As Integer,
                                                      ByVal DataConsegnaConfermata As Integer,
                                                      ByVal UM As String,
                                                      ByVal Quantita As Decimal,
                                                      ByVal Prezzo As Decimal,
                                                      ByVal Sconto1 As Decimal,
                                                      ByVal Sconto2 As Decimal,
                                                      ByVal Sconto3 As Decimal,
                                                      ByVal Sconto4 As Decimal,
                                                      ByVal Sconto5 As Decimal,
                                                      ByVal Sconto6 As Decimal,
                                                      ByVal Sconto7 As Decimal,
                                                      ByVal Sconto8 As Decimal,
                                                      ByVal Sconto9 As Decimal,
                                                      ByVal ScontoNC As Decimal,
                                                      ByVal CodiceIva As String,
                                                      ByVal Riferimenti As String,
                                                      ByVal DataRiferimenti As Integer,
                                                      ByVal Capozona As String,
                                                      ByVal ProvvigioneCapozona As Decimal,
                                                      ByVal Agente As String,
                                                      ByVal ProvvigioneAgente As Decimal,
                                                      ByVal Negozio As String,
                                                      ByVal ProvvigioneNegozio As Decimal,
                                                      ByVal Magazzino As String,
                                                      ByVal Sollecito As Integer, ByVal Omaggio As Boolean,
                                                      ByVal DataAcquisizione As Integer,
                                                      ByVal DescProdotto As String,
                                                      ByVal Consorzio As String,
                                                      ByVal Associazione As String,
                                                      ByVal AreaManager As String,
                                                      ByVal VaTot As Decimal,
                                                      ByVal Cambio As Decimal,
                                                      ByVal VaTotVA As Decimal,
                                                      ByVal Promozione As Integer,
                                                      ByVal RicalcoloPrzNetto As Boolean,
                                                      ByVal dataDispR As Integer,
                                                      ByVal dataDispO As Integer,
                                                      ByVal DataConsegnaStampa As Integer,
                                                      ByVal UMVendita As String,
                                                      ByVal QuantitaVendita As Decimal,
                                                      ByVal PrezzoVendita As Decimal,
                                                      ByVal Commessa As String, ByVal Valuta As String, ByVal PrezzoNettoListino As Decimal) As Boolean

        ' A separate connection built from Login.DBString, outside the caller's transaction, used
        ' only for the parameter read below; the Finally block closes it.
        Dim DbArch As OdbcConnection = New OdbcConnection(Login.DBString)

        Try

            ' The row is read through the caller's transaction, so earlier changes made in that
            ' transaction are visible. Its stored quantity, price, discounts, Variazioni, first
            ' confirmed date and CodiceCliente drive the steps below. A Chiave of 0 or less is
            ' treated as not found.
            Dim objRigaOrdOrig As RigaOrdine = RecuperaRigaOrdineVendita(DBdata, DBdataTran, ChiaveRiga, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
            If objRigaOrdOrig.Chiave <= 0 Then
                Throw New Exception("Er_RecuperaRigaOrdineVendita_" & ChiaveRiga)
            End If


            ' Both start at 0, are handed to CalcolaDataSpedDataXAppr, and whatever values they
            ' hold afterwards are written to DATASPEDIZIONE and DATAXAPPR.
            Dim DataSped As Integer = 0
            Dim DataXAppr As Integer = 0

            ' Opened and closed around this single read, so the connection is not held while the
            ' UPDATE runs.
            DbArch.Open()
            Dim gg As String = Utility.GetParameter(DbArch, "GIORNIANTICIPODEFAULT", "GESTIONE", "GestionePegasoWeb", True)
            DbArch.Close()

            ' A blank or missing parameter becomes -1; otherwise the trimmed text is parsed, so "
            ' 3 " gives 3. Non-numeric text makes Integer.Parse throw, which ends in Return False.
            CalcolaDataSpedDataXAppr(DBdata, DBdataTran, DataSped, DataXAppr, DataConsegnaConfermata, DataConsegnaRichiesta, objRigaOrdOrig.CodiceCliente, If((gg & "").Trim = "", -1, Integer.Parse((gg & "").Trim)))


            ' Comment rows always store quantity 1, whatever was passed. This runs before the
            ' variation comparison, so a stored quantity other than 1 on a comment row counts as a
            ' quantity change.
            If TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.RigaCommentoEvidenziato OrElse TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.RigaCommento Then Quantita = 1

            ' Each decimal is rounded to 6 places, converted with the current culture, and its
            ' commas are replaced with dots, so the SQL always gets a dot separator. For example,
            ' 12,5 under an Italian culture becomes 12.5.
            Dim sSQL As String = "UPDATE dt_ordven_rows"
            sSQL &= " SET PWDATA=CURRENT_TIMESTAMP,"
            ' Audit columns record the database time, the logged-in user and the application tab
            ' for every update.
            sSQL &= " PWUTENTE='" & Login.Utente & "',"
            sSQL &= " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            sSQL &= " DATACONSEGNARICHIESTA=" & DataConsegnaRichiesta & ","
            sSQL &= " DATACONSEGNACONFERMATA=" & DataConsegnaConfermata & ","
            ' The first confirmed delivery date is written only while the stored one is not a
            ' valid date per Utility.IsDate, so once set it keeps its first value on later edits.
            If Utility.IsDate(objRigaOrdOrig.PrimaDataConsegnaConfermata) = False Then
                sSQL &= " PRIMADATACONSEGNACONFERMATA=" & DataConsegnaConfermata & ","
            End If
            sSQL &= " CODICEARTICOLO='" & Utility.ValidateString(CodiceProdotto & "") & "',"
            sSQL &= " DESCRIZIONEARTICOLO='" & Utility.ValidateString(DescProdotto & "") & "',"
            sSQL &= " UM='" & Utility.ValidateString(UM & "") & "',"
            sSQL &= " QUANTITA=" & Math.Round(Quantita, 6).ToString.Replace(",", ".") & ","
            sSQL &= " PREZZO=" & Math.Round(Prezzo, 6).ToString.Replace(",", ".") & ","
            sSQL &= " SCONTO1=" & Math.Round(Sconto1, 6).ToString.Replace(",", ".") & ","
            sSQL &= " SCONTO2=" & Math.Round(Sconto2, 6).ToString.Replace(",", ".") & ","
            sSQL &= " SCONTO3=" & Math.Round(Sconto3, 6).ToString.Replace(",", ".") & ","
            sSQL &= " SCONTO4=" & Math.Round(Sconto4, 6).ToString.Replace(",", ".") & ","
            sSQL &= " SCONTO5=" & Math.Round(Sconto5, 6).ToString.Replace(",", ".") & ","
            sSQL &= " SCONTO6=" & Math.Round(Sconto6, 6).ToString.Replace(",", ".") & ","
            sSQL &= " SCONTO7=" & Math.Round(Sconto7, 6).ToString.Replace(",", ".") & ","
            sSQL &= " SCONTO8=" & Math.Round(Sconto8, 6).ToString.Replace(",", ".") & ","
            sSQL &= " SCONTO9=" & Math.Round(Sconto9, 6).ToString.Replace(",", ".") & ","
            sSQL &= " SCONTONC=" & Math.Round(ScontoNC, 6).ToString.Replace(",", ".") & ","
            sSQL &= " MAGAZZINO='" & Utility.ValidateString(Magazzino & "") & "',"
            sSQL &= " CODICEIVA='" & Utility.ValidateString(CodiceIva & "") & "',"
            ' Client references are the only text passed through ValidateString with
            ' MatchType.Text; every other text field uses the default overload.
            sSQL &= " RIFERIMENTICLIENTE='" & Utility.ValidateString(Riferimenti & "", TelnoVan.TelnoVan.MatchType.Text) & "',"
            sSQL &= " DATARIFERIMENTICLIENTE=" & DataRiferimenti & ","
            sSQL &= " CAPOZONA='" & Utility.ValidateString(Capozona & "") & "',"
            sSQL &= " PROVVIGIONECAPOZONA=" & Math.Round(ProvvigioneCapozona, 6).ToString.Replace(",", ".") & ","
            sSQL &= " AGENTE='" & Utility.ValidateString(Agente & "") & "',"
            sSQL &= " PROVVIGIONEAGENTE=" & Math.Round(ProvvigioneAgente, 6).ToString.Replace(",", ".") & ","
            sSQL &= " NEGOZIO='" & Utility.ValidateString(Negozio & "") & "',"
            sSQL &= " PROVVIGIONENEGOZIO=" & Math.Round(ProvvigioneNegozio, 6).ToString.Replace(",", ".") & ","
            sSQL &= " SOLLECITO=" & Sollecito & " ,"
            sSQL &= " OMAGGIO=" & Utility.Convert_BooleanToInt(Omaggio) & ","
            sSQL &= " DATAACQUISIZIONE=" & DataAcquisizione & ","
            sSQL &= " DATASPEDIZIONE=" & DataSped & ","
            sSQL &= " DATAXAPPR=" & DataXAppr & ","
            sSQL &= " ASSOCIAZIONE='" & Utility.ValidateString(Associazione & "") & "',"
            sSQL &= " CONSORZIO='" & Utility.ValidateString(Consorzio & "") & "',"
            sSQL &= " AREAMANAGER='" & Utility.ValidateString(AreaManager & "") & "',"
            sSQL &= " VATOT=" & Math.Round(VaTot, 6).ToString.Replace(",", ".") & ","
            sSQL &= " CAMBIO=" & Math.Round(Cambio, 6).ToString.Replace(",", ".") & ","
            sSQL &= " VATOTVA=" & Math.Round(VaTotVA, 6).ToString.Replace(",", ".") & ","
            sSQL &= " PROMOZIONE=" & Promozione & ","
            sSQL &= " RICALCOLOPRZNETTO=" & Utility.Convert_BooleanToInt(RicalcoloPrzNetto) & ","
            sSQL &= " COMMESSA='" & Utility.ValidateString(Commessa & "") & "',"
            sSQL &= " DATADISPR=" & dataDispR & ","
            sSQL &= " DATADISPO=" & dataDispO & ","
            sSQL &= " DATACONSEGNASTAMPA=" & DataConsegnaStampa & ","
            sSQL &= " VALUTA='" & Utility.ValidateString(Valuta & "") & "',"


            ' Merges the stored variation state with this edit. From Nessuno, a quantity change
            ' gives Qta, a price or discount change gives Prezzo, and both give QtaPrezzo. Qta
            ' plus a price or discount change gives QtaPrezzo, and Prezzo plus a quantity change
            ' gives QtaPrezzo. Any other stored state is kept as is. The state only grows, so a
            ' row at Qta whose quantity is set back to the original stays Qta.
            Dim Variazioni As VariazioniOrdine = objRigaOrdOrig.Variazioni
            If Variazioni = VariazioniOrdine.Nessuno Then

                ' Compares the unrounded argument with the stored value, so a difference beyond
                ' the 6 decimals written can still count as a change.
                If objRigaOrdOrig.Quantita <> Quantita Then
                    Variazioni = VariazioniOrdine.Qta
                End If

                If objRigaOrdOrig.Prezzo <> Prezzo OrElse
                    objRigaOrdOrig.Sconto1 <> Sconto1 OrElse objRigaOrdOrig.Sconto2 <> Sconto2 OrElse objRigaOrdOrig.Sconto3 <> Sconto3 OrElse objRigaOrdOrig.Sconto4 <> Sconto4 OrElse objRigaOrdOrig.Sconto5 <> Sconto5 OrElse
                    objRigaOrdOrig.Sconto6 <> Sconto6 OrElse objRigaOrdOrig.Sconto7 <> Sconto7 OrElse objRigaOrdOrig.Sconto8 <> Sconto8 OrElse objRigaOrdOrig.Sconto9 <> Sconto9 OrElse
                     objRigaOrdOrig.ScontoNC <> ScontoNC Then

                    If Variazioni = VariazioniOrdine.Qta Then
                        Variazioni = VariazioniOrdine.QtaPrezzo
                    Else
                        Variazioni = VariazioniOrdine.Prezzo
                    End If

                End If

            ElseIf Variazioni = VariazioniOrdine.Qta Then

                If objRigaOrdOrig.Prezzo <> Prezzo OrElse
                    objRigaOrdOrig.Sconto1 <> Sconto1 OrElse objRigaOrdOrig.Sconto2 <> Sconto2 OrElse objRigaOrdOrig.Sconto3 <> Sconto3 OrElse objRigaOrdOrig.Sconto4 <> Sconto4 OrElse objRigaOrdOrig.Sconto5 <> Sconto5 OrElse
                    objRigaOrdOrig.Sconto6 <> Sconto6 OrElse objRigaOrdOrig.Sconto7 <> Sconto7 OrElse objRigaOrdOrig.Sconto8 <> Sconto8 OrElse objRigaOrdOrig.Sconto9 <> Sconto9 OrElse
                     objRigaOrdOrig.ScontoNC <> ScontoNC Then

                    Variazioni = VariazioniOrdine.QtaPrezzo

                End If

            ElseIf Variazioni = VariazioniOrdine.Prezzo Then

                If objRigaOrdOrig.Quantita <> Quantita Then
                    Variazioni = VariazioniOrdine.QtaPrezzo
                End If

            End If

            ' The enum is concatenated as its underlying number.
            sSQL &= " VARIAZIONI=" & Variazioni & ","
            ' Unlike the other text fields, UMVendita is not concatenated with an empty string
            ' before ValidateString.
            sSQL &= " UMVEN='" & Utility.ValidateString(UMVendita) & "',"
            sSQL &= " QTAVEN=" & Math.Round(QuantitaVendita, 6).ToString.Replace(",", ".") & ","
            sSQL &= " PRZVEN=" & Math.Round(PrezzoVendita, 6).ToString.Replace(",", ".") & ","
            ' This is the last SET item and has no trailing comma; a column added after it needs a
            ' comma appended here.
            sSQL &= " PRZNETTOLISTINO=" & Math.Round(PrezzoNettoListino, 6).ToString.Replace(",", ".")

            sSQL &= " WHERE CHIAVE=" & ChiaveRiga

            Dim DbCmd As OdbcCommand = New Odbc.OdbcCommand(sSQL, DBdata, DBdataTran)
            ' Zero affected rows (key not found) or more than one both throw, so the method
            ' returns False.
            If DbCmd.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_ModificaRigaOrdineVendita_Dati")
            End If

            Return True

        Catch ex As Exception
            ' No rollback happens here; the caller's transaction stays open for the caller to
            ' decide.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' Closes the parameter connection even if the read threw between Open and Close.
            If DbArch.State <> ConnectionState.Closed Then DbArch.Close()
        End Try

    End Function


#End Region

#Region "OrdiniBlindo"

    ''' <summary>
    ''' Overload by row key: it opens its own transaction, reads the row inside it, and changes only
    ''' the two delivery dates through the shared-transaction overload.
    ''' </summary>
    Public Function ModificaDataConsRigaOrdVendita(ByVal kRigaOrd As Integer, ByVal dataConsRich As Integer, ByVal dataConsConf As Integer) As Boolean

        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()

            ' Reads the row inside the same transaction that performs the update.
            Dim objRigaOrdOrig As RigaOrdine = RecuperaRigaOrdineVendita(DBData, DBDataTran, kRigaOrd, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
            If objRigaOrdOrig.Chiave <= 0 Then
                Throw New Exception("er_objRigaOrdOrig_" & kRigaOrd)
            End If
            ' A False result is turned into an exception so the Catch block rolls back.
            If Not ModificaDataConsRigaOrdVendita(DBData, DBDataTran, objRigaOrdOrig, dataConsRich, dataConsConf) Then
                Throw New Exception("er_ModificaDataConsRigaOrdVendita_" & objRigaOrdOrig.Chiave)
            End If

            ' Commits and closes on success; the Finally block closes the connection when an error
            ' path skips this.
            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' The transaction is Nothing when Open or BeginTransaction failed, so there is nothing
            ' to roll back.
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try

    End Function

    ''' <summary>
    ''' Overload for a row already loaded by the caller. No fresh read is done, so every field other
    ''' than the two dates is written back from the object as passed, replacing whatever the
    ''' database currently holds.
    ''' </summary>
    Public Function ModificaDataConsRigaOrdVendita(ByVal objRigaOrdOrig As RigaOrdine, ByVal dataConsRich As Integer, ByVal dataConsConf As Integer) As Boolean

        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()

            If Not ModificaDataConsRigaOrdVendita(DBData, DBDataTran, objRigaOrdOrig, dataConsRich, dataConsConf) Then
                Throw New Exception("er_ModificaDataConsRigaOrdVendita_" & objRigaOrdOrig.Chiave)
            End If

            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try

    End Function

    ''' <summary>
    ''' Resends every stored value of the row to ModificaRigaOrdineVendita unchanged, replacing only
    ''' the requested and confirmed delivery dates. The three False literals and the final 0 are
    ''' fixed positional arguments of that call. RicalcoloPrzNetto is passed through
    ''' Convert.ToBoolean.
    ''' </summary>
    Public Function ModificaDataConsRigaOrdVendita(ByRef dbData As OdbcConnection, ByRef dbDataTran As OdbcTransaction, ByVal objRigaOrdOrig As RigaOrdine, ByVal dataConsRich As Integer, ByVal dataConsConf As Integer) As Boolean

        Try

            If Not ModificaRigaOrdineVendita(dbData, dbDataTran, objRigaOrdOrig.Chiave, objRigaOrdOrig.Prodotto, dataConsRich,
                                      dataConsConf, objRigaOrdOrig.UnitaMisura, objRigaOrdOrig.Quantita, objRigaOrdOrig.Prezzo,
                                      objRigaOrdOrig.Sconto1, objRigaOrdOrig.Sconto2, objRigaOrdOrig.Sconto3, objRigaOrdOrig.Sconto4,
                                      objRigaOrdOrig.Sconto5, objRigaOrdOrig.Sconto6, objRigaOrdOrig.Sconto7, objRigaOrdOrig.Sconto8,
                                      objRigaOrdOrig.Sconto9, objRigaOrdOrig.ScontoNC, objRigaOrdOrig.CodiceIva, objRigaOrdOrig.Riferimenti,
                                      objRigaOrdOrig.DataRiferimenti, objRigaOrdOrig.Capozona, objRigaOrdOrig.ProvvigioneCapozona,
                                      objRigaOrdOrig.Agente, objRigaOrdOrig.ProvvigioneAgente, objRigaOrdOrig.Negozio, objRigaOrdOrig.ProvvigioneNegozio,
                                      objRigaOrdOrig.Magazzino, objRigaOrdOrig.Sollecito, objRigaOrdOrig.Omaggio, False, False, False, objRigaOrdOrig.DataAcquisizione, objRigaOrdOrig.DescrizioneProdotto,
                                      objRigaOrdOrig.Promozione, Convert.ToBoolean(objRigaOrdOrig.RicalcoloPrzNetto), objRigaOrdOrig.DataConsegnaStampa,
                                      objRigaOrdOrig.UMVendita, objRigaOrdOrig.QuantitaVendita, objRigaOrdOrig.PrezzoVendita, objRigaOrdOrig.Commessa, objRigaOrdOrig.Valuta, objRigaOrdOrig.PrezzoNettoListino, 0) Then
                ' This exception is caught just below, logged, and turned into False; the wrappers
                ' above then log again with their own message.
                Throw New Exception("er_ModificaRigaOrdineVendita_" & objRigaOrdOrig.Chiave)
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function


#End Region

#Region "OrdiniVendita"

    ''' <summary>
    ''' Sets the row's ESENTECONAI flag in its own transaction, using the same open, delegate,
    ''' commit and rollback pattern as the other wrappers.
    ''' </summary>
    Public Function ModificaEsenzioneConai(ByVal ChiaveRiga As Integer, ByVal Esente As Boolean) As Boolean

        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            If Not ModificaEsenzioneConai(DBData, DBDataTran, ChiaveRiga, Esente) Then
                Throw New Exception("er_ModificaEsenzioneConai_" & ChiaveRiga)
            End If

            DBDataTran.Commit()
            DBData.Close()

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try

    End Function

    ''' <summary>
    ''' Filters the flag update to the single key. Any SetFlag result other than 1 is treated as
    ''' failure, so a missing key returns False.
    ''' </summary>
    Public Function ModificaEsenzioneConai(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal ChiaveRiga As Integer, ByVal Esente As Boolean) As Boolean

        Try

            Dim whereExtra As New Specialized.StringCollection
            whereExtra.Add("CHIAVE = " & ChiaveRiga)
            If Utility.SetFlag(DBData, DBDataTran, "dt_ordven_rows", Esente, "ESENTECONAI", whereExtra) <> 1 Then
                Throw New Exception("er_ModificaEsenzioneConai_" & ChiaveRiga)
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Sets the ESENTECONAI flag on several rows in one transaction, so either all listed rows
    ''' change or none do.
    ''' </summary>
    Public Function ModificaEsenzioneConaiDaListaChiavi(ByVal ListaChiaviRighe As String, ByVal Esente As Boolean) As Boolean

        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            If Not ModificaEsenzioneConaiDaListaChiavi(DBData, DBDataTran, ListaChiaviRighe, Esente) Then
                Throw New Exception("er_ModificaEsenzioneConaiDaListaChiavi_" & ListaChiaviRighe)
            End If

            DBDataTran.Commit()
            DBData.Close()

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try

    End Function

    ''' <summary>
    ''' Expects a comma-separated list of row keys, for example "12, 14 ,15".
    ''' </summary>
    Public Function ModificaEsenzioneConaiDaListaChiavi(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal ListaChiaviRighe As String, ByVal Esente As Boolean) As Boolean

        Try

            Dim whereExtra As New Specialized.StringCollection
            Dim chiavi() As String = ListaChiaviRighe.Split(","c)
            For i As Integer = 0 To chiavi.Length - 1
                ' Each piece is trimmed, parsed as an invariant-culture integer and reformatted,
                ' so the IN list holds only integers: "12, 14 ,15" gives CHIAVE IN (12,14,15). An
                ' empty piece such as "12,,14" or a trailing comma makes Integer.Parse throw, and
                ' so does a Nothing list when Split is called; both end in False.
                ' NumberStyles.Integer also accepts a leading sign.
                chiavi(i) = Integer.Parse(chiavi(i).Trim, Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture).ToString(Globalization.CultureInfo.InvariantCulture)
            Next
            whereExtra.Add("CHIAVE IN (" & String.Join(",", chiavi) & ")")
            ' Any positive result is accepted, so the call succeeds when at least one of the
            ' listed keys matched, unlike the single-key overload which requires exactly 1.
            If Utility.SetFlag(DBData, DBDataTran, "dt_ordven_rows", Esente, "ESENTECONAI", whereExtra) <= 0 Then
                Throw New Exception("er_ModificaEsenzioneConaiDaListaChiavi_" & ListaChiaviRighe)
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Deletes a row using two connections, the company database and the archive database, each
    ''' with its own transaction, both handed to the inner overload.
    ''' </summary>
    Public Function EliminaRigaOrdineVendita(ByVal Chiave As Integer, ByVal AggiornaTestata As Boolean, ByVal AggiornaAvanzamentoTestataOfferta As Boolean) As Boolean

        Dim DBdata As New OdbcConnection()
        Dim DBdataTran As OdbcTransaction = Nothing
        Dim DBArchivio As New OdbcConnection()
        Dim DBArchivioTran As OdbcTransaction = Nothing


        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction


            DBArchivio.ConnectionString = Login.DBArchivioString
            DBArchivio.Open()
            DBArchivioTran = DBArchivio.BeginTransaction


            If Not EliminaRigaOrdineVendita(DBdata, DBdataTran, DBArchivio, DBArchivioTran, Chiave, AggiornaTestata, AggiornaAvanzamentoTestataOfferta) Then
                Throw New Exception("er_EliminaRigaOrdineVendita")
            End If

            ' The company transaction is set to Nothing right after its commit. If the archive
            ' commit then throws, the Catch block skips the already-committed company transaction
            ' and rolls back only the archive.
            DBdataTran.Commit()
            DBdataTran = Nothing
            DBArchivioTran.Commit()

            DBdata.Close()
            DBArchivio.Close()

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Either transaction may still be Nothing if its connection failed to open before
            ' BeginTransaction.
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            If DBArchivioTran IsNot Nothing Then DBArchivioTran.Rollback()
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
            If DBArchivio.State <> ConnectionState.Closed Then DBArchivio.Close()
        End Try

    End Function


    ''' <summary>
    ''' Inner delete by key: it loads the row through the caller's company transaction and hands it
    ''' to the EliminaRigaOrdineVendita overload that takes a RigaOrdine, with both connections,
    ''' both transactions and the two update flags.
    ''' </summary>
    Public Function EliminaRigaOrdineVendita(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef DBArchivio As OdbcConnection, ByRef DBArchivioTran As OdbcTransaction, ByVal ChiaveRiga As Integer, ByVal AggiornaTestata As Boolean, ByVal AggiornaAvanzamentoTestataOfferta As Boolean) As Boolean

        Dim objRiga As RigaOrdine

        Try

            ' Passes True as the fourth argument to RecuperaRigaOrdineVendita, whereas the update
            ' paths in this class pass False.
            objRiga = RecuperaRigaOrdineVendita(DBdata, DBdataTran, ChiaveRiga, True, FunzioniCommenti.ModalitaRestituzioneNota.Html)
            If objRiga.Chiave <= 0 Then
                Throw New Exception("er_RecuperaRigaOrdineVendita_" & ChiaveRiga)
            End If

            ' A False result from the row-object overload is turned into an exception, so this
            ' method logs and returns False and leaves both transactions to the caller.
            If Not EliminaRigaOrdineVendita(DBdata, DBdataTran, DBArchivio, DBArchivioTran, objRiga, AggiornaTestata, AggiornaAvanzamentoTestataOfferta) Then
                Throw New Exception("er_EliminaRigaOrdineVendita")
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function


#End Region

End Class
