' Keeps the header of an outsourced-work order in line with its rows and archives its printed
' document. One method derives the invoicing state and totals and spreads the invoiced value over
' the jobs involved. Another derives the shipping state from the bill-of-material quantities, and
' a third stores the list of linked transport DDTs. Each archive routine has two overloads. The
' one without connections opens the company and archive databases, starts a transaction on each,
' calls the overload that takes them, and commits only if it returns an ID above zero; overloads
' that take connections log errors and return False or 0 without rolling back, leaving that to the
' caller.
Imports TelnoVan.TelnoVan
Imports System.Data.Odbc
Imports System.IO

Partial Public Class FunzioniOrdiniContoLavoro

#Region "Aggiornamento dati testata e righe"

    ''' <summary>
    ''' Derives the invoicing state from the order's rows and writes it, the invoiced total and the
    ''' open advances to dt_ordter_head. It then pushes each job's share of the invoiced value to
    ''' the job cost totals, all inside the caller's transaction.
    ''' </summary>
    Public Function AggiornaAvanzamentoFatturazioneTestataOrdineContoLavoro(ByRef DBdata As OdbcConnection,
                                                                            ByRef DBdataTran As OdbcTransaction,
                                                                            ChiaveOrdine As Integer) As Boolean
        Try
            Dim TotaleEvaducto As Double = 0
            Dim RigheFatturateParzial As Integer = 0
            Dim RigheDaFatturare As Integer = 0
            Dim RigheFatturateCompleta As Integer = 0
            Dim commesseCoinvolte As New Hashtable()
            ' Builds a comma-separated list of the numeric codes of the four row types, passed as
            ' the row-type list to the row lookup, so the loop below sees only those kinds of row.
            Dim StringaCod = CInt(TipoRigaCicloAttivo.RigaOrdineContoLavoro).ToString + "," +
            CInt(TipoRigaCicloAttivo.RigaMOandCLOrdineContoLavoro).ToString + "," +
            CInt(TipoRigaCicloAttivo.RigaSpeseAccessorieOrdineFornitore).ToString + "," +
            CInt(TipoRigaCicloAttivo.RigaCostoMaterialeDiTerziOrdineFornitore).ToString

            Dim RigheOrdine As ArrayList = RecuperaRigheOrdineContoLavoro(DBdata, DBdataTran, ChiaveOrdine,
                                                                                                    False, False,
                                                                                                    FunzioniCommenti.ModalitaRestituzioneNota.TextBox, StringaCod)
            For Each Riga As RigaOrdineContoLavoro In RigheOrdine
                If Riga.TipoRiga = TipoRigaCicloAttivo.RigaOrdineContoLavoro OrElse Riga.TipoRiga = TipoRigaCicloAttivo.RigaMOandCLOrdineContoLavoro Then
                    ' Every row kind adds its invoiced value to the same total, so TOTALEFATTURATO
                    ' includes accessory and third-party material rows as well as work rows.
                    TotaleEvaducto += Riga.ValoreFatturato

                    Select Case Riga.AvanzamentoFatturazione
                        Case AvanzamentoOrdineContoLavoro.Completata
                            RigheFatturateCompleta += 1
                        Case AvanzamentoOrdineContoLavoro.Parziale
                            RigheFatturateParzial += 1
                        Case AvanzamentoOrdineContoLavoro.NonIniziata
                            RigheDaFatturare += 1
                    End Select

                    ' For work rows the whole job code is one key and is not split on commas; rows
                    ' with the same code sum into one entry.
                    If (Riga.CodiceCommessa & "").Trim <> "" Then
                        If commesseCoinvolte.ContainsKey(Riga.CodiceCommessa) Then
                            commesseCoinvolte(Riga.CodiceCommessa) += Riga.ValoreFatturato
                        Else
                            commesseCoinvolte.Add(Riga.CodiceCommessa, Riga.ValoreFatturato)
                        End If
                    End If
                ElseIf Riga.TipoRiga = TipoRigaCicloAttivo.RigaSpeseAccessorieOrdineFornitore OrElse
                        Riga.TipoRiga = TipoRigaCicloAttivo.RigaCostoMaterialeDiTerziOrdineFornitore Then
                    TotaleEvaducto += Riga.ValoreFatturato

                    ' Accessory and third-party material rows are counted like work rows, so a
                    ' partial one moves the order state.
                    Select Case Riga.AvanzamentoFatturazione
                        Case AvanzamentoOrdineContoLavoro.Completata
                            RigheFatturateCompleta += 1
                        Case AvanzamentoOrdineContoLavoro.Parziale
                            RigheFatturateParzial += 1
                        Case AvanzamentoOrdineContoLavoro.NonIniziata
                            RigheDaFatturare += 1
                    End Select

                    If (Riga.CodiceCommessa & "").Trim <> "" Then
                        ' Unlike work rows, accessory and material rows can name several jobs
                        ' separated by commas, and each piece gets its own key.
                        Dim SplittedCommesse() As String = Riga.CodiceCommessa.Split(",")
                        For Each CodCommessa As String In SplittedCommesse
                            If CodCommessa <> "" Then
                                If commesseCoinvolte.ContainsKey(CodCommessa) Then
                                    ' A row with several jobs splits its invoiced value equally,
                                    ' e.g. 90 over "A,B,C" gives 30 to each job. The divisor
                                    ' counts only the non-empty pieces, so "A,,B" gives each of
                                    ' A and B a half.
                                    commesseCoinvolte(CodCommessa) += (Riga.ValoreFatturato / SplittedCommesse.Count(Function(c) c <> ""))
                                Else
                                    commesseCoinvolte.Add(CodCommessa, (Riga.ValoreFatturato / SplittedCommesse.Count(Function(c) c <> "")))
                                End If
                            End If
                        Next
                    End If
                End If
            Next

            ' Row counts decide the header state. With only completed rows it is Completata, with
            ' only not-started rows or no rows at all it is NonIniziata, and any other mix is
            ' Parziale. For example, 2 completed and 1 not started gives Parziale.
            Dim AvanzamentoFatturazione As AvanzamentoOrdineContoLavoro = AvanzamentoOrdineContoLavoro.Completata

            If RigheFatturateCompleta > 0 AndAlso RigheFatturateParzial = 0 AndAlso RigheDaFatturare = 0 Then
                AvanzamentoFatturazione = AvanzamentoOrdineContoLavoro.Completata
            ElseIf RigheFatturateCompleta = 0 AndAlso RigheFatturateParzial = 0 AndAlso RigheDaFatturare > 0 Then
                AvanzamentoFatturazione = AvanzamentoOrdineContoLavoro.NonIniziata
            ElseIf RigheFatturateCompleta = 0 AndAlso RigheFatturateParzial = 0 AndAlso RigheDaFatturare = 0 Then
                AvanzamentoFatturazione = AvanzamentoOrdineContoLavoro.NonIniziata
            Else
                AvanzamentoFatturazione = AvanzamentoOrdineContoLavoro.Parziale
            End If

            Dim TotaleAcconti As Double = 0

            ' Advances are summed only while invoicing is not complete, so a completed order
            ' always writes TOTALEACCONTO as 0.
            If Not AvanzamentoFatturazione = AvanzamentoOrdineContoLavoro.Completata Then

                Dim utilFatturaAcquisto As New FunzioniFattureFornitore(Login)
                For Each RigaAcconto As FunzioniFattureFornitore.RigaFatturaAcconto In utilFatturaAcquisto.RecuperaRigheFatturaAccontoDaChiaveOrdine(DBdata, DBdataTran, ChiaveOrdine, False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox, TipoOrdine.OrdineContoLavoro)
                    ' Each advance counts its absolute value less what has been reversed; an
                    ' advance of 1000 with 250 reversed adds 750.
                    TotaleAcconti += RigaAcconto.ValoreAssoluto - RigaAcconto.ValoreStornato
                Next
            End If

            ' The ODBC provider binds "?" placeholders by position, so the two AddWithValue calls
            ' must follow the order of PWUTENTE and PWPROGRAMMA in the text. The names passed are
            ' not used for matching.
            Dim Sql As String = "UPDATE dt_ordter_head"
            Sql &= " SET PWDATA=CURRENT_TIMESTAMP,"
            Sql &= " PWUTENTE=?,"
            Sql &= " PWPROGRAMMA=?,"

            Select Case AvanzamentoFatturazione
                Case AvanzamentoOrdineContoLavoro.Completata
                    Sql &= " AVANZAMENTOFATTURAZIONE='C',"
                Case AvanzamentoOrdineContoLavoro.Parziale
                    Sql &= " AVANZAMENTOFATTURAZIONE='P',"
                Case AvanzamentoOrdineContoLavoro.NonIniziata
                    Sql &= " AVANZAMENTOFATTURAZIONE='N',"
            End Select

            ' Totals are written as literals, so after rounding any comma decimal separator from
            ' the current culture becomes a dot. In a comma culture 12,5 becomes 12.5. The
            ' invoiced total keeps 6 decimals and the advances 4.
            Sql &= " TOTALEFATTURATO=" & Math.Round(TotaleEvaducto, 6).ToString.Replace(",", ".") & ","
            Sql &= " TOTALEACCONTO=" & Math.Round(TotaleAcconti, 4).ToString.Replace(",", ".")


            Sql &= " WHERE CHIAVE=" & ChiaveOrdine
            Dim cmd As New OdbcCommand(Sql, DBdata, DBdataTran)
            cmd.Parameters.AddWithValue("@PWUTENTE", If(Login.Utente, ""))
            cmd.Parameters.AddWithValue("@PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))
            ' Anything other than exactly one updated row, such as an order key that does not
            ' exist, is treated as a failure and the method returns False.
            If cmd.ExecuteNonQuery <> 1 Then Throw New Exception("er_AggiornaAvanzamentoFatturazioneTestataOrdineContoLavoro")

            If commesseCoinvolte.Count > 0 Then
                Dim utilComm As New FunzioniCommessa(Login)
                ' Each Hashtable entry is a job code with its accumulated value. The call is made
                ' with the cost type Fatturato and the order key, and one failed job update makes
                ' the whole method return False.
                For Each varComm In commesseCoinvolte
                    If Not utilComm.AggiornaTotaleCostiPerCommessa(DBdata,
                                                                   DBdataTran,
                                                                   ChiaveOrdine,
                                                                   FunzioniCommessa.TipoChiaveTotaleCostiPerCommessa.OrdineContoLavoro,
                                                                   varComm.KEY,
                                                                   FunzioniCommessa.TipoCostoTotaleCostiPerCommessa.Fatturato,
                                                                   varComm.VALUE) Then Throw New Exception("er_AggiornaTotaleCostiPerCommessa")
                Next
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Opens its own company connection and transaction around the overload below, commits on
    ''' success and rolls back on any failure. State 0 is ConnectionState.Closed, so Finally closes
    ''' the connection only when it is still open.
    ''' </summary>
    Public Function AggiornaAvanzamentoTrasportoTestataOrdineContoLavoro(ChiaveOrdine As Integer) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            If Not AggiornaAvanzamentoTrasportoTestataOrdineContoLavoro(DBdata,
                                                                        DBdataTran, ChiaveOrdine) Then Throw New Exception("er_AggiornaAvanzamentoTrasportoTestataOrdineContoLavoro")

            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If Not DBdata.State = 0 Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Derives the shipping state from the summed needed and sent quantities of the order's
    ''' bill-of-material rows, then writes it to the header in the caller's transaction.
    ''' </summary>
    Public Function AggiornaAvanzamentoTrasportoTestataOrdineContoLavoro(ByRef DBdata As OdbcConnection,
                                                                         ByRef DBdataTran As OdbcTransaction,
                                                                         ChiaveOrdine As Integer) As Boolean
        Try
            Dim AvanzTrasportoEvaducto As AvanzamentoOrdineContoLavoro = AvanzamentoOrdineContoLavoro.NonIniziata
            Dim TotQuantitaNecessaria As Double = 0
            Dim TotQuantitaInviate As Double = 0

            Dim Distinte As ArrayList = RecuperaDistinteRigaOrdineContoLavoroDaChiaveOrdine(DBdata, DBdataTran, ChiaveOrdine)
            For Each Riga As DistintaRigaOrdineContoLavoro In Distinte
                TotQuantitaNecessaria += Riga.QuantitaNecessaria
                TotQuantitaInviate += Riga.QuantitaInviata
            Next

            ' Totals are compared after rounding to 4 decimals. With 10 needed, 10.00004 sent
            ' rounds to 10 and gives Completata, 3 sent gives Parziale, and 0.00004 sent rounds to
            ' 0 and gives NonIniziata. With nothing needed but something sent, the second branch
            ' gives Completata.
            If TotQuantitaNecessaria = 0 AndAlso TotQuantitaInviate = 0 Then
                AvanzTrasportoEvaducto = AvanzamentoOrdineContoLavoro.NonIniziata
            ElseIf Math.Round(TotQuantitaInviate, 4) >= Math.Round(TotQuantitaNecessaria, 4) Then
                AvanzTrasportoEvaducto = AvanzamentoOrdineContoLavoro.Completata
            ElseIf Math.Round(TotQuantitaInviate, 4) < Math.Round(TotQuantitaNecessaria, 4) AndAlso Math.Round(TotQuantitaInviate, 4) = 0 Then
                AvanzTrasportoEvaducto = AvanzamentoOrdineContoLavoro.NonIniziata
            ElseIf Math.Round(TotQuantitaInviate, 4) < Math.Round(TotQuantitaNecessaria, 4) Then
                AvanzTrasportoEvaducto = AvanzamentoOrdineContoLavoro.Parziale
            End If

            Dim Sql As String = "UPDATE dt_ordter_head"
            Sql &= " SET PWDATA=CURRENT_TIMESTAMP,"
            Sql &= " PWUTENTE=?,"
            Sql &= " PWPROGRAMMA=?,"

            ' The state column is the last SET item, so no trailing comma is added here, unlike
            ' the invoicing update.
            Select Case AvanzTrasportoEvaducto
                Case AvanzamentoOrdineContoLavoro.Completata
                    Sql &= " AVANZAMENTOTRASPORTO='C'"
                Case AvanzamentoOrdineContoLavoro.Parziale
                    Sql &= " AVANZAMENTOTRASPORTO='P'"
                Case AvanzamentoOrdineContoLavoro.NonIniziata
                    Sql &= " AVANZAMENTOTRASPORTO='N'"
            End Select

            Sql &= " WHERE CHIAVE=" & ChiaveOrdine
            Dim cmd As New OdbcCommand(Sql, DBdata, DBdataTran)
            cmd.Parameters.AddWithValue("@PWUTENTE", If(Login.Utente, ""))
            cmd.Parameters.AddWithValue("@PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))
            ' Zero or several updated rows count as a failure, so the caller's transaction can be
            ' rolled back.
            If cmd.ExecuteNonQuery <> 1 Then Throw New Exception("er_AggiornaAvanzamentoTrasportoTestataOrdineContoLavoro")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Collects the distinct positive DDT keys from transport DDT rows that point to this order and
    ''' stores them on the header as one comma-separated string.
    ''' </summary>
    Public Function AggiornaLegamiOrdineDDTTrasporto(ByRef DBdata As OdbcConnection,
                                                     ByRef DBdataTran As OdbcTransaction,
                                                     ChiaveOrdine As Integer) As Boolean
        Try
            Dim StrToSave As String = ""

            Dim sql As String = "SELECT CHIAVEDDT FROM dt_ddttra_rows"
            sql &= " WHERE CHIAVEORDINECONTOLAVORO=" & ChiaveOrdine
            Dim cmd As New OdbcCommand(sql, DBdata, DBdataTran)
            Dim da As New OdbcDataAdapter(cmd)
            Dim dt As New DataTable
            da.Fill(dt)
            For Each r In dt.Rows
                If r("CHIAVEDDT") > 0 Then
                    ' Each positive DDT key is appended followed by a comma. The IndexOf check
                    ' skips a key already in the list, matched whole between commas.
                    If ("," & StrToSave).IndexOf("," & r("CHIAVEDDT") & ",") = -1 Then StrToSave &= r("CHIAVEDDT") & ","
                End If
            Next

            ' The trailing separator is dropped. Keys 5, 12 and 5 build "5,12," and are stored as
            ' "5,12". With no matching rows an empty string is written, which clears any earlier
            ' links.
            If StrToSave.EndsWith(",") Then StrToSave = StrToSave.Remove(StrToSave.Length - 1, 1)

            sql = "UPDATE dt_ordter_head"
            sql &= " SET PWDATA=CURRENT_TIMESTAMP,"
            sql &= " PWUTENTE=?,"
            sql &= " PWPROGRAMMA=?,"
            sql &= " CHIAVIDDTTRASPORTOCOLLEGATE=?"
            sql &= " WHERE CHIAVE=" & ChiaveOrdine
            cmd = New OdbcCommand(sql, DBdata, DBdataTran)
            cmd.Parameters.AddWithValue("@PWUTENTE", If(Login.Utente, ""))
            cmd.Parameters.AddWithValue("@PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))
            cmd.Parameters.AddWithValue("@CHIAVIDDTTRASPORTOCOLLEGATE", StrToSave)
            ' Exactly one header row must be updated, otherwise the method returns False.
            If cmd.ExecuteNonQuery <> 1 Then Throw New Exception("er_AggiornaAvanzamentoFatturazioneTestataOrdineContoLavoro")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region

#Region "ConfermaOrdineFornitore"

    ''' <summary>
    ''' Wraps the connection overload in two transactions, one on the company database and one on
    ''' the archive database. A result of 0 or less rolls both back.
    ''' </summary>
    Public Function ArchiviaDocOrdineContoLavoro(ChiaveOrdine As String,
                                                 IndirizzoFileTemporaneo As String,
                                                 InsInAreaTransitoInvioMail As Boolean,
                                                 InsertAllegato As Boolean,
                                                 OriginalUploadedFile As String,
                                                 DocumentoFirmato As Boolean) As Integer
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Dim DBArchivio As New OdbcConnection
        Dim DBArchivioTran As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            DBArchivio.ConnectionString = Login.DBArchivioString
            DBArchivio.Open()
            DBArchivioTran = DBArchivio.BeginTransaction

            Dim IDFile As Integer = ArchiviaDocOrdineContoLavoro(DBdata, DBdataTran, DBArchivio, DBArchivioTran,
                                                                 ChiaveOrdine, IndirizzoFileTemporaneo,
                                                                 InsInAreaTransitoInvioMail, InsertAllegato,
                                                                 OriginalUploadedFile, DocumentoFirmato)

            If Not (IDFile > 0) Then Throw New Exception("er_ArchiviaDocOrdineContoLavoro")

            DBdataTran.Commit()
            ' Clearing the committed company transaction keeps the Catch block from calling
            ' Rollback on it if the archive commit then fails.
            DBdataTran = Nothing
            DBArchivioTran.Commit()

            DBdata.Close()
            DBArchivio.Close()

            Return IDFile
        Catch ex As Exception
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            If Not DBArchivioTran Is Nothing Then DBArchivioTran.Rollback()

            Utility.LogRecord(ex, Login.Utente)
            Return 0
        Finally
            If Not DBdata.State = 0 Then DBdata.Close()
            If Not DBArchivio.State = 0 Then DBArchivio.Close()
        End Try
    End Function

    ''' <summary>
    ''' Archives a new version of the order document: it clears or removes the previous version,
    ''' saves the file with a versioned name, sets search filters, marks older versions obsolete and
    ''' updates the print and send state. It can also record the file as an attachment. Returns the
    ''' new file ID, or 0 on any failure.
    ''' </summary>
    Public Function ArchiviaDocOrdineContoLavoro(ByRef DBdata As OdbcConnection,
                                                    ByRef DBdataTran As OdbcTransaction,
                                                    ByRef DBArchivio As OdbcConnection,
                                                    ByRef DBArchivioTran As OdbcTransaction,
                                                    ChiaveOrdine As String,
                                                    IndirizzoFileTemporaneo As String,
                                                    InsInAreaTransitoInvioMail As Boolean,
                                                    InsertAllegato As Boolean,
                                                    OriginalUploadedFile As String,
                                                    DocumentoFirmato As Boolean) As Integer
        Try
            Dim UtilDoc As New FunzioniDocumentale(Login)
            Dim InvioDoc As New FunzioniInvioDocumenti(Login)

            ' A header whose key is not above zero is treated as not found.
            Dim Ordine As TestataOrdineContoLavoro = RecuperaTestataOrdineContoLavoro(DBdata, DBdataTran, ChiaveOrdine)
            If Not (Ordine.Chiave > 0) Then Throw New Exception("er_RecuperaTestataOrdineContoLavoro")

            ' Looks up the document already stored for this order under the ORDINECONTOLAVORO
            ' module. A code above zero means one exists.
            Dim DocSalvato As FunzioniDocumentale.DocumentProperty = UtilDoc.PrelevaDocumentoDaChiaveDoc(DBdata, DBdataTran, Ordine.Chiave, "ORDINECONTOLAVORO")
            If DocSalvato.Codice > 0 Then
                If DocSalvato.Versione = -1 Then
                    'cancello definitivamente
                    If Not UtilDoc.EliminaFile(DBdata, DBdataTran, DBArchivio, DBArchivioTran, DocSalvato) Then Throw New Exception("er_EliminaFile_" & DocSalvato.Codice)
                Else
                    ' A kept earlier version is taken out of both the mail send area and the
                    ' transit area, so only the new version can be queued.
                    If Not InvioDoc.EliminaListaDocumentiDaAreaDiInvioMail(DBdata, DBdataTran, DocSalvato.Codice, False) Then Throw New Exception("er_EliminaListaDocumentiDaAreaDiInvioMail_" & DocSalvato.Codice)
                    If Not InvioDoc.EliminaListaDocumentiDaAreaDiTransito(DBdata, DBdataTran, DocSalvato.Codice, False) Then Throw New Exception("er_EliminaListaDocumentiDaAreaDiTransito_" & DocSalvato.Codice)
                End If
            End If


            Dim Versione As Integer = 0
            ' The new version is the previous one plus 1, or 0 when nothing was stored. A stored
            ' version of -1 that was just deleted therefore gives version 0.
            If DocSalvato.Codice > 0 Then Versione = DocSalvato.Versione + 1

            Dim NomeFileNoPath As String = ""
            Dim strFileExtension As String = ""

            ' For order number 123 with previous version 0, the name becomes "ORT_123_1.pdf".
            ' Version 0 gets no suffix.
            NomeFileNoPath = "ORT_" & Ordine.NumeroOrdine
            If Versione > 0 Then NomeFileNoPath &= "_" & Versione

            If InsertAllegato AndAlso OriginalUploadedFile <> "" Then
                ' The extension is the text after the last dot of the uploaded name, so
                ' "scan.final.PNG" gives "PNG". A name without a dot gives the whole name, because
                ' LastIndexOf returns -1.
                strFileExtension = OriginalUploadedFile.Substring(OriginalUploadedFile.LastIndexOf(".") + 1, OriginalUploadedFile.Length - OriginalUploadedFile.LastIndexOf(".") - 1)
                NomeFileNoPath = NomeFileNoPath & "." & strFileExtension
            Else
                strFileExtension = "pdf"
                NomeFileNoPath = NomeFileNoPath & ".pdf"
            End If

            Dim DescrizioneFile As String = ""

            ' The description language follows the login language. DataOrdine must be a yyyyMMdd
            ' string, or ParseExact throws and the method returns 0.
            If Login.Lingua.ToUpper = "IT" Then
                DescrizioneFile &= "Ordine conto lavoro " & Ordine.NumeroOrdine &
                                    " del " & Date.ParseExact(Ordine.DataOrdine, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy")
            Else
                DescrizioneFile &= "Supplier order " & Ordine.NumeroOrdine &
                                    " date " & Date.ParseExact(Ordine.DataOrdine, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy")
            End If

            Dim fAnag As New FunzioniAnagrafiche(Login)
            ' The document type is found through the order's purchase causal. An unknown causal or
            ' a missing type mapping for ORDTER aborts the archiving.
            Dim CausaleAcquisto As FunzioniAnagrafiche.CausaleAcquisto = fAnag.RecuperaCausaleAcquisto(DBdata, DBdataTran, Ordine.Causale)
            If CausaleAcquisto.Codice = "" Then Throw New Exception("er_RecuperaCausaleAcquisto_" & Ordine.Causale)

            Dim TipoDoc As String = UtilDoc.RecuperaTipoDoc_DaCausale(DBdata, DBdataTran, "ORDTER", FunzioniAnagrafiche.TipoCausale.Acquisto, CausaleAcquisto.TipoCausale, CausaleAcquisto.Codice)
            If TipoDoc Is Nothing OrElse TipoDoc = "" Then Throw New Exception("Er_RecuperaTipoDoc_DaCausale_ORDTER_" & Ordine.Causale)

            Dim Modulo As String = "ORDINECONTOLAVORO"

            ' The file name goes through file-system validation before saving. The order key is
            ' passed both as the document key and as a later key argument, and the supplier is
            ' attached to the record.
            Dim IDFile As Integer = UtilDoc.SalvaFile(DBdata, DBdataTran, DBArchivio, DBArchivioTran,
                                                      Utility.ValidateString(NomeFileNoPath, TelnoVan.TelnoVan.MatchType.FileSystem),
                                                      IndirizzoFileTemporaneo, Ordine.Chiave, DescrizioneFile, TipoDoc, Ordine.NumeroOrdine, Modulo,
                                                      Ordine.Chiave, Login.Utente, Versione, strFileExtension,
                                                      Ordine.DataOrdine,
                                                      FunzioniDocumentale.TipoPercorso.PWArchivio,
                                                      0, Ordine.Fornitore, 0)

            ' SalvaFile must return a positive ID. Every later step refers to the new file by this
            ' ID.
            If Not (IDFile > 0) Then Throw New Exception("er_SalvaFile")

            ' Only supplier and causal are filled as search filters; the other filter slots are
            ' passed empty or zero.
            If Not UtilDoc.SettaFiltriRicercaDocumento(DBdata, DBdataTran,
                                                          IDFile,
                                                          Ordine.Fornitore, "",
                                                          0, "", "", "", "", "", "", "", "", Ordine.Causale,
                                                          "", 0, "", 0D, Nothing) Then Throw New Exception("er_SettaFiltriRicercaDocumento")

            If Versione > 0 Then
                ' When this is not the first version, the earlier versions of the same module and
                ' order key are marked obsolete in favour of the new ID.
                If Not UtilDoc.SettaObsoletoXNewVersione(DBdata, DBdataTran, "ORDINECONTOLAVORO", Ordine.Chiave, IDFile) Then Throw New Exception("er_SettaObsoletoXNewVersione_" & IDFile)
            End If

            If Versione > -1 Then
                'Recupero lo stato di stampa in modo da settarlo solo una volta in base agli allegati
                'lo stato a 2 viene forzato solamente se un documento specifico (pdf) viene aggiunto alla lista, 
                'e non come allegato insieme al documento report
                Dim nuovoStatoStampaDocumento As FunzioniDocumentale.StatoStampaDocumento
                If DocumentoFirmato = True Then
                    nuovoStatoStampaDocumento = FunzioniDocumentale.StatoStampaDocumento.DocFirmato_DocConferma
                Else
                    nuovoStatoStampaDocumento = FunzioniDocumentale.StatoStampaDocumento.DocumentoPegaso
                End If

                ' The order's print flag changes only when it has no document yet, or when an
                ' unsigned document is replaced by a signed one. A signed order archived again
                ' without a signature keeps its signed state.
                If Ordine.Stampato = FunzioniDocumentale.StatoStampaDocumento.NessunDocumento OrElse _
                    (Ordine.Stampato = FunzioniDocumentale.StatoStampaDocumento.DocumentoPegaso AndAlso _
                    nuovoStatoStampaDocumento = FunzioniDocumentale.StatoStampaDocumento.DocFirmato_DocConferma) Then
                    If Not SettaFlagStampatoTestataOrdineContoLavoro(DBdata, DBdataTran, ChiaveOrdine, nuovoStatoStampaDocumento) Then Throw New Exception("er_SettaFlagStampatoTestataOrdineContoLavoro")
                End If
            End If

            ' When asked, the file is queued in the transit area. Otherwise its send state is
            ' computed from the file ID and stored directly.
            If InsInAreaTransitoInvioMail Then
                If Not InvioDoc.InserisciInDocumentiInAreaDiTransito(DBdata, DBdataTran, IDFile) Then Throw New Exception("er_InserisciInDocumentiInAreaDiTransito")
            Else
                'Non inserisco il doc in area di invio, ma attendo l'elaborazione delle code, quindi setto correttamente lo StatoInvio del documento
                'in questo punto lo stato può essere solo INVIATO o ACCODATO
                If Versione > -1 Then
                    Dim statoinvioDocumento As FunzioniDocumentale.StatoInvioDocumento = UtilDoc.CalcolaStatoInvioDocumento(DBdata, DBdataTran, IDFile)
                    If Not UtilDoc.SettaStatoInvioDocumento(DBdata, DBdataTran, IDFile, statoinvioDocumento) Then Throw New Exception("er_SettaStatoInvioDocumento")
                End If
            End If

            If InsertAllegato Then
                ' Attachment insertion returns a row ID, and anything not above zero aborts.
                If Not InserisciRigaAllegato(DBdata, DBdataTran, Ordine.Chiave, IDFile, DescrizioneFile,
                                             "ORDINECONTOLAVORO") > 0 Then Throw New Exception("er_InserisciRigaAllegato")
            End If

            Return IDFile
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' No rollback here: the caller owning both transactions must roll them back when 0 is
            ' returned.
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Same two-transaction wrapper as the order-document archive, around the confirmation overload
    ''' that takes connections and also receives TipoDocumento. The company transaction is cleared
    ''' after commit so a failing archive commit does not roll it back again.
    ''' </summary>
    Public Function ArchiviaConfermaOrdineFornitore(ChiaveOrdine As String,
                                                    TipoDocumento As String,
                                                    IndirizzoFileTemporaneo As String,
                                                    OriginalUploadedFile As String) As Integer
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Dim DBArchivio As New OdbcConnection
        Dim DBArchivioTran As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            DBArchivio.ConnectionString = Login.DBArchivioString
            DBArchivio.Open()
            DBArchivioTran = DBArchivio.BeginTransaction

            Dim IDFile As Integer = ArchiviaConfermaOrdineFornitore(DBdata, DBdataTran, DBArchivio, DBArchivioTran,
                                                                    ChiaveOrdine, TipoDocumento, IndirizzoFileTemporaneo, OriginalUploadedFile)

            If Not (IDFile > 0) Then Throw New Exception("er_ArchiviaConfermaOrdineFornitore")

            ' The company database commits before the archive database. If the archive commit
            ' fails, only the archive side can still be rolled back.
            DBdataTran.Commit()
            DBdataTran = Nothing
            DBArchivioTran.Commit()
            DBdata.Close()
            DBArchivio.Close()
            Return IDFile
        Catch ex As Exception
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            If Not DBArchivioTran Is Nothing Then DBArchivioTran.Rollback()

            Utility.LogRecord(ex, Login.Utente)
            Return 0
        Finally
            If Not DBdata.State = 0 Then DBdata.Close()
            If Not DBArchivio.State = 0 Then DBArchivio.Close()
        End Try
    End Function

#End Region

End Class
