' Deletes rows of a carrier rate list and copies rows from one list into another existing list or
' into a newly created one. Deletion reads the list's rows, drops those that match every filter
' given (destination type, destination code, control type, validity), and removes the header in
' dt_tarifvett_head only when no filter is set. Each copy selects rows from vl_tarifvett_rows with
' the same kind of filters, adjusts each price by a percentage or a fixed amount with the chosen
' rounding, and inserts the result into the target list. Overloads without a connection open their
' own, and the copy ones also own the transaction, committing or rolling back. Overloads that take
' DBdata/DBdataTran run inside the caller's transaction, log any error and report failure only
' through their return value.
Imports TelnoVan.TelnoVan
Imports System.Web

Partial Public Class FunzioniTariffeVettori

#Region "Declare"

#End Region

#Region "Delete"

    '10/03/2010 gestione cancellazione riga
    Function EliminaListino(ByRef DBdata As Odbc.OdbcConnection,
                            ByRef DBdataTran As Odbc.OdbcTransaction,
                            ByVal chiave As Integer,
                            ByVal tipodestinazione As FunzioniTariffeVettori.TipoDestinazione,
                            ByVal codicedestinazione As String,
                            ByVal tipocontrollo As FunzioniTariffeVettori.TipoControllo,
                            Validita As Integer) As Boolean
        ' The row list comes from RecuperaListaRigheTariffaVettore for the given list key, and
        ' each row is then judged on its own inside the loop.
        Dim righe As ArrayList
        Try
            righe = RecuperaListaRigheTariffaVettore(DBdata, DBdataTran, chiave)
            For Each riga As FunzioniTariffeVettori.RigaTariffaVettore In righe
                Dim eliminariga As Boolean = True
                ' Whole-list mode needs every filter at its neutral value: no destination type, a
                ' blank code, no control type and Validita zero or negative. In that mode each row
                ' is deleted without looking at its key or its fields.
                If tipodestinazione = TipoDestinazione.Nessuno AndAlso (codicedestinazione & "").Trim = "" AndAlso tipocontrollo = TipoControllo.Nessuno AndAlso Validita <= 0 Then
                    ' cancella tutta la tariffa
                    If Not EliminaRigaTariffaVettore(DBdata, DBdataTran, riga.Chiave) Then Throw New Exception("er_EliminaRiga")
                Else

                    ' In filtered mode a row with a blank key is never deleted, whatever its other
                    ' fields hold.
                    If (riga.Chiave & "").ToString.Trim <> "" Then
                        ' Each filter can only clear eliminariga. A filter left at its neutral
                        ' value changes nothing, and a set filter that differs from the row clears
                        ' it, so a row is deleted only when it matches every filter that was
                        ' given.
                        If tipodestinazione <> TipoDestinazione.Nessuno Then
                            If tipodestinazione <> riga.TipoDestinazione Then eliminariga = False
                        End If
                        ' Both codes are trimmed before the comparison, so a row code of " A1 "
                        ' matches a filter of "A1".
                        If (codicedestinazione & "").Trim <> "" Then
                            'Errore se la condizione è la stessa dell'eliminazione senza il codice destinazione
                            If (codicedestinazione & "").Trim <> (riga.CodDestinazione & "").Trim Then eliminariga = False
                        End If
                        If tipocontrollo <> TipoControllo.Nessuno Then
                            If tipocontrollo <> riga.TipoControllo Then eliminariga = False
                        End If
                    Else
                        'Non dovrebbero esserci righe vuote nella condizione unica se invece ci sono nelle altre tabelle delle tariffe
                        'può essere corretto. output dblist 122514
                        eliminariga = False
                    End If

                    ' The validity range is inclusive at both ends. With Validita 150, a row valid
                    ' from 100 to 200 stays a candidate, and a row valid from 160 to 200 is kept.
                    If Validita > 0 Then
                        If riga.validitaDa > Validita OrElse riga.ValiditaA < Validita Then eliminariga = False
                    End If

                    If eliminariga Then
                        ' A failed row delete throws, so the loop stops and the method returns
                        ' False. Rows already deleted stay deleted unless the caller rolls back
                        ' DBdataTran.
                        If Not EliminaRigaTariffaVettore(DBdata, DBdataTran, riga.Chiave) Then Throw New Exception("er_EliminaRiga")
                    End If
                End If
            Next
            'cancella per tipodestinazione, codicedestinazione, tipocontrollo di default è nessuno oppure validiatà è zero
            If (tipodestinazione = TipoDestinazione.Nessuno AndAlso (codicedestinazione & "").Trim = "" AndAlso tipocontrollo = TipoControllo.Nessuno AndAlso Validita = 0) Then
                ' The header is removed only when Validita is exactly 0 and the other filters are
                ' neutral, after all of its rows were deleted above.
                Dim wherelist As New Specialized.StringCollection
                wherelist.Add("CHIAVE=" & chiave)
                ' Any count other than one removed header record is treated as a failure and ends
                ' in the Catch.
                If Utility.DeleteRecord(DBdata, DBdataTran, "dt_tarifvett_head", wherelist, True) <> 1 Then Throw New Exception("er_DeleteRecord")
            End If

            Return True
        Catch ex As Exception
            ' Every failure is logged under the current user and turned into False, so no
            ' exception reaches the caller.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region ' Delete

#Region "Copy"

    Function ControllaCopiaInListinoEsistente(ByVal ChiaveListino As Integer, ByVal Validita As Integer, ByVal TipoDest As TipoDestinazione,
                                              ByVal CodDest As String, ByVal TipoContr As TipoControllo, ByVal ChiaveNuovoListino As Integer) As String
        ' This overload owns its connection, built from the company database string. The Finally
        ' closes it on both the success path and the error path.
        Dim cn As New Odbc.OdbcConnection
        Try
            cn.ConnectionString = Me.Login.DBAziendaString
            cn.Open()
            ' The overload below does the actual work; this one only adds connection handling and
            ' maps exceptions to an error code.
            Dim risultato As String = ControllaCopiaInListinoEsistente(cn, ChiaveListino, Validita, TipoDest, CodDest, TipoContr, ChiaveNuovoListino)
            cn.Close()
            Return risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "er_ControllaCopiaInListinoEsistente"
        Finally
            If cn.State <> ConnectionState.Closed Then cn.Close()
        End Try
    End Function

    Function ControllaCopiaInListinoEsistente(ByRef DBdata As Odbc.OdbcConnection, ByVal ChiaveListinoOrigine As Integer, ByVal Validita As Integer,
                                              ByVal TipoDest As TipoDestinazione, ByVal CodDest As String, ByVal TipoContr As TipoControllo,
                                              ByVal ChiaveNuovoListino As Integer) As String
        Try
            ' Rows with no company, or belonging to the logged-in company, are read. The list key
            ' is written into the text, while company and destination code go in as parameters.
            Dim stringasql As String = "SELECT * FROM vl_tarifvett_rows " &
                                    "WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) " &
                                    "AND CHIAVETARIFFA=" & ChiaveListinoOrigine
            ' The same inclusive validity test as in deletion is used here. A Validita of 0 is
            ' still applied, so it selects only rows whose range contains 0.
            stringasql &= " AND VALIDITADA<=" & Validita
            stringasql &= " AND VALIDITAA>=" & Validita
            If TipoDest <> TipoDestinazione.Nessuno Then stringasql = stringasql & " AND TIPODESTINAZIONE=" & CType(TipoDest, Integer)
            If ((CodDest & "").Trim <> "") Then stringasql &= " AND CODDESTINAZIONE=?"
            If TipoContr <> TipoControllo.Nessuno Then stringasql = stringasql & " AND TIPOCONTROLLO=" & CType(TipoContr, Integer)
            ' The adapter reads on the caller's connection without a transaction, so the
            ' connection must already be open.
            Dim cmd As New Odbc.OdbcDataAdapter(stringasql, DBdata)
            ' ODBC placeholders are positional, so the company parameter has to be added before
            ' the destination code, in the same order as the "?" marks in the SQL text.
            cmd.SelectCommand.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            If ((CodDest & "").Trim <> "") Then cmd.SelectCommand.Parameters.AddWithValue("@CODDESTINAZIONE", (CodDest & "").Trim)
            Dim dr As New DataTable
            cmd.Fill(dr)
            For Each r As DataRow In dr.Rows
                'Controlla se copiabile
                Dim risultato As String = ControllaUnivocoRigaTariffa(ChiaveNuovoListino, CType(r("TIPODESTINAZIONE"), TipoDestinazione), CType(r("CODDESTINAZIONE"), String), CType(r("VALIDITADA"), Integer), CType(r("VALIDITAA"), Integer), CType(r("TIPOCONTROLLO"), TipoControllo), CType(r("CHIAVE"), Integer), False)
                If risultato <> "" Then Return "at_validitacopialistino"
            Next
            ' An empty string means no clash was found, and that includes the case where no origin
            ' rows matched.
            Return ""
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Errors are reported with a code distinct from the clash warning, so callers can tell
            ' a failed check from a refused copy.
            Return "er_ControllaCopiaInListinoEsistente"
        End Try
    End Function


    Function CopiaListinoInListinoEsistente(ByVal ChiaveListinoOrigine As Integer, ByVal Validita As Integer,
                                    ByVal TipoDest As TipoDestinazione, ByVal CodDest As String,
                                    ByVal TipoContr As TipoControllo,
                                    ByVal ChiaveNuovoListino As Integer, ByVal VariazionePrezzo As Decimal,
                                    ByVal TipoVariazionePrezzo As FunzioniListini.TipoVariazionePrezzo,
                                    ByVal Arrotondamento As Arrotondamento,
                                    ByVal PosizioneDecimaleArrotondamento As Integer) As Boolean
        Dim cn As New Odbc.OdbcConnection
        Dim tran As Odbc.OdbcTransaction = Nothing
        Try
            cn.ConnectionString = Me.Login.DBAziendaString
            cn.Open()
            ' The transaction is opened before any insert, so either every copied row is committed
            ' or none is.
            tran = cn.BeginTransaction()
            ' A False result from the inner copy is turned into an exception that carries the
            ' origin key. It is then logged and rolled back in the Catch.
            If Not CopiaListinoInListinoEsistente(cn, tran, ChiaveListinoOrigine, Validita, TipoDest, CodDest, TipoContr, ChiaveNuovoListino, VariazionePrezzo, TipoVariazionePrezzo, Arrotondamento, PosizioneDecimaleArrotondamento) Then Throw New Exception("er_CopiaListinoInListinoEsistente_" & ChiaveListinoOrigine)
            tran.Commit()
            cn.Close()
            Return True
        Catch ex As Exception
            ' tran can still be Nothing if opening the connection failed, which is why it is
            ' tested before Rollback.
            If tran IsNot Nothing Then tran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If cn.State <> ConnectionState.Closed Then cn.Close()
        End Try
    End Function

    Function CopiaListinoInListinoEsistente(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, _
                                    ByVal ChiaveListinoOrigine As Integer, ByVal Validita As Integer, _
                                    ByVal TipoDest As TipoDestinazione, ByVal CodDest As String, _
                                    ByVal TipoContr As TipoControllo, _
                                    ByVal ChiaveNuovoListino As Integer, ByVal VariazionePrezzo As Decimal, _
                                    ByVal TipoVariazionePrezzo As FunzioniListini.TipoVariazionePrezzo,
                                    ByVal Arrotondamento As Arrotondamento,
                                    ByVal PosizioneDecimaleArrotondamento As Integer) As Boolean
        Try
            Dim stringasql As String = "SELECT * FROM vl_tarifvett_rows " & _
                                    "WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) " & _
                                    "AND CHIAVETARIFFA=" & ChiaveListinoOrigine
            stringasql &= " AND VALIDITADA<=" & Validita
            stringasql &= " AND VALIDITAA>=" & Validita
            If TipoDest <> TipoDestinazione.Nessuno Then stringasql = stringasql & " AND TIPODESTINAZIONE=" & CType(TipoDest, Integer)
            If ((CodDest & "").Trim <> "") Then stringasql &= " AND CODDESTINAZIONE=?"
            If TipoContr <> TipoControllo.Nessuno Then stringasql = stringasql & " AND TIPOCONTROLLO=" & CType(TipoContr, Integer)
            ' Here the command is bound to DBdataTran, so the read runs inside the same
            ' transaction as the inserts that follow.
            Dim cmd As New Odbc.OdbcCommand(stringasql, DBdata, DBdataTran)
            cmd.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            If ((CodDest & "").Trim <> "") Then cmd.Parameters.AddWithValue("@CODDESTINAZIONE", (CodDest & "").Trim)
            Dim dad As New Odbc.OdbcDataAdapter(cmd)
            Dim dsd As New DataTable
            dad.Fill(dsd)
            For Each r As DataRow In dsd.Rows
                ' The price starts as the stored value. If either the change type or the rounding
                ' mode matches none of the branches below, the row is copied with its price
                ' unchanged.
                Dim nuovoprezzo As Decimal = r("VALORE")
                'Calcolo nuovo prezzo
                If TipoVariazionePrezzo = FunzioniListini.TipoVariazionePrezzo.Percentuale Then
                    If Arrotondamento = Arrotondamento.Classico Then
                        ' Classico rounds half to even and PerDifetto rounds half toward zero.
                        ' For example, 2.355 at two decimals gives 2.36 here and 2.35 in the
                        ' PerDifetto branch. With VALORE 120 and a change of 10 percent, the
                        ' result is 120 + 1.2 * 10 = 132.
                        nuovoprezzo = Math.Round(r("VALORE") + ((r("VALORE") / 100) * VariazionePrezzo), PosizioneDecimaleArrotondamento, MidpointRounding.ToEven)
                    ElseIf Arrotondamento = Arrotondamento.PerDifetto Then
                        ' Worked number for a percentage change: VALORE 80 with a change of -25
                        ' gives 80 + 0.8 * -25 = 60.
                        nuovoprezzo = FunzioniListini.ArrotondaMetaVersoZero(r("VALORE") + ((r("VALORE") / 100) * VariazionePrezzo), PosizioneDecimaleArrotondamento)
                    End If
                ElseIf TipoVariazionePrezzo = FunzioniListini.TipoVariazionePrezzo.Valore Then
                    If Arrotondamento = Arrotondamento.Classico Then
                        ' Worked number for a fixed change: VALORE 12.335 plus 1 at two decimals
                        ' is 13.335, which rounds to 13.34, whereas the PerDifetto branch gives
                        ' 13.33.
                        nuovoprezzo = Math.Round(r("VALORE") + VariazionePrezzo, PosizioneDecimaleArrotondamento, MidpointRounding.ToEven)
                    ElseIf Arrotondamento = Arrotondamento.PerDifetto Then
                        nuovoprezzo = FunzioniListini.ArrotondaMetaVersoZero(r("VALORE") + VariazionePrezzo, PosizioneDecimaleArrotondamento)
                    End If
                End If

                ' Every field except the price is copied as read, including the tier number and
                ' the quantity threshold, into the existing list ChiaveNuovoListino. A failed
                ' insert stops the copy, and undoing the rows already inserted is left to the
                ' caller's transaction.
                If Not CreaRigaTariffaVettore(DBdata, DBdataTran, ChiaveNuovoListino, CType(r("TIPODESTINAZIONE"), TipoDestinazione), CType(r("CODDESTINAZIONE"), String), CType(r("VALIDITADA"), Integer), CType(r("VALIDITAA"), Integer), CType(r("TIPOCONTROLLO"), TipoControllo), CType(r("NUMEROSCAGLIONE"), Integer), CType(r("QTADA"), Decimal), nuovoprezzo, CType(r("TIPOVALORE"), TipoValore), CType(r("PREFERITO"), Boolean)) Then Throw New Exception("er_InserisciRiga_Dati")
            Next
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' No rollback happens here. The caller that owns DBdataTran decides whether the
            ' partial inserts are kept.
            Return False
        End Try
    End Function

    Function CopiaListino(ByVal ChiaveListinoOrigine As Integer, ByVal NuovaDescrizione As String, ByVal NuovaValuta As String, _
                          ByVal NuovoMagazzino As String, ByVal NuovoCodicefornitore As String, ByVal NuovoCodiceprodotto As String, _
                          ByVal NuovoTiporiga As TipoRigaCicloAttivo, ByVal VariazionePrezzo As Decimal, _
                          ByVal TipoVariazionePrezzo As FunzioniListini.TipoVariazionePrezzo,
                          ByVal Arrotondamento As Arrotondamento,
                          ByVal PosizioneDecimaleArrotondamento As Integer,
                          ByVal Validita As Integer, _
                          ByVal TipoDest As TipoDestinazione, ByVal CodDest As String, ByVal TipoContr As TipoControllo) As Integer
        Dim cn As New Odbc.OdbcConnection
        Dim tran As Odbc.OdbcTransaction = Nothing
        Try
            cn.ConnectionString = Me.Login.DBAziendaString
            cn.Open()
            tran = cn.BeginTransaction()
            Dim risultato As Integer = CopiaListino(cn, tran, ChiaveListinoOrigine, NuovaDescrizione, NuovaValuta, NuovoMagazzino, NuovoCodicefornitore, NuovoCodiceprodotto, NuovoTiporiga, VariazionePrezzo, TipoVariazionePrezzo, Arrotondamento, PosizioneDecimaleArrotondamento, Validita, TipoDest, CodDest, TipoContr)
            ' A non-positive result means the inner copy failed. The rollback then also discards
            ' the new header, if one was created.
            If risultato <= 0 Then
                tran.Rollback()
                Return risultato
            End If
            tran.Commit()
            cn.Close()
            Return risultato
        Catch ex As Exception
            If tran IsNot Nothing Then tran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            ' -1 signals an exception, the same value the inner overload returns on its own
            ' errors.
            Return -1
        Finally
            If cn.State <> ConnectionState.Closed Then cn.Close()
        End Try
    End Function

    Function CopiaListino(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction,
                          ByVal ChiaveListinoOrigine As Integer, ByVal NuovaDescrizione As String, ByVal NuovaValuta As String,
                          ByVal NuovoMagazzino As String, ByVal NuovoCodicefornitore As String, ByVal NuovoCodiceprodotto As String,
                          ByVal NuovoTiporiga As TipoRigaCicloAttivo, ByVal VariazionePrezzo As Decimal,
                          ByVal TipoVariazionePrezzo As FunzioniListini.TipoVariazionePrezzo,
                          ByVal Arrotondamento As Arrotondamento,
                          ByVal PosizioneDecimaleArrotondamento As Integer, ByVal Validita As Integer,
                          ByVal TipoDest As TipoDestinazione, ByVal CodDest As String, ByVal TipoContr As TipoControllo) As Integer
        Try
            ' The new header is created first, because every copied row must reference its key. A
            ' non-positive key aborts before any row is read.
            Dim chiave As Integer = CreaTariffaVettore(DBdata, DBdataTran, NuovaDescrizione, NuovaValuta, NuovoMagazzino, NuovoCodicefornitore, NuovoCodiceprodotto, NuovoTiporiga)
            If chiave <= 0 Then Throw New Exception("er_CreaListino")
            ' The row selection is the same as in CopiaListinoInListinoEsistente, but the target
            ' is the list just created rather than an existing one.
            Dim stringasql As String = "SELECT * FROM vl_tarifvett_rows " &
                                    "WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) " &
                                    "AND CHIAVETARIFFA=" & ChiaveListinoOrigine
            stringasql &= " AND VALIDITADA<=" & Validita
            stringasql &= " AND VALIDITAA>=" & Validita
            If TipoDest <> TipoDestinazione.Nessuno Then stringasql = stringasql & " AND TIPODESTINAZIONE=" & CType(TipoDest, Integer)
            If ((CodDest & "").Trim <> "") Then stringasql &= " AND CODDESTINAZIONE=?"
            If TipoContr <> TipoControllo.Nessuno Then stringasql = stringasql & " AND TIPOCONTROLLO=" & CType(TipoContr, Integer)
            Dim cmd As New Odbc.OdbcCommand(stringasql, DBdata, DBdataTran)
            cmd.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            If ((CodDest & "").Trim <> "") Then cmd.Parameters.AddWithValue("@CODDESTINAZIONE", (CodDest & "").Trim)
            Dim dad As New Odbc.OdbcDataAdapter(cmd)
            Dim dsd As New DataTable
            dad.Fill(dsd)
            Dim nuovoprezzo As Decimal = 0
            For Each r As DataRow In dsd.Rows
                ' The price is reset from the current row at the start of each pass, so nothing
                ' carries over from the previous row.
                nuovoprezzo = r("VALORE")
                'Calcolo nuovo prezzo
                If TipoVariazionePrezzo = FunzioniListini.TipoVariazionePrezzo.Percentuale Then
                    If Arrotondamento = Arrotondamento.Classico Then
                        nuovoprezzo = Math.Round(r("VALORE") + ((r("VALORE") / 100) * VariazionePrezzo), PosizioneDecimaleArrotondamento, MidpointRounding.ToEven)
                    ElseIf Arrotondamento = Arrotondamento.PerDifetto Then
                        nuovoprezzo = FunzioniListini.ArrotondaMetaVersoZero(r("VALORE") + ((r("VALORE") / 100) * VariazionePrezzo), PosizioneDecimaleArrotondamento)
                    End If
                ElseIf TipoVariazionePrezzo = FunzioniListini.TipoVariazionePrezzo.Valore Then
                    If Arrotondamento = Arrotondamento.Classico Then
                        nuovoprezzo = Math.Round(r("VALORE") + VariazionePrezzo, PosizioneDecimaleArrotondamento, MidpointRounding.ToEven)
                    ElseIf Arrotondamento = Arrotondamento.PerDifetto Then
                        nuovoprezzo = FunzioniListini.ArrotondaMetaVersoZero(r("VALORE") + VariazionePrezzo, PosizioneDecimaleArrotondamento)
                    End If
                End If
                ' Rows are inserted under the new key with the adjusted price. One failed insert
                ' makes the whole method return -1, even though the header was already created.
                If Not CreaRigaTariffaVettore(DBdata, DBdataTran, chiave, CType(r("TIPODESTINAZIONE"), TipoDestinazione), CType(r("CODDESTINAZIONE"), String), CType(r("VALIDITADA"), Integer), CType(r("VALIDITAA"), Integer), CType(r("TIPOCONTROLLO"), TipoControllo), CType(r("NUMEROSCAGLIONE"), Integer), CType(r("QTADA"), Decimal), nuovoprezzo, CType(r("TIPOVALORE"), TipoValore), CType(r("PREFERITO"), Boolean)) Then Throw New Exception("er_InserisciRiga_Dati")
            Next
            ' The new list's key is returned and is always positive, which the wrapper relies on
            ' to decide between commit and rollback.
            Return chiave
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

#End Region ' Copy

End Class
