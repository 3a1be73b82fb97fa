' Creates, edits, deletes and tracks the reversal progress of advance-payment rows on supplier
' invoices, all stored in the table dt_fatfor_racc. Most public operations come in pairs. One
' overload opens its own connection from Login.DBAziendaString, starts a transaction, calls the
' overload that takes DBdata and DBdataTran, then commits on success or rolls back on failure. The
' transactional overloads never commit or roll back themselves; they log the exception and return
' False or -1, and the caller must undo the transaction. InserisciRigaFatturaAcconto exists only
' in the transactional form. Row changes can be followed, in the same transaction, by a
' recalculation of the order header billing progress and of the invoice header totals.
Imports System.Math
Imports TelnoVan.TelnoVan
Imports System.Data.Odbc
Imports PWKernel.FunzioniAnagrafiche
Imports PWKernel.FunzioniOrdiniVendita
Imports System.Web
Imports System.IO
Imports PWKernel.FunzioniOrdiniAcquisto
Imports PWKernel.FunzioniSconto
Imports PWKernel.FunzioniMail
Imports PWKernel.FunzioniCommissioni
Imports System.Collections.Specialized
Imports PWKernel.FunzioniDistribuzioneSpeseAccessorie
Imports PWKernel.FunzioniOrdiniLiberiVendita
Imports PWKernel.FunzioniOrdiniContoLavoro
Imports PWKernel.FunzioniFattureVendita
Imports System.Data
Imports System.Xml.Serialization
Imports System.Runtime.Serialization.Formatters.Binary

Partial Public Class FunzioniFattureFornitore

    ''' <summary>
    ''' Creazione righe fattura acconto
    ''' </summary>
    ''' <param name="DBdata"></param>
    ''' <param name="DBdataTran"></param>
    ''' <param name="TestataFattura">Struttura testata fattura</param>
    ''' <param name="ChiaveOrdine">chiave ordine associato alla riga di fattura</param>
    ''' <param name="TipoOrdine">Tipo ordine</param>
    ''' <param name="Valore">Valore percentuale se TipoRiga=2</param>
    ''' <param name="TipoRiga">Tipo riga fattura: valore assoluto o percentuale sul totale ordine</param>
    ''' <param name="NumeroFattura">Numero fattura</param>
    ''' <param name="DataFattura">Data competenza fattura (yyyyMMdd)</param>
    ''' <param name="TipoElemento">Tipo elemento</param>
    ''' <param name="CodiceElemento">Codice elemento</param>
    ''' <param name="Nota">Nota riga fattura</param>
    ''' <param name="AggiornaTestataFattura"></param>
    ''' <param name="AggiornaAvanzamentoFatturazioneTestataOrdine">Flag aggiornamento campo AVANZAMENTOFATTURAZIONE testata ordine</param>
    ''' <param name="CodiceIva">Codice iva riga fattura</param>
    ''' <param name="ContoStd">Conto standard riga fattura</param>
    ''' <param name="CentroDiCosto">Centro di costo riga fattura</param>
    ''' <param name="VoceDiCosto">Voce di costo riga fattura</param>
    ''' <returns>Restituisce chiave riga inserita, -1 errore</returns>
    ''' <remarks></remarks>
    Public Function InserisciRigaFatturaAcconto(ByRef DBdata As OdbcConnection,
                                                ByRef DBdataTran As OdbcTransaction,
                                                ByVal TestataFattura As TestataFatturaFornitore,
                                                ByVal ChiaveOrdine As Integer,
                                                ByVal TipoOrdine As TipoOrdine,
                                                ByVal Valore As Double,
                                                ByVal TipoRiga As TipoRigaFatturaAcconto,
                                                ByVal NumeroFattura As String,
                                                ByVal DataFattura As Integer,
                                                ByVal TipoElemento As String,
                                                ByVal CodiceElemento As String,
                                                ByVal Nota As String,
                                                ByVal AggiornaTestataFattura As Boolean,
                                                ByVal AggiornaAvanzamentoFatturazioneTestataOrdine As Boolean,
                                                ByVal CodiceIva As String,
                                                ByVal ContoStd As String,
                                                ByVal CentroDiCosto As String,
                                                ByVal VoceDiCosto As String) As Integer

        ' Every failure inside this block, including the explicit Throw statements, ends in the
        ' Catch. There it is logged and turned into the return value -1. The caller's transaction
        ' is left open, and any statements already executed in it are not undone here.
        Try

            ' These helpers are built even when no order is linked. Only the one that matches
            ' TipoOrdine is used later, to read the order header and to refresh its billing
            ' progress.
            Dim GestioneOrdiniAcquisto As New FunzioniOrdiniAcquisto(Login)
            Dim GestioneOrdiniContoLavoro As New FunzioniOrdiniContoLavoro(Login)
            Dim GestionePW As New FunzioniPegasoWeb(Login)

            ' Empty headers stay in place when ChiaveOrdine is zero or negative. In that case
            ' their TotaleOrdine and Riferimenti are never read.
            Dim TestataOrdineAcquisto As New TestataOrdineAcquisto
            Dim TestataOrdineContoLavoro As New TestataOrdineContoLavoro

            'Recupero informazioni testata ordine
            If ChiaveOrdine > 0 AndAlso TipoOrdine = TipoOrdine.Acquisto Then
                ' A linked order must exist. A header that comes back with a key of zero or less
                ' aborts the insert before anything is written.
                TestataOrdineAcquisto = GestioneOrdiniAcquisto.RecuperaTestataOrdineAcquisto(DBdata, DBdataTran, ChiaveOrdine)
                If TestataOrdineAcquisto.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataOrdineAcquisto_" & ChiaveOrdine)
            ElseIf ChiaveOrdine > 0 AndAlso TipoOrdine = TipoOrdine.ContoLavoro Then
                TestataOrdineContoLavoro = GestioneOrdiniContoLavoro.RecuperaTestataOrdineContoLavoro(DBdata, DBdataTran, ChiaveOrdine)
                If TestataOrdineContoLavoro.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataOrdineContoLavoro_" & ChiaveOrdine)
            End If


            'Calcolo importo va
            Dim ValoreAssoluto As Double = 0
            ' ValoreAssoluto is the amount in the invoice's own currency terms. ValoreAssolutoVA
            ' is the same amount after dividing by the invoice exchange rate.
            Dim ValoreAssolutoVA As Double = 0

            ' For an absolute row, Valore is used as-is. For a percentage row, Valore is a
            ' percentage of the linked order total. For example, a total of 2500 with Valore 20
            ' gives 2500 * 20 / 100 = 500.
            Select Case TipoRiga
                Case TipoRigaFatturaAcconto.ValoreAssoluto
                    ValoreAssoluto = Valore
                Case TipoRigaFatturaAcconto.PercentualeSulTotale
                    ' A percentage row with no linked order, or with a TipoOrdine other than
                    ' Acquisto or ContoLavoro, leaves ValoreAssoluto at 0. No error is raised in
                    ' that case.
                    If ChiaveOrdine > 0 Then
                        Select Case TipoOrdine
                            Case TipoOrdine.Acquisto
                                ValoreAssoluto = TestataOrdineAcquisto.TotaleOrdine * Valore / 100
                            Case TipoOrdine.ContoLavoro
                                ValoreAssoluto = TestataOrdineContoLavoro.TotaleOrdine * Valore / 100
                        End Select
                    End If
            End Select

            'Calcolo importo vauta assoluto
            If TestataFattura.Cambio <> 0 Then
                ' The amount is divided by the rate. For example, 500 with Cambio 1.25 gives
                ' ValoreAssolutoVA 400. A rate of 0 is treated as no conversion, so the division
                ' by zero is avoided.
                ValoreAssolutoVA = ValoreAssoluto / TestataFattura.Cambio
            Else
                ValoreAssolutoVA = ValoreAssoluto
            End If

            'Calcolo conti di costo
            If Not GestionePW.CalcolaContiCont(DBdata, DBdataTran, TipoCausale.Acquisto, TipoRigaCicloAttivo.Totale, ContoStd, CentroDiCosto, VoceDiCosto, "", "", TestataFattura.Causale, False, False, (TestataFattura.CodiceElemento & "").Trim) Then
                ' Reached when CalcolaContiCont, called with the purchase causal type, the invoice
                ' causal and the invoice header's trimmed element code, reports failure. No row
                ' has been written yet at this point.
                Throw New Exception("er_CalcolaContiContRigaAcconto")
            End If

            ' This stays 0 if ChiaveOrdine is positive but TipoOrdine matches neither case below.
            ' The check after the insert then treats that as a failure.
            Dim ChiaveRiga As Integer = 0

            'Inserimento riga
            If ChiaveOrdine > 0 Then
                ' The two branches differ only in which order header supplies the Riferimenti text
                ' stored as RIFERIMENTICOMMESSE.
                Select Case TipoOrdine
                    Case TipoOrdine.Acquisto
                        ChiaveRiga = InserisciRigaFatturaAcconto_Dati(DBdata, DBdataTran,
                                                                      TestataFattura.Chiave, ChiaveOrdine, TipoOrdine, Valore, TipoRiga, ValoreAssoluto,
                                                                      NumeroFattura, DataFattura, TipoElemento, CodiceElemento,
                                                                      TestataOrdineAcquisto.Riferimenti, CodiceIva, ContoStd, CentroDiCosto, VoceDiCosto,
                                                                      TestataFattura.Valuta, TestataFattura.Cambio, ValoreAssolutoVA)
                    Case TipoOrdine.ContoLavoro
                        ChiaveRiga = InserisciRigaFatturaAcconto_Dati(DBdata, DBdataTran,
                                                                      TestataFattura.Chiave, ChiaveOrdine, TipoOrdine, Valore, TipoRiga, ValoreAssoluto,
                                                                      NumeroFattura, DataFattura, TipoElemento, CodiceElemento,
                                                                      TestataOrdineContoLavoro.Riferimenti, CodiceIva, ContoStd, CentroDiCosto, VoceDiCosto,
                                                                      TestataFattura.Valuta, TestataFattura.Cambio, ValoreAssolutoVA)
                End Select
            Else
                ' Without a linked order, the row is stored with an empty references text and with
                ' the ChiaveOrdine and TipoOrdine exactly as received.
                ChiaveRiga = InserisciRigaFatturaAcconto_Dati(DBdata, DBdataTran,
                                                              TestataFattura.Chiave, ChiaveOrdine, TipoOrdine, Valore, TipoRiga, ValoreAssoluto,
                                                              NumeroFattura, DataFattura, TipoElemento, CodiceElemento,
                                                              "", CodiceIva, ContoStd, CentroDiCosto, VoceDiCosto,
                                                              TestataFattura.Valuta, TestataFattura.Cambio, ValoreAssolutoVA)
            End If

            ' InserisciRigaFatturaAcconto_Dati returns -1 on its own failure, so any non-positive
            ' key means the row was not written.
            If ChiaveRiga <= 0 Then
                Throw New Exception("er_InserisciRigaFatturaAcconto_Dati")
            End If

            'Inserimento nota di riga
            If (Nota & "").Trim <> "" Then
                ' A blank or Nothing note is skipped. Otherwise the note is attached to the new
                ' row key, with the RiportaSuFattura flag set to False.
                If Not InserisciNotaRigaFatturaAcconto(DBdata, DBdataTran, ChiaveRiga, Nota, False) Then
                    Throw New Exception("er_InserisciNotaRigaFatturaAcconto")
                End If
            End If

            'Aggiornamento avanzamento fatturazione ordine
            If AggiornaAvanzamentoFatturazioneTestataOrdine AndAlso ChiaveOrdine > 0 Then
                ' The order's billing progress is refreshed after the row exists in the
                ' transaction. It is only refreshed when the caller asks for it and an order is
                ' linked.
                Select Case TipoOrdine
                    Case TipoOrdine.Acquisto
                        If Not GestioneOrdiniAcquisto.AggiornaAvanzamentoFatturazioneTestataOrdineAcquisto(DBdata, DBdataTran, ChiaveOrdine) Then
                            Throw New Exception("er_AggiornaAvanzamentoFatturazioneTestataOrdineAcquisto")
                        End If
                    Case TipoOrdine.ContoLavoro
                        If Not GestioneOrdiniContoLavoro.AggiornaAvanzamentoFatturazioneTestataOrdineContoLavoro(DBdata, DBdataTran, ChiaveOrdine) Then
                            Throw New Exception("er_AggiornaAvanzamentoFatturazioneTestataOrdineContoLavoro")
                        End If
                End Select
            End If

            'Aggiornamento totali testata fattura
            If AggiornaTestataFattura Then
                ' The invoice header totals are recalculated with the "inseriscirigaacconto" label
                ' and all four trailing flags set to True.
                If Not AggiornaTestataFatturaFornitore(DBdata, DBdataTran, TestataFattura.Chiave, True, "inseriscirigaacconto", True, True, True, True) Then
                    Throw New Exception("er_AggiornaTestataFatturaFornitore")
                End If
            End If

            ' The positive key generated for the new dt_fatfor_racc row.
            Return ChiaveRiga

        Catch ex As Exception
            ' Errors are logged under the current user; -1 tells the caller to roll back.
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try

    End Function

    ''' <summary>
    ''' Inserimento riga fattura acconto su PW - dt_fatfor_racc
    ''' </summary>
    ''' <returns>Restituisce chiave record inserito, -1 errore</returns>
    ''' <remarks></remarks>
    Private Function InserisciRigaFatturaAcconto_Dati(ByRef DBdata As OdbcConnection,
                                                      ByRef DBdataTran As OdbcTransaction,
                                                      ByVal ChiaveFattura As Integer,
                                                      ByVal ChiaveOrdine As Integer,
                                                      ByVal TipoOrdine As TipoOrdine,
                                                      ByVal Valore As Double,
                                                      ByVal TipoRiga As TipoRigaFatturaAcconto,
                                                      ByVal ValoreAssoluto As Double,
                                                      ByVal NumeroFattura As String,
                                                      ByVal DataFattura As Integer,
                                                      ByVal TipoElemento As String,
                                                      ByVal CodiceElemento As String,
                                                      ByVal RiferimentiCommesse As String,
                                                      ByVal CodiceIva As String,
                                                      ByVal ContoStd As String,
                                                      ByVal CentroDiCosto As String,
                                                      ByVal VoceDiCosto As String,
                                                      ByVal Valuta As String,
                                                      ByVal Cambio As Decimal,
                                                      ByVal ValoreAssolutoVA As Decimal) As Integer

        ' Writes one dt_fatfor_racc row with a new key and returns that key, or -1 on any failure.
        ' It does no business checks; InserisciRigaFatturaAcconto has already resolved the
        ' amounts, accounts and references.
        Try

            Dim Chiave As Integer = 1
            Dim Serial As String = ""

            Dim MyOdbcCommand As OdbcCommand
            Dim MyQuery As String

            ' The new key is the current maximum CHIAVE plus one, read inside the caller's
            ' transaction.
            MyQuery = "Select MAX(CHIAVE) FROM dt_fatfor_racc"
            MyOdbcCommand = New OdbcCommand(MyQuery, DBdata, DBdataTran)
            Serial = MyOdbcCommand.ExecuteScalar & ""

            ' On an empty table the scalar is DBNull, and appending "" turns it into an empty
            ' string. The key then keeps its starting value of 1.
            If Serial <> "" Then
                Chiave = Integer.Parse(Serial) + 1
            End If

            ' The column list and the VALUES list built below are matched purely by position.
            ' Adding or moving a column means changing both in the same order.
            MyQuery = "INSERT INTO dt_fatfor_racc (" &
                "INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,TIPOELEMENTO,CODICEELEMENTO,CHIAVEORDINE,TIPOORDINE,VALORE,TIPORIGA,VALOREASSOLUTO," &
                "DATACREAZIONE,CHIAVEFATTURA,NUMEROFATTURA,DATAFATTURA,AVANZAMENTOSTORNO,VALORESTORNATO,RIFERIMENTICOMMESSE,CODICEIVA,CONTOSTANDARD,CENTRODICOSTO,VOCEDICOSTO,VALUTA,CAMBIO,VALOREASSOLUTOVA,VALORESTORNATOVA" &
                ")"
            ' INUSE is set to 0, and USERINUSE and PRGINUSE are left empty, so the new row starts
            ' unlocked.
            MyQuery &= " VALUES(0,'','',"
            ' The audit columns take the database timestamp, the logged user and the application
            ' of the current tab.
            MyQuery &= "CURRENT_TIMESTAMP,'" & Login.Utente & "','" & Login.ApplicazioneDelTab & "',"
            MyQuery &= "'" & Utility.ValidateString(Login.Azienda, MatchType.Generic) & "','',"
            ' The numeric values CHIAVE, CHIAVEORDINE, DATAFATTURA and CHIAVEFATTURA are written
            ' unquoted. The text values go through Utility.ValidateString and are wrapped in
            ' single quotes.
            MyQuery &= Chiave & ","
            MyQuery &= "'" & Utility.ValidateString(TipoElemento, MatchType.Generic) & "',"
            MyQuery &= "'" & Utility.ValidateString(CodiceElemento, MatchType.Generic) & "',"
            MyQuery &= ChiaveOrdine & ","

            'Tipo ordine
            Select Case TipoOrdine
                ' Order types are stored as one letter: 'A' for Acquisto, 'C' for ContoLavoro, and
                ' empty for any other type.
                Case TipoOrdine.Acquisto
                    MyQuery &= "'A',"
                Case TipoOrdine.ContoLavoro
                    MyQuery &= "'C',"
                Case Else
                    MyQuery &= "'',"
            End Select

            ' Every decimal is rounded to 6 places, and any comma is replaced with a dot. Under a
            ' culture that formats 12.5 as "12,5", the SQL then still receives 12.5.
            MyQuery &= Math.Round(Valore, 6).ToString.Replace(",", ".") & ","

            ' The row type is stored as 'A' for an absolute value or 'P' for a percentage. VALORE
            ' keeps the raw input, so for 'P' rows it holds the percentage and not the amount.
            Select Case TipoRiga
                Case TipoRigaFatturaAcconto.ValoreAssoluto
                    MyQuery &= "'A',"
                Case TipoRigaFatturaAcconto.PercentualeSulTotale
                    MyQuery &= "'P',"
            End Select

            ' VALOREASSOLUTO always holds the resolved amount. For a 20% row on a 2500 order this
            ' is 500.
            MyQuery &= Math.Round(ValoreAssoluto, 6).ToString.Replace(",", ".") & ","
            ' DATACREAZIONE is today's local date as a yyyyMMdd number, for example 20240115. This
            ' is separate from the caller-supplied DATAFATTURA.
            MyQuery &= DateTime.Now.ToString("yyyyMMdd") & ","
            MyQuery &= ChiaveFattura & ","
            MyQuery &= "'" & Utility.ValidateString(NumeroFattura, MatchType.Generic) & "',"
            ' DataFattura is already an integer in yyyyMMdd form, so it goes in without quotes.
            MyQuery &= DataFattura & ","
            ' A new row starts with nothing reversed. AggiornaAvanzamentoStornoRigaFatturaAcconto
            ' later moves these fields away from 'N' and 0.
            MyQuery &= "'N',"    'Default avanzamento stornato: nessuno storno
            MyQuery &= "0,"       'Default valore stornato: nessuno storno
            ' The optional texts are concatenated with "" first, so a Nothing value becomes an
            ' empty string rather than an error.
            MyQuery &= "'" & Utility.ValidateString(RiferimentiCommesse & "", MatchType.Generic) & "',"
            MyQuery &= "'" & Utility.ValidateString(CodiceIva & "", MatchType.Generic) & "',"
            MyQuery &= "'" & Utility.ValidateString(ContoStd & "", MatchType.Generic) & "',"
            MyQuery &= "'" & Utility.ValidateString(CentroDiCosto & "", MatchType.Generic) & "',"
            MyQuery &= "'" & Utility.ValidateString(VoceDiCosto & "", MatchType.Generic) & "',"
            MyQuery &= "'" & Utility.ValidateString(Valuta & "", MatchType.Generic) & "',"
            ' The exchange rate and the converted amount use the same 6-decimal, dot-separated
            ' format as the other amounts.
            MyQuery &= Math.Round(Cambio, 6).ToString.Replace(",", ".") & ","
            MyQuery &= Math.Round(ValoreAssolutoVA, 6).ToString.Replace(",", ".") & ","
            MyQuery &= "0)" 'Default valore acconto stornato: nessuno storno

            MyOdbcCommand = New OdbcCommand(MyQuery, DBdata, DBdataTran)
            ' Exactly one inserted row counts as success. Anything else goes to the Catch and
            ' returns -1.
            If MyOdbcCommand.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_InserisciRigaFatturaAcconto_Dati")
            End If

            ' Returned only after the INSERT is confirmed, so the caller can use it for notes and
            ' follow-up updates.
            Return Chiave

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try

    End Function

    'Modifica Riga di un acconto su una Fattura Fornitore (block)
    Public Function ModificaRigaAccontoFatturaFornitore(ByVal ChiaveRiga As Integer,
                                                        ByVal CodiceIva As String,
                                                        ByVal ContoStd As String,
                                                        ByVal CentroDiCosto As String,
                                                        ByVal VoceDiCosto As String,
                                                        ByVal AggiornaTestataFattura As Boolean) As Boolean

        ' A connection and transaction that belong to this call alone. They are committed only
        ' when the transactional overload returns True.
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString()
            DBdata.Open()

            ' The row update and the optional header recalculation share this one transaction, so
            ' they succeed or fail together.
            DBdataTran = DBdata.BeginTransaction

            ' On failure the Throw routes to the Catch, which rolls back. On success the commit
            ' and close happen before returning True.
            If Not ModificaRigaAccontoFatturaFornitore(DBdata, DBdataTran, ChiaveRiga, CodiceIva, ContoStd, CentroDiCosto, VoceDiCosto, AggiornaTestataFattura) Then
                Throw New Exception("er_ModificaRigaAccontoFatturaFornitore")
            Else
                DBdataTran.Commit()
                DBdata.Close()
                Return True
            End If

        Catch ex As Exception
            ' The transaction is Nothing if opening the connection or starting the transaction
            ' failed. There is then nothing to roll back.
            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' Closes the connection on every exit path that left it open, including after a
            ' rollback.
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    'Modifica Riga di un Acconto su una Fattura Fornitore (sub)
    Public Function ModificaRigaAccontoFatturaFornitore(ByRef DBdata As OdbcConnection,
                                                        ByRef DBdataTran As OdbcTransaction,
                                                        ByVal ChiaveRiga As Integer,
                                                        ByVal CodiceIva As String,
                                                        ByVal ContoStd As String,
                                                        ByVal CentroDiCosto As String,
                                                        ByVal VoceDiCosto As String,
                                                        ByVal AggiornaTestataFattura As Boolean) As Boolean

        Try
            ' The stored row is read before the update so its old VAT code and accounts can be
            ' compared with the new ones. A missing row stops the method before any write.
            Dim Riga As RigaFatturaAcconto = RecuperaRigaFatturaAcconto(DBdata, DBdataTran, ChiaveRiga, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
            If Riga.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaFatturaAcconto")

            If Not ModificaRigaAccontoFatturaFornitore_Dati(DBdata, DBdataTran, ChiaveRiga, CodiceIva, ContoStd, CentroDiCosto, VoceDiCosto) Then
                Throw New Exception("er_ModificaRigaAccontoFatturaFornitore_Dati")
            End If

            ' The header refresh uses the row as it was before the update. It decides which parts
            ' of the invoice header need recalculating.
            If AggiornaTestataFattura Then
                Dim AggiornaIva As Boolean = False
                Dim AggiornaConti As Boolean = False


                ' IVA o Conto (in tal caso le commesse saranno uguali)   
                If CodiceIva <> Riga.CodiceIva OrElse ContoStd <> Riga.ContoStandard Then
                    ' A change of VAT code or of standard account triggers the VAT recalculation.
                    AggiornaIva = True
                End If

                ' Any change in account, cost centre or cost item triggers the account
                ' recalculation. For example, changing only CentroDiCosto gives AggiornaIva False
                ' and AggiornaConti True.
                If ContoStd <> Riga.ContoStandard OrElse CentroDiCosto <> Riga.CentroDiCosto OrElse VoceDiCosto <> Riga.VoceDiCosto Then
                    AggiornaConti = True
                End If

                ' The header is refreshed for the invoice that owns the row, with the
                ' "modificarigaacconto" label, both middle flags True, and the change-driven VAT
                ' and account flags.
                If Not AggiornaTestataFatturaFornitore(DBdata, DBdataTran, Riga.ChiaveFattura, True, "modificarigaacconto", True, True, AggiornaIva, AggiornaConti) Then
                    Throw New Exception("er_AggiornaTestataFatturaFornitore_" & Riga.ChiaveFattura)
                End If
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    'Modifica Riga di un Acconto su una Fattura Fornitore (force)
    Private Function ModificaRigaAccontoFatturaFornitore_Dati(ByRef DBdata As OdbcConnection,
                                                        ByRef DBdataTran As OdbcTransaction,
                                                        ByVal ChiaveRiga As Integer,
                                                        ByVal CodiceIva As String,
                                                        ByVal ContoStd As String,
                                                        ByVal CentroDiCosto As String,
                                                        ByVal VoceDiCosto As String) As Boolean

        ' Overwrites the VAT code and the three cost accounting fields of one row and stamps the
        ' audit columns. Amounts and reversal state are left untouched.
        Try

            Dim MyOdbcCommand As OdbcCommand
            Dim MyQuery As String

            ' The new values replace the old ones entirely. Nothing is compared here, because the
            ' caller has already read the old row for its own checks.
            MyQuery = "UPDATE dt_fatfor_racc"
            MyQuery &= " SET PWDATA=CURRENT_TIMESTAMP,"
            MyQuery &= " PWUTENTE='" & Login.Utente & "',"
            MyQuery &= " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            MyQuery &= " CODICEIVA='" & Utility.ValidateString(CodiceIva & "", MatchType.Generic) & "',"
            MyQuery &= " CONTOSTANDARD='" & Utility.ValidateString(ContoStd & "", MatchType.Generic) & "',"
            MyQuery &= " CENTRODICOSTO='" & Utility.ValidateString(CentroDiCosto & "", MatchType.Generic) & "',"
            MyQuery &= " VOCEDICOSTO='" & Utility.ValidateString(VoceDiCosto & "", MatchType.Generic) & "'"
            ' The row is selected by key alone. No company or state filter is added.
            MyQuery &= " WHERE CHIAVE=" & ChiaveRiga

            MyOdbcCommand = New OdbcCommand(MyQuery, DBdata, DBdataTran)
            ' Exactly one updated row counts as success. A missing key gives 0 and a False result.
            If MyOdbcCommand.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_ModificaRigaFatturaFornitore_Dati")
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Modifica riga fattura fornitore - contabilità generale
    ''' </summary>
    ''' <param name="ChiaveRiga">Chiave riga fattura</param>
    ''' <returns>Restituisce True o False</returns>
    ''' <remarks></remarks>
    Public Function ModificaRigaFatturaAccontoDatiCoge(ByVal ChiaveRiga As Integer,
                                                ByVal ContoStandard As String,
                                                ByVal CentroDiCosto As String,
                                                ByVal VoceDiCosto As String,
                                                ByVal AggiornaTestata As Boolean) As Boolean

        ' A self-contained wrapper with the same open, commit, rollback and close pattern as the
        ' other parameterless overloads.
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString()
            DBdata.Open()

            DBdataTran = DBdata.BeginTransaction

            ' The failure message carries the row key, so the log identifies which row failed.
            If Not ModificaRigaFatturaAccontoDatiCoge(DBdata, DBdataTran, ChiaveRiga, ContoStandard, CentroDiCosto, VoceDiCosto, AggiornaTestata) Then
                Throw New Exception("er_ModificaRigaFatturaAccontoDatiCoge_" & ChiaveRiga)
            End If

            DBdataTran.Commit()
            DBdata.Close()

            Return True

        Catch ex As Exception
            ' The exception is logged before the rollback here, the reverse of the order used by
            ' the other wrappers.
            Utility.LogRecord(ex, Login.Utente)
            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try

    End Function

    ''' <summary>
    ''' Modifica riga fattura fornitore - contabilità generale
    ''' </summary>
    ''' <param name="ChiaveRiga">Chiave riga fattura</param>
    ''' <returns>Restituisce True o False</returns>
    ''' <remarks></remarks>
    Public Function ModificaRigaFatturaAccontoDatiCoge(ByRef DBdata As OdbcConnection,
                                                ByRef DBdataTran As OdbcTransaction,
                                                ByVal ChiaveRiga As Integer,
                                                ByVal ContoStandard As String,
                                                ByVal CentroDiCosto As String,
                                                ByVal VoceDiCosto As String,
                                                ByVal AggiornaTestata As Boolean) As Boolean

        Try
            ' The current row is read first so its accounts can be compared with the new values
            ' after the update. A missing row aborts with its key in the message.
            Dim Accanto As RigaFatturaAcconto = RecuperaRigaFatturaAcconto(DBdata, DBdataTran, ChiaveRiga, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
            If Accanto.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaFatturaAcconto_" & ChiaveRiga)

            ' Only the account, cost centre and cost item are rewritten. CODICEIVA keeps its
            ' stored value.
            Dim MyQuery As String = "UPDATE dt_fatfor_racc"
            MyQuery &= " SET PWDATA=CURRENT_TIMESTAMP,"
            MyQuery &= " PWUTENTE='" & Login.Utente & "',"
            MyQuery &= " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            MyQuery &= " CONTOSTANDARD='" & Utility.ValidateString(ContoStandard & "", MatchType.Generic) & "',"
            MyQuery &= " CENTRODICOSTO='" & Utility.ValidateString(CentroDiCosto & "", MatchType.Generic) & "',"
            MyQuery &= " VOCEDICOSTO='" & Utility.ValidateString(VoceDiCosto & "", MatchType.Generic) & "'"
            MyQuery &= " WHERE CHIAVE=" & ChiaveRiga

            Dim MyOdbcCmd As OdbcCommand = New OdbcCommand(MyQuery, DBdata, DBdataTran)
            If MyOdbcCmd.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_ModificaRigaFatturaAccontoDatiCoge_" & ChiaveRiga)
            End If

            If AggiornaTestata Then
                Dim AggiornaIva As Boolean = False
                Dim AggiornaConti As Boolean = False


                ' IVA o Conto (in tal caso le commesse saranno uguali)   
                If Accanto.ContoStandard <> ContoStandard Then
                    ' The VAT code does not change in this method, so the VAT recalculation
                    ' depends only on a change of standard account.
                    AggiornaIva = True
                End If

                ' Any of the three accounting fields changing triggers the account recalculation.
                ' If nothing changed, both flags stay False.
                If ContoStandard <> Accanto.ContoStandard OrElse CentroDiCosto <> Accanto.CentroDiCosto OrElse VoceDiCosto <> Accanto.VoceDiCosto Then
                    AggiornaConti = True
                End If

                ' The header call uses the "modificariga" label, with False for the flag before
                ' the label and for the second flag after it. These differ from the
                ' "modificarigaacconto" call.
                If Not AggiornaTestataFatturaFornitore(DBdata, DBdataTran, Accanto.ChiaveFattura, False, "modificariga", True, False, AggiornaIva, AggiornaConti) Then
                    Throw New Exception("er_AggiornaTestataFatturaFornitore")
                End If
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Eliminazione riga fattura acconto
    ''' </summary>
    ''' <param name="Chiave">Chiave riga</param>
    ''' <param name="AggiornaTestataFattura">Flag aggiornamento totali testata fattura</param>
    ''' <param name="AggiornaAvanzamentoFatturazioneTestataOrdineAcquisto">Flag aggiornamento avanzemant fatturazione testata ordine acquisto</param>
    ''' <returns>Restituisce True o False</returns>
    ''' <remarks></remarks>
    Public Function EliminaRigaFatturaAcconto(ByVal Chiave As Integer, ByVal AggiornaTestataFattura As Boolean, ByVal AggiornaAvanzamentoFatturazioneTestataOrdineAcquisto As Boolean) As Boolean

        ' A self-contained wrapper: delete plus the optional follow-ups in one transaction of its
        ' own.
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString()
            DBdata.Open()

            DBdataTran = DBdata.BeginTransaction

            If Not EliminaRigaFatturaAcconto(DBdata, DBdataTran, Chiave, AggiornaTestataFattura, AggiornaAvanzamentoFatturazioneTestataOrdineAcquisto) Then
                Throw New Exception("er_EliminaRigaFatturaAcconto")
            End If

            DBdataTran.Commit()
            DBdata.Close()

            Return True

        Catch ex As Exception
            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try

    End Function


    ''' <summary>
    ''' Eliminazione riga fattura acconto
    ''' </summary>
    ''' <param name="Chiave">Chiave riga</param>
    ''' <param name="AggiornaTestataFattura">Flag aggiornamento totali testata fattura</param>
    ''' <param name="AggiornaAvanzamentoFatturazioneTestataOrdineAcquisto">Flag aggiornamento avanzemant fatturazione testata ordine acquisto</param>
    ''' <returns>Restituisce True o False</returns>
    ''' <remarks></remarks>
    Public Function EliminaRigaFatturaAcconto(ByRef DBdata As OdbcConnection,
                                              ByRef DBdataTran As OdbcTransaction,
                                              ByVal Chiave As Integer,
                                              ByVal AggiornaTestataFattura As Boolean,
                                              ByVal AggiornaAvanzamentoFatturazioneTestataOrdineAcquisto As Boolean) As Boolean

        Try

            ' The row is read before it is deleted. Its order key, order type and invoice key are
            ' still needed for the follow-up updates.
            Dim RigaFattura As RigaFatturaAcconto = RecuperaRigaFatturaAcconto(DBdata, DBdataTran, Chiave, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
            If RigaFattura.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaFatturaAcconto_" & Chiave)

            ' The delete condition is passed as a collection of WHERE fragments, here the row key
            ' alone.
            Dim WC As New StringCollection
            WC.Add("CHIAVE=" & Chiave)
            ' A result of zero or less from Utility.DeleteRecord is treated as nothing deleted,
            ' and the method fails.
            If Utility.DeleteRecord(DBdata,
                                     DBdataTran,
                                     "dt_fatfor_racc",
                                     WC,
                                     True) <= 0 Then
                Throw New Exception("er_DeleteRecord")
            End If

            'Aggiorno avanzamento fatturazione in testata ordine
            If AggiornaAvanzamentoFatturazioneTestataOrdineAcquisto Then
                ' Despite the flag's name, both purchase and subcontracting orders are refreshed.
                ' Rows of any other order type skip this step. The refresh runs after the delete
                ' within the same transaction.
                Select Case RigaFattura.TipoOrdine
                    Case TipoOrdine.Acquisto
                        Dim GestioneOrdiniAcquisto As New FunzioniOrdiniAcquisto(Login)
                        If Not GestioneOrdiniAcquisto.AggiornaAvanzamentoFatturazioneTestataOrdineAcquisto(DBdata, DBdataTran, RigaFattura.ChiaveOrdine) Then
                            Throw New Exception("er_AggiornaAvanzamentoFatturazioneTestataOrdineAcquisto")
                        End If
                    Case TipoOrdine.ContoLavoro
                        Dim GestioneOrdiniContoLavoro As New FunzioniOrdiniContoLavoro(Login)
                        If Not GestioneOrdiniContoLavoro.AggiornaAvanzamentoFatturazioneTestataOrdineContoLavoro(DBdata, DBdataTran, RigaFattura.ChiaveOrdine) Then
                            Throw New Exception("er_AggiornaAvanzamentoFatturazioneTestataOrdineContoLavoro")
                        End If
                End Select
            End If

            ' The totals for the invoice that owned the deleted row are recalculated with the
            ' "eliminarigaacconto" label and all four flags set to True.
            If AggiornaTestataFattura Then
                If Not AggiornaTestataFatturaFornitore(DBdata, DBdataTran, RigaFattura.ChiaveFattura, True, "eliminarigaacconto", True, True, True, True) Then
                    Throw New Exception("er_AggiornaTestataFatturaFornitore")
                End If
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Aggiorna avanzamento storno riga fattura acconto fornitore 
    ''' </summary>
    ''' <param name="ChiaveRiga">Chiave riga fattura</param>
    ''' <param name="Valore">Valore da sottrarre al valore stornato della riga</param>
    ''' <returns>Restituisce True o False</returns>
    ''' <remarks></remarks>
    Public Function AggiornaAvanzamentoStornoRigaFatturaAcconto(ByVal ChiaveRiga As Integer, ByVal Valore As Double, ByVal ValoreVa As Decimal) As Boolean

        ' A self-contained wrapper that applies one reversal amount to a row and commits it alone.
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString()
            DBdata.Open()

            DBdataTran = DBdata.BeginTransaction

            If Not AggiornaAvanzamentoStornoRigaFatturaAcconto(DBdata, DBdataTran, ChiaveRiga, Valore, ValoreVa) Then
                Throw New Exception("er_AggiornaAvanzamentoStornoRigaFatturaAcconto")
            End If

            DBdataTran.Commit()
            DBdata.Close()

            Return True

        Catch ex As Exception
            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try


    End Function

    ''' <summary>
    ''' Aggiorna avanzamento storno riga fattura acconto fornitore 
    ''' </summary>
    ''' <param name="ChiaveRiga">Chiave riga fattura</param>
    ''' <param name="Valore">Valore da sottrarre al valore stornato della riga</param>
    ''' <returns>Restituisce True o False</returns>
    ''' <remarks></remarks>
    Public Function AggiornaAvanzamentoStornoRigaFatturaAcconto(ByRef DBdata As OdbcConnection,
                                                                ByRef DBdataTran As OdbcTransaction,
                                                                ByVal ChiaveRiga As Integer,
                                                                ByVal Valore As Double,
                                                                ByVal ValoreVa As Decimal) As Boolean

        Try
            ' The read result is not checked. If the key does not exist, the UPDATE below touches
            ' zero rows and the method returns False.
            Dim RigaFattura As RigaFatturaAcconto = RecuperaRigaFatturaAcconto(DBdata, DBdataTran, ChiaveRiga, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)


            ' The amount is added to what has already been reversed, so a negative Valore lowers
            ' the total. For example, 300 already reversed plus 200 gives 500.
            Dim NewValoreStornato As Double = Math.Round(RigaFattura.ValoreStornato + Valore, 6)
            ' The currency amount is accumulated in the same way, without rounding until it is
            ' written.
            Dim NewValoreStornatoVA As Double = RigaFattura.ValoreStornatoVA + ValoreVa


            Dim MyQuery As String = "UPDATE dt_fatfor_racc"
            MyQuery &= " SET PWDATA=CURRENT_TIMESTAMP,"
            MyQuery &= " PWUTENTE='" & Login.Utente & "',"
            MyQuery &= " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"

            ' A row is 'C' only when the new total exactly equals the row amount at 6 decimals.
            ' With ValoreAssoluto 500, a new total of 500 gives 'C' and 400 gives 'P'.
            If NewValoreStornato = Math.Round(RigaFattura.ValoreAssoluto, 6) Then
                MyQuery &= " AVANZAMENTOSTORNO='C',"
            ElseIf NewValoreStornato > 0 Then
                MyQuery &= " AVANZAMENTOSTORNO='P',"
            ElseIf NewValoreStornato = 0 Then
                ' A total brought back to exactly 0 resets the state to 'N'. A negative total
                ' matches no branch and leaves AVANZAMENTOSTORNO as stored.
                MyQuery &= " AVANZAMENTOSTORNO='N',"
            End If

            ' Each branch above ends with a comma, so the statement stays valid whichever one
            ' runs, or when none does.
            MyQuery &= " VALORESTORNATO=" & Math.Round(NewValoreStornato, 6).ToString.Replace(",", ".") & ","
            MyQuery &= " VALORESTORNATOVA=" & Math.Round(NewValoreStornatoVA, 6).ToString.Replace(",", ".")
            MyQuery &= " WHERE CHIAVE=" & ChiaveRiga

            Dim MyOdbcCommand As OdbcCommand = New OdbcCommand(MyQuery, DBdata, DBdataTran)
            If MyOdbcCommand.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_AggiornaAvanzamentoStornoRigaFatturaAcconto")
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Adds a note to an advance row in its own transaction. The RiportaSuFattura flag is passed
    ''' unchanged to the transactional overload.
    ''' </summary>
    Public Function InserisciNotaRigaFatturaAcconto(ByVal ChiaveRiga As Integer, ByVal Nota As String, ByVal RiportaSuFattura As Boolean) As Boolean

        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString()
            DBdata.Open()

            DBdataTran = DBdata.BeginTransaction

            ' The note is written through the transactional overload, and a False result is turned
            ' into an exception so the Catch rolls back.
            If Not InserisciNotaRigaFatturaAcconto(DBdata, DBdataTran, ChiaveRiga, Nota, RiportaSuFattura) Then
                Throw New Exception("er_InserisciNotaRigaFatturaAcconto")
            End If

            DBdataTran.Commit()
            DBdata.Close()

            Return True

        Catch ex As Exception
            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try


    End Function

End Class
