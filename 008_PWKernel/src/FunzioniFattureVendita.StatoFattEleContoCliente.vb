' Reads the live electronic-invoice state rows of one invoice into StatoFattElettronica values,
' and finds the customer account for an invoice header from the holder's master data. The two
' enums give filter names to numbers of StatoFatturazioneElettronica and TipoRigaCicloAttivo, so
' their members compare equal to those stored values.
Imports System.Data.Odbc

Partial Public Class FunzioniFattureVendita

    ' Filters on STATOFATTELETTRONICA, in the values of StatoFatturazioneElettronica that column holds.
    Public Enum ModStatoFattEnum
        Bloccata = StatoFatturazioneElettronica.NondaInviare
        IncludiNelFlusso = StatoFatturazioneElettronica.DaInviare
        ''' <summary>
        ''' DaFatturaInt is an alias of InCoda (6), so this member has the same number as
        ''' InAttesaInviio: a filter on either matches the same rows, and ToString on 6 yields only
        ''' one of the two names.
        ''' </summary>
        IncludiNelFlussoManualmente = StatoFatturazioneElettronica.DaFatturaInt
        Inviata = StatoFatturazioneElettronica.Inviato
        InAttesaInviio = StatoFatturazioneElettronica.InCoda
        EsclusaManualmente = StatoFatturazioneElettronica.Esclusa
        ''' <summary>
        ''' Scartata is numbered implicitly after DaInviare (8), so this filter stores 14.
        ''' </summary>
        ScartoNAK = StatoFatturazioneElettronica.Scartata
        Anomalia = StatoFatturazioneElettronica.Anomalia
    End Enum

    ' Row types (TIPORIGA of dt_fatven_rows) whose VAT code follows the exemption.
    Public Enum stTipoRigaFatVen
        RigaMerce = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto
        RigaMerceCentral = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Variabile
        RigaMerceSost = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Composizione
        RigaTrasporto = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Servizio
    End Enum

    ' The rows of dt_fattele_state of an invoice, oldest first.
    Public Function RecuperaStatoFattElettronicaDaChiaveFattura(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal ChiaveFattura As Integer) As ArrayList
        Dim Lista As New ArrayList
        ' Rows with a non-blank STATO are left out, and none of this method's steps is wrapped in
        ' a Try, so a failing query reaches the caller as an exception.
        Dim Cmd As New OdbcCommand("SELECT * FROM dt_fattele_state WHERE CHIAVEFATT=? AND (STATO IS NULL OR STATO='') ORDER BY CHIAVE", DBData, DBDataTran)
        Cmd.Parameters.AddWithValue("?", ChiaveFattura)
        Dim Dt As New DataTable
        Call New OdbcDataAdapter(Cmd).Fill(Dt)
        For Each R As DataRow In Dt.Rows
            ' A column the table lacks, or a NULL, reads as an empty string, so the struct is
            ' still built from a partial row.
            Dim S = Function(C As String) If(Dt.Columns.Contains(C) AndAlso Not IsDBNull(R(C)), R(C).ToString, "")
            ' Missing or non-numeric values become 0. CInt rounds a fractional text, and a number
            ' too large for an Integer throws out of the method.
            Dim I = Function(C As String) If(IsNumeric(S(C)), CInt(S(C)), 0)
            Lista.Add(New StatoFattElettronica With {.Chiave = I("CHIAVE"), .ChiaveFatt = I("CHIAVEFATT"), .KDoc = I("KDOC"), .KDocNotifica = I("KDOCNOTIFICA"), .Seqnum = I("SEQNUM"),
                .TipoDoc = CType(I("TIPODOC"), TipoFattura), .NomeDocumento = S("NOMEDOCUMENTO"), .UrlDocumento = S("URLDOCUMENTO"), .TimeErrore = S("TIMEERRORE"), .Token = S("TOKEN"),
                .ErrorCode = S("ERRORCODE"), .TimeNotifica = S("TIMENOTIFICA"), .TokenNotifica = S("TOKENNOTIFICA"), .StatoNotifica = S("STATONOTIFICA"), .IdSdi = S("IDSDI"),
                .NomeNotifica = S("NOMENOTIFICA"), .DataOraRic = S("DATAORARIC"), .DataOraCons = S("DATAORACONS"), .MessageId = S("MESSAGEID"), .Note = S("NOTE"), .DataInvio = S("DATAINVIO"),
                .Caricato = I("CARICATO") <> 0, .HttpStatus = CType(I("HTTPSTATUS"), Net.HttpStatusCode)})
        Next
        Return Lista
    End Function

    ' The customer account of the invoice header: the standard account of the holder's financial data.
    Public Function CalcolaContoClienteTestataFattura(ByRef DBdata As OdbcConnection, ByVal CodIntestatario As String) As String
        ' Passes Nothing as the transaction, so the lookup runs outside any transaction.
        Return CalcolaContoClienteTestataFattura(DBdata, Nothing, CodIntestatario)
    End Function

    Public Function CalcolaContoClienteTestataFattura(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodIntestatario As String) As String
        ' A code of Nothing or only blanks returns an empty string without reading master data;
        ' concatenating with "" turns Nothing into "" before the Trim.
        If (CodIntestatario & "").Trim = "" Then Return ""
        ' The code is trimmed before the lookup, and addresses are not loaded because only the
        ' financial attributes are needed.
        Dim Ele As FunzioniElementi.AnagraficaElementi = New FunzioniElementi(Login).PrelevaAnagraficaElementi(DBdata, DBdataTran, CodIntestatario.Trim, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, True)
        ' An account of Nothing also comes back as an empty string.
        Return (Ele.AttributiFinanziari.ContoStandard & "").Trim
    End Function

End Class
