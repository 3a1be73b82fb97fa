' Checks that a sales invoice or pro-forma number fits the date order of the other invoices that
' share its counter, and changes a header's row-grouping setting. The number check resolves the
' causale and reads its numbering layout to find where the progressive digits sit in the number.
' It then collects every causale that uses the same counter and queries dt_fatven_head twice: once
' for the highest progressive dated earlier in the year, once for the lowest dated later. The
' three AggiornaRaggruppamentoRigheTestata overloads all end in the one that takes a connection
' and a transaction; one opens its own transacted connection, one reuses the caller's connection
' with no transaction.
Imports System.Xml.Serialization
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniFattureVendita

    ''' <summary>
    ''' Returns True when NumeroFattura is not lower than any progressive dated earlier in the same
    ''' year and not higher than any dated later, so numbers follow dates. Invoices on the same date
    ''' are never compared, and equal numbers pass. Every error is logged and becomes False,
    ''' including a missing causale, an empty layout or a non-numeric number.
    ''' </summary>
    Public Function ControllaNumeroFatturaVenditaCorrettoConData(ByRef DBdata As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal NumeroFattura As String, ByVal DataFattura As Integer, ByVal CausaleVendita As String, ByVal PreFattura As Boolean) As Boolean

        Try

            Dim ResultBool As Boolean = False
            Dim Funzioni As New FunzioniAnagrafiche(Login)
            Dim FunzioniPW As New FunzioniPegasoWeb(Login)


            ' recupero la causale di vendita
            Dim CaVen As FunzioniAnagrafiche.CausaleVendita = Funzioni.RecuperaCausaleVendita(DBdata, DBDataTran, CausaleVendita)
            ' An unknown causale throws here; the Catch below turns it into False.
            If (CaVen.Codice Is Nothing OrElse CaVen.Codice.Trim = "") Then
                Throw New Exception("er_RecuperaCausaleVendita_" & CausaleVendita)
            End If

            ResultBool = True

            ' Pro-formas have their own numbering layout and are filtered by PREFATTURA further
            ' down.
            Dim tipoDoc As String = "FATVEN"
            If PreFattura Then
                tipoDoc = "PREFAT"
            End If

            ' The first value of the returned collection is the ordered list of parts that make up
            ' the number; with no parts the digits cannot be located.
            Dim ElencoCodici As ArrayList = FunzioniPW.recuperaConfNumDocDaCausale(DBdata, DBDataTran, tipoDoc, FunzioniAnagrafiche.TipoCausale.Vendita, CaVen.TipoCausale, CaVen.Codice).Values(0)
            If ElencoCodici.Count <= 0 Then
                Throw New Exception("er_recuperaConfNumDocDaCausale_" & tipoDoc)
            End If

            Dim ArrCodici As New ArrayList
            Dim PosizioneCodicePrecedente As Integer = 0
            Dim TipoOgg1 As String = ""

            Dim PosizioneCodice1 As Integer = 0
            Dim LunghezzaCodice1 As Integer = 0
            Dim CodiceSoloNumProg As Boolean = False

            ' Walks the parts in order until the first numeric one and adds up the lengths of the
            ' parts before it.
            For Each Cn As FunzioniPegasoWeb.confCodici In ElencoCodici

                Select Case Cn.tipo

                    Case FunzioniPegasoWeb.tipoConfCodici.numProg,
                            FunzioniPegasoWeb.tipoConfCodici.numAnnuale,
                            FunzioniPegasoWeb.tipoConfCodici.numSubordinato


                        ' The position is 0-based. Example: a 4-character part followed by a
                        ' 6-digit numProg gives position 4 and length 6, so "2024000123" yields
                        ' "000123", which parses to 123.
                        PosizioneCodice1 = PosizioneCodicePrecedente
                        LunghezzaCodice1 = Cn.lunghezza
                        TipoOgg1 = Cn.codice
                        Exit For
                    Case FunzioniPegasoWeb.tipoConfCodici.SoloNumProg
                        'non posso esserci solo anno e stringa
                        CodiceSoloNumProg = True
                        TipoOgg1 = Cn.codice
                        Exit For
                    Case Else
                        PosizioneCodicePrecedente = PosizioneCodicePrecedente + Cn.lunghezza
                        ' TipoOgg1 ends as the codice of the last part visited, which is the
                        ' numeric part's counter code when one is found.
                        TipoOgg1 = Cn.codice

                End Select
            Next


            Dim DescrCaus1 As String = Funzioni.RecuperaCausaliVenditaDaCodiceContatore(DBdata, DBDataTran, TipoOgg1, tipoDoc)

            If (DescrCaus1 Is Nothing OrElse DescrCaus1.Trim = "") Then
                Throw New Exception("er_RecuperaCausaliVenditaDaCodiceContatore_" & tipoDoc & "_" & TipoOgg1)
            End If

            ' Only rows with an empty STATO count, and only those belonging to the current company
            ' or to no company; quotes are doubled because values are concatenated into the SQL.
            Dim StrWhereNumeri1 As String = " WHERE (STATO IS NULL OR STATO='') AND (DITTA IS NULL OR DITTA='' OR DITTA='" & (Login.Azienda & "").Replace("'", "''") & "')"
            StrWhereNumeri1 &= " AND CAUSALE IN ('" & DescrCaus1.Replace("'", "''").Replace(",", "','") & "')"
            ' The year is the first four digits of the yyyymmdd integer, so 20240315 limits the
            ' range to 20240101 through 20241231.
            StrWhereNumeri1 &= " AND DATAFATTURA>=" & DataFattura.ToString.Substring(0, 4) & "0101 AND DATAFATTURA<=" & DataFattura.ToString.Substring(0, 4) & "1231"
            If PreFattura Then
                StrWhereNumeri1 &= " AND PREFATTURA=1"
            Else
                StrWhereNumeri1 &= " AND PREFATTURA=0"
            End If

            'questo giro e controllo precedenti


            Dim sSqlNumeri1 As String = "SELECT"
            If CodiceSoloNumProg Then
                sSqlNumeri1 &= " MAX(NUMEROFATTURA) "

            Else

                ' SQL SUBSTRING is 1-based while the position is 0-based, so position 4 with
                ' length 6 becomes SUBSTRING(NUMEROFATTURA,5,6).
                sSqlNumeri1 &= " MAX(SUBSTRING(NUMEROFATTURA," & PosizioneCodice1 + 1 & "," & LunghezzaCodice1 & ")) "
            End If


            sSqlNumeri1 &= "  FROM dt_fatven_head"
            sSqlNumeri1 &= StrWhereNumeri1
            'qui verifico le prec
            sSqlNumeri1 &= " AND DATAFATTURA <'" & DataFattura & "'"

            Dim objCommandNumeri1 As Odbc.OdbcCommand
            objCommandNumeri1 = New Odbc.OdbcCommand(sSqlNumeri1, DBdata)
            ' When the caller passes a transaction, the command is rebuilt so that it runs inside
            ' that transaction.
            If (Not DBDataTran Is Nothing) Then
                objCommandNumeri1 = New Odbc.OdbcCommand(sSqlNumeri1, DBdata, DBDataTran)

            End If
            ' Appending "" turns the result of an empty set (no earlier invoices) into "", which
            ' the checks below treat as nothing to compare.
            Dim NumeroMax1 As String = objCommandNumeri1.ExecuteScalar() & ""
            ' Both branches apply the same two tests; the other branch compares only the substring
            ' at PosizioneCodice1 with length LunghezzaCodice1.
            If CodiceSoloNumProg Then
                ' An earlier-dated invoice with a higher number means the entered number would
                ' break the order.
                If (NumeroMax1 <> "" AndAlso Integer.Parse(NumeroMax1) > Integer.Parse(NumeroFattura)) Then

                    Return False
                End If

                'altrimenti check sull'corrente

                sSqlNumeri1 = "SELECT MIN(NUMEROFATTURA) FROM dt_fatven_head"
                ' The query is rebuilt from the shared filter, this time taking the lowest value
                ' among later-dated invoices.
                sSqlNumeri1 &= StrWhereNumeri1
                'qui verifico le prec
                sSqlNumeri1 &= " AND DATAFATTURA >'" & DataFattura & "'"

                objCommandNumeri1 = New Odbc.OdbcCommand(sSqlNumeri1, DBdata)
                If (Not DBDataTran Is Nothing) Then
                    objCommandNumeri1 = New Odbc.OdbcCommand(sSqlNumeri1, DBdata, DBDataTran)
                End If
                Dim NumeroMin1 As String = objCommandNumeri1.ExecuteScalar() & ""
                ' If there are no later invoices, the number is accepted.
                If NumeroMin1 <> "" Then
                    'verifico se è minore dell'inserito
                    If (Integer.Parse(NumeroMin1) < Integer.Parse(NumeroFattura)) Then

                        Return False
                    End If
                    Return True
                    'altrimenti vado bene
                End If
                Return True
                'altrimenti vado bene

            Else

                'verifico se è maggiore dell'inserito
                If (NumeroMax1 <> "" AndAlso Integer.Parse(NumeroMax1) > Integer.Parse(NumeroFattura.Substring(PosizioneCodice1, LunghezzaCodice1))) Then

                    Return False
                End If
                'altrimenti check sull'corrente

                sSqlNumeri1 = "SELECT MIN(SUBSTRING(NUMEROFATTURA," & PosizioneCodice1 + 1 & "," & LunghezzaCodice1 & ")) FROM dt_fatven_head"
                ' Same filter, lowest substring value among invoices dated after DataFattura.
                sSqlNumeri1 &= StrWhereNumeri1
                'qui verifico le prec
                sSqlNumeri1 &= " AND DATAFATTURA >'" & DataFattura & "'"

                objCommandNumeri1 = New Odbc.OdbcCommand(sSqlNumeri1, DBdata)
                If (Not DBDataTran Is Nothing) Then
                    objCommandNumeri1 = New Odbc.OdbcCommand(sSqlNumeri1, DBdata, DBDataTran)
                End If
                Dim NumeroMin1 As String = objCommandNumeri1.ExecuteScalar() & ""
                ' Example: entered "2024000123" with a later invoice whose digits are 000120 gives
                ' 120 < 123, so the result is False.
                If NumeroMin1 <> "" Then
                    'verifico se è minore dell'inserito
                    If (Integer.Parse(NumeroMin1) < Integer.Parse(NumeroFattura.Substring(PosizioneCodice1, LunghezzaCodice1))) Then

                        Return False
                    End If
                    Return True
                    'altrimenti vado bene
                End If
                Return True
                'altrimenti vado bene
            End If


            Return ResultBool

        Catch ex As Exception
            ' Parse errors on non-numeric numbers also end here and return False.
            Call Utility.LogRecord(ex, Login.Utente)
            Return False

        End Try

    End Function


    ''' <summary>
    ''' Aggiorna il raggruppamento per la testata specificata
    ''' </summary>
    ''' <param name="Chiave"></param>
    ''' <param name="Raggruppamento"></param>
    ''' <param name="AggiornaTestata"></param>
    ''' <returns></returns>
    Public Function AggiornaRaggruppamentoRigheTestata(Chiave As Integer, Raggruppamento As RaggrupaRighe, AggiornaTestata As Boolean) As Boolean

        ' Uses its own connection to Login.DBAziendaString and a transaction, so the grouping
        ' update and the optional header recalculation commit or roll back together.
        Dim DBData As New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing

        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            'richiama la funzione (nella ds) che aggiorna il raggruppamento delle righe e torna a questa sub i prodotti REALMENTE presenti
            Dim Ret As Boolean = AggiornaRaggruppamentoRigheTestata(DBData, DBDataTran, Chiave, Raggruppamento, AggiornaTestata)

            'se è andato tutto bene esce, diversamente se non è possibile aggiornare scrive un messaggio e abbandona l'operazione
            If Not Ret Then Throw New Exception("er_AggiornaRaggruppamentoRigheTestata")

            ' Commit runs only when the inner overload reported success; otherwise the throw above
            ' leads to the rollback.
            DBDataTran.Commit()
            DBData.Close()

            Return True

        Catch ex As Exception
            Call Utility.LogRecord(ex, Login.Utente)
            ' The transaction is still Nothing if Open or BeginTransaction failed, so only then is
            ' the rollback skipped.
            If (DBDataTran IsNot Nothing) Then
                DBDataTran.Rollback()
            End If

            Return False

        Finally

            ' Closes the connection on every path, including after a rollback.
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If

        End Try

    End Function

    ''' <summary>
    ''' Aggiorna il raggruppamento per la testata specificata sul database dati scelto
    ''' </summary>
    ''' <param name="DBdata"></param>
    ''' <returns></returns>
    Public Function AggiornaRaggruppamentoRigheTestata(ByRef DBdata As Odbc.OdbcConnection, Chiave As Integer, Raggruppamento As RaggrupaRighe, AggiornaTestata As Boolean) As Boolean

        Try

            ' Passing Nothing runs the update and the header recalculation outside any
            ' transaction, on a connection that the caller opened and still owns.
            Dim DBdataTran As Odbc.OdbcTransaction = Nothing

            'richiama la funzione che aggiorna il raggruppamento delle righe e torna a questa sub i prodotti REALMENTE presenti
            Dim Ret As Boolean = AggiornaRaggruppamentoRigheTestata(DBdata, DBdataTran, Chiave, Raggruppamento, AggiornaTestata)

            'se è andato tutto bene esce, diversamente se non è possibile aggiornare scrive un messaggio e abbandona l'operazione
            Return Ret

        Catch ex As Exception
            Call Utility.LogRecord(ex, Login.Utente)
            Return False

        Finally

        End Try

    End Function

    ''' <summary>
    ''' Aggiorna il raggruppamento per la testata specificata sul database dati scelto
    ''' </summary>
    ''' <param name="DBdata"></param>
    ''' <returns></returns>
    Public Function AggiornaRaggruppamentoRigheTestata(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, Chiave As Integer, Raggruppamento As RaggrupaRighe, AggiornaTestata As Boolean) As Boolean

        Try

            'AGGIORNAMENTO DEL RAGGRUPPAMENTO DELLA TESTATA
            'UPDATE SET RAGGRUPPARIGHE = @RAGGRUPPARIGHE WHERE CHIAVE = @CHIAVE
            Dim cSQL As String = "UPDATE dt_fatven_head SET "
            ' Both values are concatenated straight into the statement text.
            cSQL &= "RAGGRUPPARIGHE = " & Raggruppamento
            cSQL &= " WHERE CHIAVE = " & Chiave

            ' The command is rebuilt with the transaction when one is passed, so it runs inside
            ' that transaction.
            Dim objCommand As Odbc.OdbcCommand = New Odbc.OdbcCommand(cSQL, DBdata)
            If (Not DBdataTran Is Nothing) Then
                objCommand = New Odbc.OdbcCommand(cSQL, DBdata, DBdataTran)
            End If

            'se non aggiorna nulla, segnala errore
            If objCommand.ExecuteNonQuery() <> 1 Then
                ' Zero affected rows (unknown key) or more than one both count as failure.
                Throw New Exception("er_AggiornaRaggruppamentoRigheTestata_" & Chiave)
            End If

            'se devo aggiornare anche i totali lo faccio
            If AggiornaTestata Then
                ' Recalculates the header on the same connection and transaction, with fixed
                ' flags, so in the transacted overload a failure here also undoes the grouping
                ' update.
                If Not AggiornaTestataFatturaVendita(DBdata, DBdataTran, Chiave, False, "aggiornaraggruppamentorighetestata", True, True, False, False) Then
                    Throw New Exception("er_AggiornaTestataFatturaVendita_" & Chiave)
                End If
            End If

            Return True

        Catch ex As Exception
            ' Errors are logged and reported as False; the transaction, if any, is left for the
            ' caller to roll back.
            Call Utility.LogRecord(ex, Login.Utente)
            Return False

        End Try

    End Function


End Class
