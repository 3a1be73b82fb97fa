' Releases a production order phase by rewriting its existing production programs and adding new
' ones from posted form fields, all inside one ODBC transaction on the company database.
' RilasciaOrdine reads the order and the phase keyed by the chiaveordine and chiavefase request
' values. It updates each program of the phase, inserts one program per posted plant row, then
' recalculates the order's progress. When the MODALITAELCO parameter is on, it also writes the
' planned start and end dates to a second database under its own transaction. On success or
' failure it sends the user to the search page or the order card, depending on the provenienza
' request value, and an error rolls back whatever transactions are still open.
Imports System.Data.Odbc
Partial Public Class OperazioniOrdine
    Inherits System.Web.UI.UserControl

    ''' <summary>
    ''' Expects Login, ListaParametri, FormatoDecimali and the request fields to be set. Every
    ''' failed lookup or write throws a coded message, so the single Catch handles all failures the
    ''' same way.
    ''' </summary>
    Private Sub RilasciaOrdine()
        Dim oCN As New OdbcConnection
        Dim oTrans As OdbcTransaction = Nothing
        Dim oCN2 As New OdbcConnection
        Dim oTrans2 As OdbcTransaction = Nothing
        ' Opened without a transaction on the same connection string, and passed together with oCN
        ' and oTrans to the program-editing calls below.
        Dim oCN6 As New OdbcConnection

        Try
            oCN.ConnectionString = Login.DBAziendaString
            oCN.Open()

            ' Every read and write on oCN from here until the commit runs inside oTrans, so a
            ' failure in any later step undoes the program edits and inserts together.
            oTrans = oCN.BeginTransaction()

            oCN6.ConnectionString = Login.DBAziendaString
            oCN6.Open()

            Dim oRecordOrdine As PWKernel.FunzioniOrdiniProduzione.OrdineProduzione = FunzioniOrdiniProduzione.RecuperaRigaOrdineProduzione(oCN, oTrans, Request("chiaveordine"), False, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.Nessuna)
            ' A non-positive key is how the lookup reports a missing order, and throwing here
            ' stops before any write.
            If oRecordOrdine.Chiave <= 0 Then
                Throw New Exception("er_RecuperaRigaOrdineProduzione")
            End If

            Dim oFase As PWKernel.FunzioniOrdiniProduzione.FasediProduzione = FunzioniOrdiniProduzione.RecuperaFasediProduzione(oCN, oTrans, Request("chiavefase"))
            If oFase.Chiave <= 0 Then
                Throw New Exception("er_RecuperaFasediProduzione")
            End If

            ' Each existing program of the phase is rewritten from form fields whose names end
            ' with that program's key, e.g. quantitaprog17 for the program with Chiave 17.
            Dim oListaProgrammi As ArrayList = FunzioniOrdiniProduzione.RecuperaProgrammaProduzioneDaChiaveFase(oCN, oTrans, oFase.Chiave)
            For Each oProgramma As PWKernel.FunzioniOrdiniProduzione.ProgrammaProduzione In oListaProgrammi
                Dim oDataInizioCompleta As DateTime = Date.MinValue
                Dim oDataFineCompleta As DateTime = Date.MinValue

                ' With USAOREPERPROGRAMMAZIONE true, start and end are built from date, hour and
                ' minute fields. Hours and minutes are left-padded, so hour "8" and minute "5"
                ' append "0805" to the yyyyMMdd date. A value that Boolean.Parse can't read throws
                ' and fails the whole release.
                If ListaParametri.ContainsKey("USAOREPERPROGRAMMAZIONE") AndAlso Boolean.Parse((ListaParametri("USAOREPERPROGRAMMAZIONE") & "").Trim) = True Then
                    oDataInizioCompleta = DateTime.ParseExact((Request("datainizioprodprog" & oProgramma.Chiave) & (Request("oreinizioprodprog" & oProgramma.Chiave) & "").PadLeft(2, "0") & (Request("minutiinizioprodprog" & oProgramma.Chiave) & "").PadLeft(2, "0")).Trim, "yyyyMMddHHmm", New System.Globalization.DateTimeFormatInfo)
                    oDataFineCompleta = oDataInizioCompleta
                    ' A missing or false PROGRAMMAPRODSINGOLAGIORNATA means the program may span
                    ' days, so a separate end date is read; otherwise the end stays equal to the
                    ' start.
                    If Not ListaParametri.ContainsKey("PROGRAMMAPRODSINGOLAGIORNATA") OrElse Boolean.Parse(ListaParametri("PROGRAMMAPRODSINGOLAGIORNATA")) = False Then
                        oDataFineCompleta = DateTime.ParseExact((Request("datafineprodprog" & oProgramma.Chiave) & (Request("orefineprodprog" & oProgramma.Chiave) & "").PadLeft(2, "0") & (Request("minutifineprodprog" & oProgramma.Chiave) & "").PadLeft(2, "0")).Trim, "yyyyMMddHHmm", New System.Globalization.DateTimeFormatInfo)
                    End If
                Else
                    ' Without hours, only the day is posted and the time of day comes from the
                    ' production calendar.
                    oDataInizioCompleta = DateTime.ParseExact((Request("datainizioprodprog" & oProgramma.Chiave) & "").Trim, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo)
                    oDataFineCompleta = oDataInizioCompleta
                    Dim oCalendario As New PWKernel.FunzioniCalendario(Login)
                    Dim oGiornoCalendario As PWKernel.FunzioniCalendario.GiornoCalendarioProduzione = oCalendario.RecuperaGiornoCalendarioProduzioneDaData(oCN, oTrans, oDataInizioCompleta.ToString("yyyyMMdd"), "")
                    ' Days with no working hours keep midnight for both start and end.
                    If oGiornoCalendario.OreLavorative > 0 Then
                        oDataInizioCompleta = oDataInizioCompleta.Add(oGiornoCalendario.OraInizio)
                        oDataFineCompleta = oDataFineCompleta.Add(oGiornoCalendario.OraFine)
                    End If
                    If Not ListaParametri.ContainsKey("PROGRAMMAPRODSINGOLAGIORNATA") OrElse Boolean.Parse(ListaParametri("PROGRAMMAPRODSINGOLAGIORNATA")) = False Then
                        ' For multi-day programs the end date is read from its own field and gets
                        ' the closing time of its own calendar day, not of the start day.
                        oDataFineCompleta = DateTime.ParseExact((Request("datafineprodprog" & oProgramma.Chiave) & "").Trim, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo)
                        oGiornoCalendario = oCalendario.RecuperaGiornoCalendarioProduzioneDaData(oCN, oTrans, oDataFineCompleta.ToString("yyyyMMdd"), "")
                        If oGiornoCalendario.OreLavorative > 0 Then
                            oDataFineCompleta = oDataFineCompleta.Add(oGiornoCalendario.OraFine)
                        End If
                    End If
                End If

                ' Commas become dots before parsing, so "12,5" and "12.5" reach the parser in the
                ' same form. A missing field makes Request return Nothing, and the Replace call
                ' then throws.
                Dim oQuantita As Decimal = Decimal.Parse(Request("quantitaprog" & oProgramma.Chiave).Replace(",", "."), FormatoDecimali)
                Dim oPersone As Decimal = Decimal.Parse(Request("numpersoneprog" & oProgramma.Chiave).Replace(",", "."), FormatoDecimali)
                Dim oStatoOrd As PWKernel.FunzioniOrdiniProduzione.StatoOrdineProduzione = oProgramma.StatoProgramma

                ' The state changes only when the quantity changes. Example with Quantita 100 and
                ' QuantitaVersata 40: a new quantity of 40 gives ImpegnatoVersato. A new quantity
                ' of 60 gives AvviatoSulCosto if QuantitaProdotta is above zero, else Pianificato.
                ' A new quantity of 30, below the versed amount, keeps the current state.
                If oProgramma.Quantita <> oQuantita Then
                    If oQuantita = oProgramma.QuantitaVersata Then
                        oProgramma.StatoProgramma = PWKernel.FunzioniOrdiniProduzione.StatoOrdineProduzione.ImpegnatoVersato
                    ElseIf oQuantita > oProgramma.QuantitaVersata Then
                        If oProgramma.QuantitaProdotta > 0 Then
                            oProgramma.StatoProgramma = PWKernel.FunzioniOrdiniProduzione.StatoOrdineProduzione.AvviatoSulCosto
                        Else
                            oProgramma.StatoProgramma = PWKernel.FunzioniOrdiniProduzione.StatoOrdineProduzione.Pianificato
                        End If
                    End If
                End If

                ' The program's own Impianto and Efficienza are passed back unchanged; only
                ' quantity, dates, people and state come from the form.
                If FunzioniOrdiniProduzione.ModificaProgrammaProduzione(oCN6, oCN, oTrans, oProgramma.Chiave, oQuantita, oDataInizioCompleta, oDataFineCompleta, oPersone, oProgramma.StatoProgramma, True, False, True, oProgramma.Impianto, oProgramma.Efficienza) = False Then
                    Throw New Exception("er_ModificaProgrammaProduzione")
                End If
            Next

            Dim oNumeroImpianti As Integer = 1
            ' A blank numeroimpianti still means one row, so the loop below always runs at least
            ' once. Fields for row i end with i, e.g. quantita1.
            If (Request("numeroimpianti") & "").Trim <> "" Then
                oNumeroImpianti = Integer.Parse(Request("numeroimpianti") & "")
            End If
            For i As Integer = 1 To oNumeroImpianti
                Dim oQuantita As Decimal = 0
                ' A blank quantity inserts the program with zero quantity rather than skipping the
                ' row.
                If (Request("quantita" & i) & "").Trim <> "" Then
                    oQuantita = Decimal.Parse(Request("quantita" & i).Replace(",", "."), FormatoDecimali)
                End If
                Dim oDataInizioCompleta As DateTime = Date.MinValue
                Dim oDataFineCompleta As DateTime = Date.MinValue
                If ListaParametri.ContainsKey("USAOREPERPROGRAMMAZIONE") AndAlso Boolean.Parse((ListaParametri("USAOREPERPROGRAMMAZIONE") & "").Trim) = True Then
                    oDataInizioCompleta = DateTime.ParseExact((Request("datainizioprod" & i) & (Request("oreinizioprod" & i) & "").PadLeft(2, "0") & (Request("minutiinizioprod" & i) & "").PadLeft(2, "0")).Trim, "yyyyMMddHHmm", New System.Globalization.DateTimeFormatInfo)
                    oDataFineCompleta = oDataInizioCompleta
                    If Not ListaParametri.ContainsKey("PROGRAMMAPRODSINGOLAGIORNATA") OrElse Boolean.Parse(ListaParametri("PROGRAMMAPRODSINGOLAGIORNATA")) = False Then
                        oDataFineCompleta = DateTime.ParseExact((Request("datafineprod" & i) & (Request("orefineprod" & i) & "").PadLeft(2, "0") & (Request("minutifineprod" & i) & "").PadLeft(2, "0")).Trim, "yyyyMMddHHmm", New System.Globalization.DateTimeFormatInfo)
                    Else
                        ' In single-day mode with hours, the end is the start date's field
                        ' combined with the end hour and minute fields.
                        oDataFineCompleta = DateTime.ParseExact((Request("datainizioprod" & i) & (Request("orefineprod" & i) & "").PadLeft(2, "0") & (Request("minutifineprod" & i) & "").PadLeft(2, "0")).Trim, "yyyyMMddHHmm", New System.Globalization.DateTimeFormatInfo)
                    End If
                Else
                    oDataInizioCompleta = DateTime.ParseExact((Request("datainizioprod" & i) & "").Trim, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo)
                    oDataFineCompleta = oDataInizioCompleta
                    Dim oCalendario As New PWKernel.FunzioniCalendario(Login)
                    Dim oGiornoCalendario As PWKernel.FunzioniCalendario.GiornoCalendarioProduzione = oCalendario.RecuperaGiornoCalendarioProduzioneDaData(oCN, oTrans, oDataInizioCompleta.ToString("yyyyMMdd"), "")
                    If oGiornoCalendario.OreLavorative > 0 Then
                        oDataInizioCompleta = oDataInizioCompleta.Add(oGiornoCalendario.OraInizio)
                        oDataFineCompleta = oDataFineCompleta.Add(oGiornoCalendario.OraFine)
                    End If
                    If Not ListaParametri.ContainsKey("PROGRAMMAPRODSINGOLAGIORNATA") OrElse Boolean.Parse(ListaParametri("PROGRAMMAPRODSINGOLAGIORNATA")) = False Then
                        oDataFineCompleta = DateTime.ParseExact((Request("datafineprod" & i) & "").Trim, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo)
                        oGiornoCalendario = oCalendario.RecuperaGiornoCalendarioProduzioneDaData(oCN, oTrans, oDataFineCompleta.ToString("yyyyMMdd"), "")
                        If oGiornoCalendario.OreLavorative > 0 Then
                            oDataFineCompleta = oDataFineCompleta.Add(oGiornoCalendario.OraFine)
                        End If
                    End If
                End If
                Dim oNumPersone As Decimal = Decimal.Parse(Request("numpersone" & i).Replace(",", "."), FormatoDecimali)
                ' New programs take product, unit, line and department from the order, and machine
                ' count and external-operation flag from the phase. They always start as
                ' Pianificato with efficiency 1.
                Dim oProgrammaAggiunto As Integer = FunzioniOrdiniProduzione.InserisciProgrammaProduzione(oCN6, oCN, oTrans, Request("chiaveordine"), Request("chiavefase"), oRecordOrdine.CodiceProdotto, oRecordOrdine.UnitaMisura,
                                                                                   oQuantita, (Request("impianto" & i) & "").Trim, oRecordOrdine.LineaProduzione, oRecordOrdine.Reparto, oDataInizioCompleta, oDataFineCompleta,
                                                                                   Request("turno" & i), oNumPersone, oFase.NumeroMacchine, "", oFase.OperazioneEsterna, PWKernel.FunzioniOrdiniProduzione.StatoOrdineProduzione.Pianificato, True, False, True, 1D)
                If oProgrammaAggiunto <= 0 Then
                    Throw New Exception("er_InserisciProgrammaProduzione")
                End If
            Next

            ' Runs after all edits and inserts, so the order's progress is computed from the
            ' updated program set inside the same transaction.
            If FunzioniOrdiniProduzione.AggiornaAvanzamentoOrdineProduzione(oCN6, oCN, oTrans, oRecordOrdine.Chiave, False) = False Then
                Throw New Exception("er_AggiornaAvanzamentoOrdineProduzione")
            End If

            ' The second-database update runs only when MODALITAELCO is true,
            ' ESCLUDIMAGAMODALITAELCO exists, and the order's trimmed warehouse code does not
            ' occur in that parameter's value.
            If ListaParametri.ContainsKey("MODALITAELCO") AndAlso Boolean.Parse(ListaParametri("MODALITAELCO")) = True Then
                If ListaParametri.ContainsKey("ESCLUDIMAGAMODALITAELCO") AndAlso Not ListaParametri("ESCLUDIMAGAMODALITAELCO").Contains((oRecordOrdine.Magazzino & "").Trim) Then
                    oCN2.ConnectionString = Login.DBAzienda2String
                    oCN2.Open()
                    oTrans2 = oCN2.BeginTransaction()
                    Dim oDataInizioPianificato As Integer = 0
                    Dim oDataFinePianificato As Integer = 0
                    Dim oQuantitaProva As Decimal = 0
                    ' Reads the programs of the whole order, not just this phase, through oTrans,
                    ' so the rows just written are included.
                    Dim oListaProgrammiPianificati As ArrayList = FunzioniOrdiniProduzione.RecuperaProgrammaProduzioneDaChiaveOrdine(oCN, oTrans, oRecordOrdine.Chiave)
                    For Each oProgrammaPianificato As PWKernel.FunzioniOrdiniProduzione.ProgrammaProduzione In oListaProgrammiPianificati
                        ' Dates are kept as yyyyMMdd integers, and the formatted strings are
                        ' converted to numbers when compared. The first program seeds the earliest
                        ' start and later ones can only lower it. The end accumulator starts at 0,
                        ' so the first end date always replaces it and the latest one wins. The
                        ' quantities of all programs are summed.
                        If oDataInizioPianificato = 0 Then
                            oDataInizioPianificato = oProgrammaPianificato.DataInizio.ToString("yyyyMMdd")
                        End If
                        If oProgrammaPianificato.DataInizio.ToString("yyyyMMdd") < oDataInizioPianificato Then
                            oDataInizioPianificato = oProgrammaPianificato.DataInizio.ToString("yyyyMMdd")
                        End If
                        If oProgrammaPianificato.DataFine.ToString("yyyyMMdd") > oDataFinePianificato Then
                            oDataFinePianificato = oProgrammaPianificato.DataFine.ToString("yyyyMMdd")
                        End If
                        oQuantitaProva += oProgrammaPianificato.Quantita
                    Next
                    ' Only order types "I" and "E" with a positive planned total are written. In
                    ' any other case the second transaction is opened and committed with no
                    ' statement run.
                    If oRecordOrdine.TipoOrdine = "I" AndAlso oQuantitaProva > 0 Then
                        Dim oSql As String = "UPDATE orpr200f"
                        oSql &= " SET STAPP='R',"
                        oSql &= " DAIEF=" & oDataInizioPianificato & ","
                        oSql &= " SETPI=" & Utility.WeekOfYear(oDataInizioPianificato) & ","
                        ' The year is the first four digits of the yyyyMMdd integer, and the week
                        ' comes from Utility.WeekOfYear on the same value.
                        oSql &= " ANNPI=" & oDataInizioPianificato.ToString.Substring(0, 4) & ","
                        ' If the planned quantity covers the order quantity, the end fields take
                        ' the latest program end; otherwise they repeat the earliest start.
                        If oQuantitaProva >= oRecordOrdine.Quantita Then
                            oSql &= " DAFEF=" & oDataFinePianificato & ","
                            oSql &= " SETPF=" & Utility.WeekOfYear(oDataFinePianificato) & ","
                            oSql &= " ANNPF=" & oDataFinePianificato.ToString.Substring(0, 4) & ","
                        Else
                            oSql &= " DAFEF=" & oDataInizioPianificato & ","
                            oSql &= " SETPF=" & Utility.WeekOfYear(oDataInizioPianificato) & ","
                            oSql &= " ANNPF=" & oDataInizioPianificato.ToString.Substring(0, 4) & ","
                        End If
                        ' Every SET branch ends with a comma, so this trim always removes the last
                        ' one before the WHERE clause is added.
                        If oSql.EndsWith(",") Then
                            oSql = oSql.Remove(oSql.Length - 1, 1)
                        End If
                        oSql &= " WHERE CDDIT=? AND CDORD=?"
                        Dim oCmd2 As New OdbcCommand(oSql, oCN2, oTrans2)
                        ' Company alias and order number are bound to positional ? placeholders,
                        ' so they must be added in the order the placeholders appear.
                        oCmd2.Parameters.AddWithValue("CDDIT", Login.AliasAzienda & "")
                        oCmd2.Parameters.AddWithValue("CDORD", oRecordOrdine.NumeroOrdine & "")
                        oCmd2.ExecuteNonQuery()

                        oSql = "UPDATE impr2a1l"
                        oSql &= " SET DASCI=" & oDataInizioPianificato
                        oSql &= " WHERE IMDIT=?"
                        oSql &= " AND CDORD=?"
                        oCmd2 = New OdbcCommand(oSql, oCN2, oTrans2)
                        oCmd2.Parameters.AddWithValue("IMDIT", Login.AliasAzienda & "")
                        oCmd2.Parameters.AddWithValue("CDORD", oRecordOrdine.NumeroOrdine & "")
                        oCmd2.ExecuteNonQuery()
                    ElseIf oRecordOrdine.TipoOrdine = "E" AndAlso oQuantitaProva > 0 Then
                        ' Same rule for type "E": a fully covered order also gets DACON set to the
                        ' latest end, while a partial one gets only DACEF, set to the earliest
                        ' start.
                        Dim oSql As String = "UPDATE orte200f"
                        oSql &= " SET STAPP='R',"
                        oSql &= " DIPRT=" & oDataInizioPianificato & ","
                        If oQuantitaProva >= oRecordOrdine.Quantita Then
                            oSql &= " DACEF=" & oDataFinePianificato & ","
                            oSql &= " DACON=" & oDataFinePianificato & ","
                        Else
                            oSql &= " DACEF=" & oDataInizioPianificato & ","
                        End If
                        If oSql.EndsWith(",") Then
                            oSql = oSql.Remove(oSql.Length - 1, 1)
                        End If
                        oSql &= " WHERE CDDIT=?"
                        oSql &= " AND CDORT=?"
                        Dim oCmd2 As New OdbcCommand(oSql, oCN2, oTrans2)
                        oCmd2.Parameters.AddWithValue("CDDIT", Login.AliasAzienda & "")
                        oCmd2.Parameters.AddWithValue("CDORT", oRecordOrdine.NumeroOrdine & "")
                        oCmd2.ExecuteNonQuery()

                        oSql = "UPDATE ortr2a5l"
                        oSql &= " SET DUTTE=" & oDataInizioPianificato
                        oSql &= " WHERE ORDIT=?"
                        oSql &= " AND CDORT=?"
                        oCmd2 = New OdbcCommand(oSql, oCN2, oTrans2)
                        oCmd2.Parameters.AddWithValue("ORDIT", Login.AliasAzienda & "")
                        oCmd2.Parameters.AddWithValue("CDORT", oRecordOrdine.NumeroOrdine & "")
                        oCmd2.ExecuteNonQuery()
                    End If

                    ' Setting the transaction to Nothing after commit keeps the Catch block from
                    ' rolling back work that is already committed.
                    oTrans2.Commit()
                    oTrans2 = Nothing
                    oCN2.Close()
                End If
            End If

            ' The main transaction commits only after the second-database step, so an error there
            ' also rolls back all program changes made on oCN.
            oTrans.Commit()
            oTrans = Nothing
            oCN.Close()

            oCN6.Close()

            ' provenienza decides whether the user returns to the order search or to the order
            ' card, with an ok_ or er_ message code.
            If (Request("provenienza") & "").Trim = "ricercaordine" Then
                VaiRicercaOrdine("ok_rilasciaordine")
            Else
                VaiSchedaOrdine("ok_rilasciaordine")
            End If

        Catch ex As Exception
            If (Request("provenienza") & "").Trim = "ricercaordine" Then
                VaiRicercaOrdine("er_rilasciaordine")
            Else
                VaiSchedaOrdine("er_rilasciaordine")
            End If
            ' Only transactions not yet committed are still non-Nothing here, so just those are
            ' rolled back before the exception is logged for the current user.
            If oTrans IsNot Nothing Then
                oTrans.Rollback()
            End If
            If oTrans2 IsNot Nothing Then
                oTrans2.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
        Finally
            ' Connections are closed by state, since any of the three may be unopened or already
            ' closed when an exception occurs.
            If oCN.State <> Data.ConnectionState.Closed Then
                oCN.Close()
            End If
            If oCN2.State <> Data.ConnectionState.Closed Then
                oCN2.Close()
            End If
            If oCN6.State <> Data.ConnectionState.Closed Then
                oCN6.Close()
            End If
        End Try
    End Sub

End Class
