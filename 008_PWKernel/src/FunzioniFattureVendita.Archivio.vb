' Files a sales invoice's printed or uploaded file in the document archive, which spans two
' databases that must change together. The overload taking only keys opens the company data
' connection and the archive connection and starts a transaction on each. It then calls the
' overload that works inside given transactions, commits both when a positive document key comes
' back, and rolls both back otherwise. The inner overload retires the invoice's current document,
' saves the new file as the next version, sets its search filters and send state, and marks the
' invoice printed. Both overloads log errors and return 0.
Imports System.Data.Odbc
Imports System.Globalization

Partial Public Class FunzioniFattureVendita

    Public Function ArchiviaDocFatturaVendita(ByVal ChiaveFattura As String, ByVal IndirizzoFileTemporaneo As String, Optional ByVal InsInAreaTransitoInvioMail As Boolean = False, Optional ByVal InsertAllegato As Boolean = False, Optional ByVal OriginalUploadedFile As String = "") As Integer
        Dim Cn As OdbcConnection = Nothing, Ar As New OdbcConnection(Login.DBArchivioString)
        Dim Tr As OdbcTransaction = Nothing, TrA As OdbcTransaction = Nothing
        Try
            Cn = FvConnessione() : Tr = Cn.BeginTransaction
            Ar.Open() : TrA = Ar.BeginTransaction
            Dim ChiaveDoc As Integer = ArchiviaDocFatturaVendita(Cn, Tr, Ar, TrA, ChiaveFattura, IndirizzoFileTemporaneo, InsInAreaTransitoInvioMail, InsertAllegato, OriginalUploadedFile)
            ' The inner overload logs and returns 0 instead of throwing, so a non-positive key is
            ' raised here to reach the rollback of both transactions.
            If ChiaveDoc <= 0 Then Throw New Exception("er_ArchiviaDocFatturaVendita")
            Tr.Commit() : TrA.Commit()
            Return ChiaveDoc
        Catch ex As Exception
            ' Either transaction may still be Nothing if the failure came before it was started,
            ' for example when the archive connection does not open.
            If Tr IsNot Nothing Then Tr.Rollback()
            If TrA IsNot Nothing Then TrA.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return 0
        Finally
            If Cn IsNot Nothing Then Cn.Close()
            Ar.Close()
        End Try
    End Function

    ' Files the printed (or uploaded) invoice in the archive as a new version of its FATTURAVENDITA document; returns the document key, 0 on error.
    Public Function ArchiviaDocFatturaVendita(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef DBArchivio As OdbcConnection, ByRef DBArchivioTran As OdbcTransaction, ByVal ChiaveFattura As String,
                                              ByVal IndirizzoFileTemporaneo As String, Optional ByVal InsInAreaTransitoInvioMail As Boolean = False, Optional ByVal InsertAllegato As Boolean = False, Optional ByVal OriginalUploadedFile As String = "") As Integer
        Try
            Dim DocFun As New FunzioniDocumentale(Login)
            Dim InvioMailFun As New FunzioniInvioDocumenti(Login)
            Dim Fatt As TestataFatturaVendita = RecuperaTestataFatturaVendita(DBdata, DBdataTran, CInt(ChiaveFattura))
            If Fatt.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataFatturaVendita")
            Dim CurrDoc As FunzioniDocumentale.DocumentProperty = DocFun.PrelevaDocumentoDaChiaveDoc(DBdata, DBdataTran, Fatt.Chiave, "FATTURAVENDITA")
            ' If the current document has version -1, its file is deleted. Any other version is
            ' taken out of the mail send and transit areas, so only the new version is queued
            ' there.
            If CurrDoc.Codice > 0 Then
                If CurrDoc.Versione = -1 Then
                    If Not DocFun.EliminaFile(DBdata, DBdataTran, DBArchivio, DBArchivioTran, CurrDoc) Then Throw New Exception("er_EliminaFile_" & CurrDoc.Codice)
                ElseIf Not InvioMailFun.EliminaListaDocumentiDaAreaDiInvioMail(DBdata, DBdataTran, CurrDoc.Codice, False) OrElse Not InvioMailFun.EliminaListaDocumentiDaAreaDiTransito(DBdata, DBdataTran, CurrDoc.Codice, False) Then
                    Throw New Exception("er_EliminaListaDocumentiDaAree_" & CurrDoc.Codice)
                End If
            End If
            ' With no prior document, or a prior version of -1, the new version is 0 and the name
            ' gets no suffix. A prior version of 2 gives 3, so the name becomes
            ' FTV_<number>_3.<extension>.
            Dim NewVerNum As Integer = If(CurrDoc.Codice > 0, CurrDoc.Versione + 1, 0)
            ' An upload named scan.final.PDF keeps PDF, the text after the last dot. Without
            ' InsertAllegato, or with no dot in the name, the extension is pdf.
            Dim Estensione As String = If(InsertAllegato AndAlso (OriginalUploadedFile & "").Contains("."), OriginalUploadedFile.Substring(OriginalUploadedFile.LastIndexOf(".") + 1), "pdf")
            Dim NomeFile As String = "FTV_" & Fatt.NumeroFattura & If(NewVerNum > 0, "_" & NewVerNum, "") & "." & Estensione
            ' DataFattura is held as a yyyyMMdd number and shown as dd/MM/yyyy in the description.
            ' A value not in that form throws, and the filing returns 0.
            Dim Data As String = Date.ParseExact(CStr(Fatt.DataFattura), "yyyyMMdd", New DateTimeFormatInfo).ToString("dd/MM/yyyy")
            Dim Descrizione As String = If(Login.Lingua.ToUpper = "IT", "Fattura " & Fatt.NumeroFattura & " del " & Data, "Invoice " & Fatt.NumeroFattura & " date " & Data)
            Dim Caus As FunzioniAnagrafiche.CausaleVendita = New FunzioniAnagrafiche(Login).RecuperaCausaleVendita(DBdata, DBdataTran, Fatt.Causale)
            If (Caus.Codice & "") = "" Then Throw New Exception("er_RecuperaCausaleVendita_" & Fatt.Causale)
            ' The document type comes from the sales reason's type and code. An empty result stops
            ' the filing.
            Dim TipoDoc As String = DocFun.RecuperaTipoDoc_DaCausale(DBdata, DBdataTran, "FATVEN", FunzioniAnagrafiche.TipoCausale.Vendita, Caus.TipoCausale, Caus.Codice)
            If (TipoDoc & "") = "" Then Throw New Exception("Er_RecuperaTipoDoc_DaCausale_FATVEN_" & Fatt.Causale)
            Dim ChiaveDoc As Integer = DocFun.SalvaFile(DBdata, DBdataTran, DBArchivio, DBArchivioTran, Utility.ValidateString(NomeFile, TelnoVan.TelnoVan.MatchType.AtributoFileCorretto), IndirizzoFileTemporaneo, Fatt.Chiave, Descrizione,
                                                        TipoDoc, Fatt.NumeroFattura, "FATTURAVENDITA", Fatt.Chiave, Login.Utente, NewVerNum, Estensione, Fatt.DataFattura, FunzioniDocumentale.TipoPercorso.PWArchivio, 0, Fatt.IntestatarioOriginale, 0)
            If ChiaveDoc <= 0 Then Throw New Exception("er_SalvaFile")
            If Not DocFun.SettaFiltriRicercaDocumento(DBdata, DBdataTran, ChiaveDoc, Fatt.IntestatarioOriginale, "", 0, "", Fatt.ClienteFatturazione, If(Fatt.IntestatarioOriginale, ""), "", "", "", "", Fatt.Causale, "", "", 0, "", Decimal.Zero, Nothing) Then Throw New Exception("er_SettaFiltriRicercaDocumento")
            ' Only a real new version marks this invoice's earlier documents obsolete. Version 0
            ' has none to retire.
            If NewVerNum > 0 AndAlso Not DocFun.SettaObsoletoXNewVersione(DBdata, DBdataTran, "FATTURAVENDITA", Fatt.Chiave, ChiaveDoc) Then Throw New Exception("er_SettaObsoletoXNewVersione_" & ChiaveDoc)
            If Not SettaFlagStampatoTestataFatturaVendita(DBdata, DBdataTran, Fatt.Chiave, True) Then Throw New Exception("er_SettaFlagStampatoTestataFatturaVendita")
            ' Putting the document in the transit area takes the place of computing and setting
            ' its send state.
            If InsInAreaTransitoInvioMail Then
                If Not InvioMailFun.InserisciInDocumentiInAreaDiTransito(DBdata, DBdataTran, ChiaveDoc) Then Throw New Exception("er_InserisciInDocumentiInAreaDiTransito")
            ElseIf Not DocFun.SettaStatoInvioDocumento(DBdata, DBdataTran, ChiaveDoc, DocFun.CalcolaStatoInvioDocumento(DBdata, DBdataTran, ChiaveDoc)) Then
                Throw New Exception("er_SettaStatoInvioDocumento")
            End If
            ' An attachment row is added only for uploaded files, and it links the new document to
            ' the invoice.
            If InsertAllegato AndAlso InserisciRigaAllegato(DBdata, DBdataTran, Fatt.Chiave, ChiaveDoc, Descrizione, "FATTURAVENDITA") <= 0 Then Throw New Exception("er_InserisciRigaAllegato")
            Return ChiaveDoc
        Catch ex As Exception
            ' Errors are only logged here. The caller that owns the transactions must roll back
            ' when 0 comes back.
            Utility.LogRecord(ex, Login.Utente)
            Return 0
        End Try
    End Function

End Class
