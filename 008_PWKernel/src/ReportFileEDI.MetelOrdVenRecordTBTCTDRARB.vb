' Builds the fixed-width text lines for one sales order and appends them to a StreamWriter that
' the caller owns. Each routine writes one kind of record: TB for the parties, TC for delivery
' conditions, TD for expense items, RA for each order line and RB for the notes of a line. Every
' line begins with the two-letter record type, then CodiceCliente, then the order number padded to
' 16. Party, nation, product, expense and reference data come from ODBC queries on the connection
' passed in. Each routine catches, logs and swallows its own errors, so the caller's sequence of
' calls goes on after a failed record.
Imports System.IO
Imports TelnoVan.TelnoVan
Imports Siberix.ReportWriter
Imports OfficeOpenXml
Imports System.Data.Odbc

Partial Public Class ReportFileEDI

#Region "Gestione con sintassi standard"
#Region "ORDINI A FORNITORE"

    ''' <summary>
    ''' Writes up to three TB lines: BY from ObjClieFatt, DP from ObjIntestatario, and WH from
    ''' ObjVettore. Each line takes its address from Indirizzi(0), so a party with no address raises
    ''' an error. The catch logs it, any TB lines already written stay in the output, and the
    ''' remaining ones of this call are skipped.
    ''' </summary>
    Private Sub GeneraFile_METEL_OrdVen_TB(ByRef DBdataRead As System.Data.Odbc.OdbcConnection, ByVal ObjOrdVen As FunzioniOrdiniVendita.TestataOrdineVendita, ByRef ObjIntestatario As FunzioniElementi.AnagraficaElementi, ByRef ObjClieFatt As FunzioniElementi.AnagraficaElementi, ByRef ObjVettore As FunzioniElementi.AnagraficaElementi, ByVal CodiceCliente As String, ByRef DocConErrore As String, ByRef OutPut As System.IO.StreamWriter)
        Dim fs As FileStream = Nothing
        Try
            Dim RagSocForn1 As String = ""
            Dim RagSocForn2 As String = ""
            Dim Riga As String = ""

            'TB = ANAGRAFICA CLIENTE
            Riga = "TB"
            ' CodiceCliente is appended as it is, with no padding or cut, so every later column
            ' moves with its length.
            Riga &= CodiceCliente
            Riga &= ObjOrdVen.NumeroOrdine.ToString.PadRight(16, " ")
            Riga &= "BY "
            ' The billing name fills exactly 70 characters: longer names are cut and shorter ones
            ' padded with blanks.
            If ObjClieFatt.RagioneSociale.ToString.Length > 70 Then
                Riga &= ObjClieFatt.RagioneSociale.ToString.Substring(0, 70)
            Else
                Riga &= ObjClieFatt.RagioneSociale.ToString.PadRight(70, " ")
            End If

            Dim IndirizzoIntestatario As FunzioniElementi.AnagraficaIndirizzo = ObjClieFatt.Indirizzi(0)
            ' Via and Civico are joined by a space. The length test runs on the untrimmed text,
            ' and the text is trimmed before it is cut or padded to 35.
            Dim Indirizzo As String = IndirizzoIntestatario.Via & " " & IndirizzoIntestatario.Civico
            If Indirizzo.Length > 35 Then
                Riga &= Indirizzo.Trim.Substring(0, 35)
            Else
                Riga &= Indirizzo.Trim.PadRight(35, " ")
            End If
            ' Locality, province and postal code are padded but never cut, so a longer value
            ' widens the whole line.
            Riga &= IndirizzoIntestatario.Localita.ToString.PadRight(35, " ")
            Riga &= IndirizzoIntestatario.Provincia.ToString.PadRight(9, " ")
            Riga &= IndirizzoIntestatario.CAP.ToString.PadRight(9, " ")

            Dim sSQL As String = "SELECT PREFISSONAZIONE2 FROM an_nazioni WHERE CODICE = ?"
            Dim cmd1 As OdbcCommand
            Dim da1 As OdbcDataAdapter
            Dim dt1 As DataTable
            cmd1 = New OdbcCommand(sSQL, DBdataRead)
            cmd1.Parameters.AddWithValue("@CODICE", IndirizzoIntestatario.Nazione.ToString)
            da1 = New OdbcDataAdapter(cmd1)
            dt1 = New DataTable
            da1.Fill(dt1)
            For Each r As DataRow In dt1.Rows
                Riga &= r("PREFISSONAZIONE2").trim.ToString.PadRight(3, " ")
            Next
            ' The line is written only after every field is built, so an exception partway through
            ' leaves no partial line in the output.
            OutPut.WriteLine(Riga)
            IndirizzoIntestatario = Nothing
            dt1 = Nothing

            'TB = INDIRIZZO DI PARTENZA
            Riga = "TB"
            Riga &= CodiceCliente
            Riga &= ObjOrdVen.NumeroOrdine.ToString.PadRight(16, " ")
            Riga &= "DP "
            ' The DP name spans two 35-character fields. For example, a 50-character name gives
            ' characters 0–34, then the last 15 padded to 35. A name of 35 or fewer is followed by
            ' 35 blanks, so the field is always 70 wide.
            If ObjIntestatario.RagioneSociale.ToString.Length > 35 Then
                Riga &= ObjIntestatario.RagioneSociale.ToString.Substring(0, 35)
                If ObjIntestatario.RagioneSociale.ToString.Substring(35).Length > 35 Then
                    Riga &= ObjIntestatario.RagioneSociale.ToString.Substring(35, 35)
                Else
                    Riga &= ObjIntestatario.RagioneSociale.ToString.Substring(35).PadRight(35, " ")
                End If
            Else
                Dim RagSoc2 As String = ""
                Riga &= ObjIntestatario.RagioneSociale.ToString.PadRight(35, " ")
                Riga &= RagSoc2.PadRight(35, " ")
            End If
            ' The departure address repeats the BY address layout, but it uses ObjIntestatario's
            ' first address.
            Dim IndirizzoIntestatario2 As FunzioniElementi.AnagraficaIndirizzo = ObjIntestatario.Indirizzi(0)
            Indirizzo = IndirizzoIntestatario2.Via & " " & IndirizzoIntestatario2.Civico
            If Indirizzo.Length > 35 Then
                Riga &= Indirizzo.Trim.Substring(0, 35)
            Else
                Riga &= Indirizzo.Trim.PadRight(35, " ")
            End If
            Riga &= IndirizzoIntestatario2.Localita.ToString.PadRight(35, " ")
            Riga &= IndirizzoIntestatario2.Provincia.ToString.PadRight(9, " ")
            Riga &= IndirizzoIntestatario2.CAP.ToString.PadRight(9, " ")
            ' This is the same nation lookup as for BY, rebuilt for the departure address.
            sSQL = "SELECT PREFISSONAZIONE2 FROM an_nazioni WHERE CODICE = ?"
            cmd1 = New OdbcCommand(sSQL, DBdataRead)
            cmd1.Parameters.AddWithValue("@CODICE", IndirizzoIntestatario2.Nazione.ToString)
            da1 = New OdbcDataAdapter(cmd1)
            dt1 = New DataTable
            da1.Fill(dt1)
            For Each r As DataRow In dt1.Rows
                Riga &= r("PREFISSONAZIONE2").trim.ToString.PadRight(3, " ")
            Next
            OutPut.WriteLine(Riga)

            'TB = DATI DESTINATARIO
            If ObjVettore.Codice <> "" Then
                Riga = "TB"
                Riga &= CodiceCliente
                Riga &= ObjOrdVen.NumeroOrdine.ToString.PadRight(16, " ")
                Riga &= "WH "
                ' The name is split over two 35-character fields, the same way as in DP.
                If ObjVettore.RagioneSociale.ToString.Length > 35 Then
                    Riga &= ObjVettore.RagioneSociale.ToString.Substring(0, 35)
                    If ObjVettore.RagioneSociale.ToString.Substring(35).Length > 35 Then
                        Riga &= ObjVettore.RagioneSociale.ToString.Substring(35, 35)
                    Else
                        Riga &= ObjVettore.RagioneSociale.ToString.Substring(35).PadRight(35, " ")
                    End If
                Else
                    Dim RagSoc2 As String = ""
                    Riga &= ObjVettore.RagioneSociale.ToString.PadRight(35, " ")
                    Riga &= RagSoc2.PadRight(35, " ")
                End If

                Dim IndirizzoVettore As FunzioniElementi.AnagraficaIndirizzo = ObjVettore.Indirizzi(0)
                Indirizzo = IndirizzoVettore.Via & " " & IndirizzoVettore.Civico
                If Indirizzo.Length > 35 Then
                    Riga &= Indirizzo.Trim.Substring(0, 35)
                Else
                    Riga &= Indirizzo.Trim.PadRight(35, " ")
                End If
                Riga &= IndirizzoVettore.Localita.ToString.PadRight(35, " ")
                Riga &= IndirizzoVettore.Provincia.ToString.PadRight(9, " ")
                Riga &= IndirizzoVettore.CAP.ToString.PadRight(9, " ")
                ' This nation lookup is for the WH address and follows the same rules as for BY.
                sSQL = "SELECT PREFISSONAZIONE2 FROM an_nazioni WHERE CODICE = ?"
                cmd1 = New OdbcCommand(sSQL, DBdataRead)
                cmd1.Parameters.AddWithValue("@CODICE", IndirizzoVettore.Nazione.ToString)
                da1 = New OdbcDataAdapter(cmd1)
                dt1 = New DataTable
                da1.Fill(dt1)
                For Each r As DataRow In dt1.Rows
                    Riga &= r("PREFISSONAZIONE2").trim.ToString.PadRight(3, " ")
                Next
                OutPut.WriteLine(Riga)
            End If

        Catch ex As Exception
            ' The exception is logged with the current user and not rethrown, so the caller goes
            ' on as if the call had succeeded.
            Utility.LogRecord(ex, Login.Utente)
        Finally
            If Not fs Is Nothing Then fs.Close()
        End Try
    End Sub
    ''' <summary>
    ''' Writes a single TC line without touching the database. Apart from the shared prefix, its
    ''' content is constant: PUR, 3 blanks, "IT " and 350 blanks.
    ''' </summary>
    Private Sub GeneraFile_METEL_OrdVen_TC(ByVal ObjOrdVen As FunzioniOrdiniVendita.TestataOrdineVendita, ByVal CodiceCliente As String, ByRef DocConErrore As String, ByRef OutPut As System.IO.StreamWriter)
        Dim fs As FileStream = Nothing
        Try
            Dim RagSocForn1 As String = ""
            Dim RagSocForn2 As String = ""
            Dim Riga As String = ""

            ' TC - Record Condizioni di consegna Ordine
            Riga = "TC"
            Riga &= CodiceCliente
            Riga &= ObjOrdVen.NumeroOrdine.ToString.PadRight(16, " ")
            Riga &= "PUR"
            Riga &= "".PadRight(3, " ")
            Riga &= "IT "
            Riga &= "".PadRight(350, " ")
            OutPut.WriteLine(Riga)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        Finally
            If Not fs Is Nothing Then fs.Close()
        End Try
    End Sub
    ''' <summary>
    ''' Writes one TD line for one expense entry. The Key must hold a code, optionally prefixed by
    ''' M- or S-, then ";" and a description. The Value must hold the amount as text that Decimal
    ''' can parse.
    ''' </summary>
    Private Sub GeneraFile_METEL_OrdVen_TD(ByRef DBdataRead As System.Data.Odbc.OdbcConnection, ByVal Voce As DictionaryEntry, ByVal CodiceCliente As String, ByVal ObjOrdVen As FunzioniOrdiniVendita.TestataOrdineVendita, ByRef DocConErrore As String, ByRef OutPut As System.IO.StreamWriter)
        Dim fs As FileStream = Nothing
        Try
            Dim RagSocForn1 As String = ""
            Dim RagSocForn2 As String = ""
            Dim Riga As String = ""
            Dim CodDepos As String = ""
            Dim PrezzoInt As String = ""
            Dim PrezzoDec As String = ""
            Dim sSQL As String = ""

            ' TD - Record per le voci di spesa (Non analitiche)
            Riga = "TD"
            Riga &= CodiceCliente
            Riga &= ObjOrdVen.NumeroOrdine.ToString.PadRight(16, " ")
            ' The prefix chooses the qualifier: M- gives "20 ", S- gives "22 " and anything else
            ' gives "7  ". Each is 3 wide.
            If Voce.Key.ToString.StartsWith("M-") Then
                Riga &= "20 "
            ElseIf Voce.Key.ToString.StartsWith("S-") Then
                Riga &= "22 "
            Else
                Riga &= "7  "
            End If
            ' SER is kept when no mapping row matches. When several rows match, the last one read
            ' wins. Rows count only if STATO is empty, and DITTA is either empty or the current
            ' company.
            Dim TipoVoce As String = "SER"
            sSQL = "select CODIFICAFLUSSO,INDICATORE from an_vocispesa_tipoflu WHERE (STATO IS NULL OR STATO='') AND " &
            "(DITTA IS NULL OR DITTA='' OR DITTA=?) AND CODICEFLUSSO='METEL' "
            sSQL &= " AND CODICEVOCESPESA=?"
            Dim cmdTip As OdbcCommand
            Dim daTip As OdbcDataAdapter
            Dim dtTip As DataTable
            cmdTip = New OdbcCommand(sSQL, DBdataRead)
            ' Parameters must be added in the order of the "?" marks: company first, then the
            ' expense code.
            cmdTip.Parameters.AddWithValue("@DITTA", CStr(Login.Azienda))
            ' The code is the part before ";" with M- and S- removed. Replace drops these wherever
            ' they appear, not only at the start.
            cmdTip.Parameters.AddWithValue("@CODICEVOCESPESA", Voce.Key.ToString.Split(";")(0).ToString.Replace("M-", "").Replace("S-", ""))
            daTip = New OdbcDataAdapter(cmdTip)
            dtTip = New DataTable
            daTip.Fill(dtTip)
            For Each r As DataRow In dtTip.Rows
                TipoVoce = (r("CODIFICAFLUSSO") & "").trim
            Next
            Riga &= TipoVoce.ToString.PadRight(3, " ")
            Riga &= "".PadRight(10, " ")
            ' Decimal.Parse uses the current culture's separators. Abs drops the sign, so a
            ' negative amount is written like a positive one, and text that does not parse sends
            ' control to the catch.
            Dim TotPrezzo As Decimal = System.Math.Abs(Decimal.Parse(Voce.Value))
            PrezzoInt = Math.Truncate(TotPrezzo)
            ' The first five decimals are kept, cut, not rounded. For example, 1234.5 is written
            ' as 0000000001234 followed by 50000, 18 characters in all.
            PrezzoDec = Math.Truncate(Math.Abs(CDec(TotPrezzo) - Math.Truncate(CDec(TotPrezzo))) * 100000D).ToString.PadLeft(5, "0")
            If PrezzoDec.ToString.Length > 5 Then
                PrezzoDec = PrezzoDec.Substring(0, 5)
            End If
            ' The amount field is 18 wide: 13 integer digits padded with zeros on the left, then 5
            ' decimal digits.
            Riga &= PrezzoInt.ToString.PadLeft(13, "0") & PrezzoDec.ToString.PadRight(5, "0")
            Riga &= "".PadRight(8, " ")
            ' A key without ";" makes index 1 out of range. The error is logged and no TD line is
            ' written.
            Dim DescVoce As String = Voce.Key.ToString.Split(";")(1)
            ' The description always fills 70 characters. Over 70 it is cut. Between 36 and 70,
            ' the first 35 go out, then the text left after Replace removes that 35-character
            ' start, padded to 35. Up to 35, it is padded and followed by RagSocForn1, which here
            ' is empty, padded to 35.
            If If(DescVoce, "").Trim.Length > 70 Then
                Riga &= If(DescVoce, "").Trim.ToString.Substring(0, 70)
            ElseIf If(DescVoce, "").Trim.Length > 35 Then
                Riga &= If(DescVoce, "").Trim.ToString.Substring(0, 35)
                Riga &= If(DescVoce, "").Trim.ToString.Replace(If(DescVoce, "").Trim.ToString.Substring(0, 35), "").PadRight(35, " ")
            Else
                Riga &= If(DescVoce, "").Trim.ToString.PadRight(35, " ")
                Riga &= If(RagSocForn1, "").Trim.ToString.PadRight(35, " ")
            End If
            OutPut.WriteLine(Riga)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        Finally
            If Not fs Is Nothing Then fs.Close()
        End Try
    End Sub


    ''' <summary>
    ''' Writes one RA line for one order line. The product's EAN13 is the last value the query
    ''' returns, or blanks when there is none. SommaQt is a running total passed by reference across
    ''' calls, so its starting value is the caller's to set.
    ''' </summary>
    Private Sub GeneraFile_METEL_OrdVen_RA(ByRef DBdataRead As System.Data.Odbc.OdbcConnection, ByVal ObjOrdVen As FunzioniOrdiniVendita.TestataOrdineVendita, ByVal CodiceCliente As String, ByRef DocConErrore As String, ByRef OutPut As System.IO.StreamWriter, ByRef ObjRigaOrdVen As FunzioniOrdiniVendita.RigaOrdine, ByVal Marchio As String, ByRef SommaQt As Decimal)
        Dim fs As FileStream = Nothing
        Try
            Dim RagSocForn1 As String = ""
            Dim RagSocForn2 As String = ""
            Dim Riga As String = ""
            Dim QtInt As Integer = 0
            Dim QtDec As String = ""
            Dim CodiceEan As String = ""

            Dim sSQL As String = "SELECT  EAN13 FROM an_prod WHERE CODICE = ?"
            Dim cmd As OdbcCommand
            Dim da As OdbcDataAdapter
            Dim dt As DataTable
            cmd = New OdbcCommand(sSQL, DBdataRead)
            cmd.Parameters.AddWithValue("@CODICE", CStr(ObjRigaOrdVen.Prodotto))
            da = New OdbcDataAdapter(cmd)
            dt = New DataTable
            da.Fill(dt)
            For Each r As DataRow In dt.Rows
                CodiceEan = r("EAN13").ToString
            Next

            ' RA - Record di dettaglio delle singole righe
            Riga = "RA"
            Riga &= CodiceCliente
            Riga &= ObjOrdVen.NumeroOrdine.ToString.PadRight(16, " ")
            ' Ordinamento is written twice, here and again after the reference date, each time
            ' padded with zeros to 6.
            Riga &= ObjRigaOrdVen.Ordinamento.ToString.PadLeft(6, "0")
            ' Riferimenti is cut or padded to 16, while DataRiferimenti below is padded to 8 but
            ' not cut.
            If ObjRigaOrdVen.Riferimenti.ToString.Length > 16 Then
                Riga &= ObjRigaOrdVen.Riferimenti.ToString.Substring(0, 16)
            Else
                Riga &= ObjRigaOrdVen.Riferimenti.ToString.PadRight(16, " ")
            End If
            Riga &= ObjRigaOrdVen.DataRiferimenti.ToString.PadRight(8, " ")
            Riga &= ObjRigaOrdVen.Ordinamento.ToString.PadLeft(6, "0")
            Riga &= "5  "
            Riga &= ObjRigaOrdVen.Prodotto.ToString.PadRight(16, " ")
            Riga &= If(Marchio, "").Trim.ToString.PadRight(3, " ")
            ' The quantity is written twice, in two identical 15-character fields. Abs applies
            ' only to the decimals. For example, −2.5 gives an integer part of −2, written as
            ' 00000000-2, followed by 50000. A quantity beyond Integer range overflows QtInt and
            ' ends in the catch.
            QtInt = Math.Truncate(ObjRigaOrdVen.Quantita)
            ' The first five decimals are kept as text, cut, not rounded. For example, 12.5 is
            ' written as 0000000012 followed by 50000.
            QtDec = Math.Truncate(Math.Abs(CDec(ObjRigaOrdVen.Quantita) - Math.Truncate(CDec(ObjRigaOrdVen.Quantita))) * 100000D).ToString.PadLeft(5, "0")
            If QtDec.ToString.Length > 5 Then
                QtDec = QtDec.ToString.Substring(0, 5)
            End If
            Riga &= QtInt.ToString.PadLeft(10, "0") & QtDec.ToString.PadRight(5, "0")
            QtInt = Math.Truncate(ObjRigaOrdVen.Quantita)
            QtDec = Math.Truncate(Math.Abs(CDec(ObjRigaOrdVen.Quantita) - Math.Truncate(CDec(ObjRigaOrdVen.Quantita))) * 100000D).ToString.PadLeft(5, "0")
            If QtDec.ToString.Length > 5 Then
                QtDec = QtDec.ToString.Substring(0, 5)
            End If
            Riga &= QtInt.ToString.PadLeft(10, "0") & QtDec.ToString.PadRight(5, "0")
            ' The total is updated before the rest of the line is built. If a later step fails,
            ' SommaQt still includes this line even though no RA line was written.
            SommaQt = SommaQt + ObjRigaOrdVen.Quantita


            ' The date is the first of print, confirmed and requested delivery date that
            ' Utility.IsDate accepts. Its ToString text is padded with zeros to 8 but not cut, and
            ' "00000000" is used when none qualifies. The same choice is written three times in
            ' the line.
            If Utility.IsDate(CStr(ObjRigaOrdVen.DataConsegnaStampa)) Then
                Riga &= ObjRigaOrdVen.DataConsegnaStampa.ToString.PadRight(8, "0")
            ElseIf Utility.IsDate(CStr(ObjRigaOrdVen.DataConsegnaConfermata)) Then
                Riga &= ObjRigaOrdVen.DataConsegnaConfermata.ToString.PadRight(8, "0")
            ElseIf Utility.IsDate(CStr(ObjRigaOrdVen.DataConsegnaRichiesta)) Then
                Riga &= ObjRigaOrdVen.DataConsegnaRichiesta.ToString.PadRight(8, "0")
            Else
                Riga &= "".ToString.PadRight(8, "0")
            End If

            ' Units are mapped NR to PCE, KG to KGM and MT to "LM ". Any other unit gives 3
            ' blanks, so the field stays 3 wide.
            Select Case ObjRigaOrdVen.UnitaMisura
                Case "NR"
                    Riga &= "PCE"
                Case "KG"
                    Riga &= "KGM"
                Case "MT"
                    Riga &= "LM "
                Case Else
                    Riga &= "   "
            End Select

            ' The price uses the same 10 + 5 digit layout as the quantity, including how it treats
            ' negatives.
            QtInt = Math.Truncate(ObjRigaOrdVen.Prezzo)
            QtDec = Math.Truncate(Math.Abs(CDec(ObjRigaOrdVen.Prezzo) - Math.Truncate(CDec(ObjRigaOrdVen.Prezzo))) * 100000D).ToString.PadLeft(5, "0")
            If QtDec.ToString.Length > 5 Then
                QtDec = QtDec.ToString.Substring(0, 5)
            End If
            Riga &= QtInt.ToString.PadLeft(10, "0") & QtDec.ToString.PadRight(5, "0")
            ' Two 15-character blank fields follow the price.
            Riga &= "".PadRight(15, " ")
            Riga &= "".PadRight(15, " ")
            ' Lines whose TipoRiga is Attivo get "000000", and every other type gets "000001".
            If ObjRigaOrdVen.TipoRiga = TipoRigaCicloAttivo.Attivo Then
                Riga &= "".PadRight(6, "0")
            Else
                Riga &= "000001"
            End If

            ' The unit field is repeated here with the same mapping as above.
            Select Case ObjRigaOrdVen.UnitaMisura
                Case "NR"
                    Riga &= "PCE"
                Case "KG"
                    Riga &= "KGM"
                Case "MT"
                    Riga &= "LM "
                Case Else
                    Riga &= "   "
            End Select
            If Utility.IsDate(CStr(ObjRigaOrdVen.DataConsegnaStampa)) Then
                Riga &= ObjRigaOrdVen.DataConsegnaStampa.ToString.PadRight(8, "0")
            ElseIf Utility.IsDate(CStr(ObjRigaOrdVen.DataConsegnaConfermata)) Then
                Riga &= ObjRigaOrdVen.DataConsegnaConfermata.ToString.PadRight(8, "0")
            ElseIf Utility.IsDate(CStr(ObjRigaOrdVen.DataConsegnaRichiesta)) Then
                Riga &= ObjRigaOrdVen.DataConsegnaRichiesta.ToString.PadRight(8, "0")
            Else
                Riga &= "".ToString.PadRight(8, "0")
            End If
            If Utility.IsDate(CStr(ObjRigaOrdVen.DataConsegnaStampa)) Then
                Riga &= ObjRigaOrdVen.DataConsegnaStampa.ToString.PadRight(8, "0")
            ElseIf Utility.IsDate(CStr(ObjRigaOrdVen.DataConsegnaConfermata)) Then
                Riga &= ObjRigaOrdVen.DataConsegnaConfermata.ToString.PadRight(8, "0")
            ElseIf Utility.IsDate(CStr(ObjRigaOrdVen.DataConsegnaRichiesta)) Then
                Riga &= ObjRigaOrdVen.DataConsegnaRichiesta.ToString.PadRight(8, "0")
            Else
                Riga &= "".ToString.PadRight(8, "0")
            End If
            ' Fixed blank fields of 20, 8, 20 and 8 characters sit between the dates and the EAN
            ' code.
            Riga &= "".ToString.PadRight(20, " ")
            Riga &= "".ToString.PadRight(8, " ")
            Riga &= "".ToString.PadRight(20, " ")
            Riga &= "".ToString.PadRight(8, " ")
            ' The EAN text is cut or padded to 35, so an empty result fills the field with blanks.
            If CodiceEan.Length > 35 Then
                Riga &= CodiceEan.ToString.Substring(0, 35)
            Else
                Riga &= CodiceEan.ToString.PadRight(35, " ")
            End If

            Dim CodRifProd As String = ""
            Dim DescRifProd As String = ""
            ' The reference query is filtered only by the order key, not by the order line. Every
            ' RA line of the same order therefore gets the same code and description, taken from
            ' the last row returned, or blanks when there is none.
            sSQL = "SELECT CODEREFPROD, DESCREFPROD from dt_ordven_rows_ref WHERE chiaveordine = ?"
            cmd = New OdbcCommand(sSQL, DBdataRead)
            cmd.Parameters.AddWithValue("@chiaveordine", CStr(ObjOrdVen.Chiave))
            da = New OdbcDataAdapter(cmd)
            dt = New DataTable
            da.Fill(dt)
            For Each r As DataRow In dt.Rows
                CodRifProd = r("CODEREFPROD").ToString
                DescRifProd = r("DESCREFPROD").ToString
            Next

            ' Code and description each fill exactly 35 characters.
            If CodRifProd.Length > 35 Then
                Riga &= CodRifProd.ToString.Substring(0, 35)
            Else
                Riga &= CodRifProd.ToString.PadRight(35, " ")
            End If
            If DescRifProd.Length > 35 Then
                Riga &= DescRifProd.ToString.Substring(0, 35)
            Else
                Riga &= DescRifProd.ToString.PadRight(35, " ")
            End If

            OutPut.WriteLine(Riga)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        Finally
            If Not fs Is Nothing Then fs.Close()
        End Try
    End Sub
    ''' <summary>
    ''' Writes one RB line for each note of the order line, as returned in Html mode by
    ''' RecuperaNoteRigaOrdineVendita. A line with no notes writes nothing.
    ''' </summary>
    Private Sub GeneraFile_METEL_OrdVen_RB(ByRef DBdataRead As System.Data.Odbc.OdbcConnection, ByVal ObjOrdVen As FunzioniOrdiniVendita.TestataOrdineVendita, ByRef ObjRigaOrdVen As FunzioniOrdiniVendita.RigaOrdine, ByVal CodiceCliente As String, ByRef DocConErrore As String, ByRef OutPut As System.IO.StreamWriter)
        Dim fs As FileStream = Nothing
        Try
            Dim FuncOrdV As FunzioniOrdiniVendita = New FunzioniOrdiniVendita(Login)
            Dim RagSocForn1 As String = ""
            Dim RagSocForn2 As String = ""
            Dim Riga As String = ""

            ' RB - Record di dettaglio delle righe descrittive associate ad una riga prodotto

            Dim lstComm As ArrayList = FuncOrdV.RecuperaNoteRigaOrdineVendita(DBdataRead, ObjRigaOrdVen.Chiave, FunzioniCommenti.ModalitaRestituzioneNota.Html)
            If lstComm.Count > 0 Then
                For Each Comm As FunzioniCommenti.Nota In lstComm
                    Riga = "RB"
                    Riga &= CodiceCliente
                    Riga &= ObjOrdVen.NumeroOrdine.ToString.PadRight(16, " ")
                    ' The line sequence number is padded with zeros to 6 characters, as in RA.
                    Riga &= ObjRigaOrdVen.Ordinamento.ToString.PadLeft(6, "0")
                    ' PUR, AAD and "IT " are constant 3-character fields written before the note
                    ' text.
                    Riga &= "PUR"
                    Riga &= "AAD"
                    Riga &= "IT "
                    ' The note text in Comm.pa is cut or padded to exactly 350 characters. A note
                    ' too long to fit loses everything past character 350.
                    If Comm.pa.Length > 350 Then
                        Riga &= Comm.pa.Substring(0, 350)
                    Else
                        Riga &= Comm.pa.PadRight(350, " ")
                    End If
                    ' Each note becomes its own line. If one note fails, the notes already written
                    ' stay in the output and the remaining ones are skipped.
                    OutPut.WriteLine(Riga)
                Next
            End If

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        Finally
            If Not fs Is Nothing Then fs.Close()
        End Try
    End Sub

#End Region

#End Region

End Class
