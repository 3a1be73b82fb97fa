' Writes the body rows of a spreadsheet export for one sales delivery note (DDT) into an
' OfficeOpenXml (EPPlus) worksheet, one row per line or per quality-control withdrawal booked
' against a line. The lines are split into two groups. Lines tied to an order row are grouped
' under an "order number_row ordering" key in a sorted dictionary and written first. Lines with no
' order row are written afterwards. Each row fills the same thirteen columns, starting at column 1
' and at row ContaRighe, which the caller passes by reference and gets back advanced. Order
' headers and lot headers are cached in dictionaries so each is read from DBDataRead only once per
' call. Any exception is logged, the document number is handed back through DocConErrore, and
' False is returned.
Imports System.Web
Imports System.Web.HttpUtility
Imports Microsoft.VisualBasic.CallType
Imports Microsoft.VisualBasic.Compatibility
Imports System.Data.Odbc
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports TelnoVan.Utility
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Security.Cryptography
Imports System.Globalization
Imports TelnoVan.FileUtility
Imports Ionic.Zip
Imports System.Web.Mail
Imports System.Data.OleDb

Imports Siberix.ReportWriter
Imports System.Data.SqlClient
Imports OfficeOpenXml
Imports FileManager
Imports OfficeOpenXml.Style
Imports System.Math
Imports System.Web.HttpServerUtility
Imports System.Globalization.CultureInfo
Imports OfficeOpenXml.Drawing
Imports OfficeOpenXml.Drawing.Chart

Partial Public Class ReportFileEDI

    ''' <summary>
    ''' Returns True after writing every row, or False after logging an error. ContaRighe must point
    ''' at the first free worksheet row on entry, and on exit it points one past the last row
    ''' written. HashCausaliVen must hold an entry for the header's Causale, because the lookup
    ''' below uses the indexer, not TryGetValue. DocConErrore is written only on failure, so the
    ''' caller can collect the number of the failing document. ListaRigheDDT is expected to hold
    ''' FunzioniDDTVendita.RigaDDT items, since both For Each loops cast each element to that type.
    ''' </summary>
    Private Function GeneraFile_IXNEZO_Body_DTVE(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByRef DBDataRead As OdbcConnection, ByRef WorkSheet As ExcelWorksheet, ByRef ContaRighe As Integer, HashCausaliVen As Dictionary(Of String, FunzioniAnagrafiche.CausaleVendita), ObjDDTVendita As FunzioniDDTVendita.TestataDDTVendita, ListaRigheDDT As ArrayList, ByRef DocConErrore As String) As Boolean

        ' This is declared outside the Try so the Catch block can report it. It stays empty if the
        ' failure happens before the header's number is copied in, for example inside the helper
        ' constructors.
        Dim NumeroDocumento As String = ""

        ' Every step below, including the dictionary lookups and the casts, ends in the single
        ' Catch at the bottom. No partial result is returned.
        Try

            ' Both helpers are built with the class's Login. In the code shown they only read,
            ' always through DBDataRead, never through DBData or its transaction.
            Dim FunzioniOrdini As New FunzioniOrdiniVendita(Login)
            Dim FunzioniQuality As New FunzioniControlloQualita(Login)

            ' This is the 1-based column cursor for the row being written. Each row advances it
            ' through columns 1 to 13 and leaves it at 14. It must be set back to 1 before the
            ' next row starts, and each branch below does that at a different point.
            Dim Ordinamento As Integer = 1

            ' Each call to RecuperaPrelievi reassigns this list. A null or empty result makes the
            ' code write one row from the DDT line itself instead of one row per withdrawal.
            Dim ListaPrelievi As ArrayList = Nothing


            ' The causale is resolved once from the document header and then shared by every row.
            ' Only its TipoCausale is read later, to choose between GCM and VM in the customer
            ' code column.
            Dim DatiCausaleVendita As FunzioniAnagrafiche.CausaleVendita = Nothing

            ' This caches order headers by order key. The first pass fills it for every line with
            ' a positive ChiaveOrdine. The second pass reads it with the plain indexer and relies
            ' on that earlier fill.
            Dim HashTestateOrdine As New Dictionary(Of Integer, FunzioniOrdiniVendita.TestataOrdineVendita)
            Dim TestataOrdine As FunzioniOrdiniVendita.TestataOrdineVendita = Nothing
            Dim RigaOrdine As FunzioniOrdiniVendita.RigaOrdine = Nothing
            Dim TestataLotto As FunzioniControlloQualita.TestataLotto = Nothing
            ' This caches lot headers by lot key across both writing passes. The same lot drawn by
            ' several withdrawals is fetched only once.
            Dim HashLotti As New Dictionary(Of Integer, FunzioniControlloQualita.TestataLotto)

            ' These two values are recomputed from each line's Prodotto before its rows are
            ' written. They are then reused for every withdrawal row of that line.
            Dim CodiceElvitia As String = ""
            Dim PrincipioAttivo As String = ""

            ' The number is captured before anything that can fail on this document, so the Catch
            ' block can report it.
            NumeroDocumento = ObjDDTVendita.NumeroDDT

            'Recupero informazioni sulla causale di vendita!
            DatiCausaleVendita = HashCausaliVen(ObjDDTVendita.Causale)
            ' The indexer on the line above throws if the header's Causale is missing from the
            ' dictionary. An entry whose Codice is blank or Nothing is treated as a failure too,
            ' raising an error coded "er_hashCausVen_" plus the causale.
            If (DatiCausaleVendita.Codice Is Nothing OrElse DatiCausaleVendita.Codice.Trim = "") Then Throw New Exception("er_hashCausVen_" & ObjDDTVendita.Causale)

            ' Groups lines that carry an order row, keyed by NumeroOrdine & "_" & Ordinamento.
            ' Several DDT lines on the same order row share one list in input order.
            ' SortedDictionary orders the keys as text, not as numbers: rows 10 and 2 of order 100
            ' give "100_10" and "100_2", and "100_10" is written first.
            Dim ListaRigheOrdNonDisp As New SortedDictionary(Of String, ArrayList)
            ' Holds lines with no order row (ChiaveRigaOrdine not positive), even when they carry
            ' an order key. These are written after all grouped lines.
            Dim ListaRigheOrditem As New ArrayList

            ' When the list is Nothing or empty, both dictionaries stay empty, no row is written,
            ' ContaRighe is unchanged and the function still returns True.
            If (Not ListaRigheDDT Is Nothing AndAlso ListaRigheDDT.Count > 0) Then

                ' This first pass only classifies lines and preloads order headers. Nothing is
                ' written to the worksheet here.
                For Each RigaDDT As FunzioniDDTVendita.RigaDDT In ListaRigheDDT

                    ' A zero or negative order key means the line has no order. Such a line skips
                    ' the header lookup, and in the second pass its TestataOrdine stays Nothing.
                    If (RigaDDT.ChiaveOrdine > 0) Then

                        If (Not HashTestateOrdine.ContainsKey(RigaDDT.ChiaveOrdine)) Then
                            ' Each distinct order key triggers only one database read per call.
                            ' Repeated keys reuse the cached header.
                            HashTestateOrdine.Add(RigaDDT.ChiaveOrdine, FunzioniOrdini.RecuperaTestataOrdineVendita(DBDataRead, RigaDDT.ChiaveOrdine))
                        End If

                        TestataOrdine = HashTestateOrdine(RigaDDT.ChiaveOrdine)
                        ' A header whose Chiave is not positive is taken as not found. This aborts
                        ' the whole document with an error coded by the order key.
                        If (TestataOrdine.Chiave <= 0) Then Throw New Exception("er_RecuperaTestataOrdineVendita_" & RigaDDT.ChiaveOrdine)

                    End If

                    If (RigaDDT.ChiaveRigaOrdine > 0) Then

                        ' Order rows are not cached, so each DDT line with an order row costs one
                        ' read. Only NumeroOrdine and Ordinamento from the result are used, to
                        ' build the grouping key.
                        RigaOrdine = FunzioniOrdini.RecuperaRigaOrdineVendita(DBDataRead, RigaDDT.ChiaveRigaOrdine, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
                        ' A row whose Chiave is not positive is taken as not found and aborts the
                        ' document.
                        If (RigaOrdine.Chiave <= 0) Then Throw New Exception("er_RecuperaRigaOrdineVendita_" & RigaDDT.ChiaveRigaOrdine)

                        ' The key joins the order number and the row's ordering value with an
                        ' underscore. The second pass splits it back on "_" to recover the
                        ' ordering as the row number.
                        If (Not ListaRigheOrdNonDisp.ContainsKey(RigaOrdine.NumeroOrdine & "_" & RigaOrdine.Ordinamento)) Then

                            Dim TempArray As New ArrayList
                            TempArray.Add(RigaDDT)

                            ' The first DDT line for an order row creates that row's list. Later
                            ' lines for the same row are appended below.
                            ListaRigheOrdNonDisp.Add(RigaOrdine.NumeroOrdine & "_" & RigaOrdine.Ordinamento, TempArray)

                        Else

                            ' Lines that point at the same order row stay together and keep their
                            ' input order inside the group.
                            ListaRigheOrdNonDisp(RigaOrdine.NumeroOrdine & "_" & RigaOrdine.Ordinamento).Add(RigaDDT)

                        End If

                    Else

                        ' These lines never get a producer code or a row number in the output,
                        ' because the third pass leaves both columns blank.
                        ListaRigheOrditem.Add(RigaDDT)

                    End If

                Next

            End If

            ' The second pass writes one or more rows for every grouped line, walking the groups
            ' in sorted key order.
            If (Not ListaRigheOrdNonDisp Is Nothing AndAlso ListaRigheOrdNonDisp.Count > 0) Then

                ' This holds the order row's ordering value, parsed from the group key. It is
                ' written in the NUMERO RIGA column.
                Dim LineaOrdinamento As Integer = 0

                ' Each pair holds a key and the list of DDT lines that share that order row.
                For Each RigheDDT As KeyValuePair(Of String, ArrayList) In ListaRigheOrdNonDisp

                    For Each RigaDDT As FunzioniDDTVendita.RigaDDT In RigheDDT.Value

                        ' This is reset for every line, so a line without an order key cannot
                        ' inherit the header of the previous line.
                        TestataOrdine = Nothing

                        If (RigaDDT.ChiaveOrdine > 0) Then

                            ' Every positive ChiaveOrdine was added in the first pass, so this
                            ' indexer finds the header without another database read.
                            TestataOrdine = HashTestateOrdine(RigaDDT.ChiaveOrdine)
                            If (TestataOrdine.Chiave <= 0) Then Throw New Exception("er_RecuperaTestataOrdineVendita_" & RigaDDT.ChiaveOrdine)

                        End If

                        ' This takes the part after the first underscore of the key. For example,
                        ' key "4521_3" gives 3. CInt throws if that part is not numeric, and the
                        ' Catch block handles it.
                        LineaOrdinamento = CInt(RigheDDT.Key.Split("_")(1))

                        ' This reset is the only one that covers the no-withdrawal branch below.
                        ' That branch starts writing at column Ordinamento without setting it
                        ' again.
                        Ordinamento = 1

                        ' Prodotto is split into two parts. With an underscore, "ABC_XY" gives
                        ' code "ABC" and part "XY"; with more underscores, "A_B_C" keeps only "A"
                        ' and "B". Without one, the whole trimmed value is the code and the part
                        ' is empty. A Nothing Prodotto is treated as an empty string.
                        If (If(RigaDDT.Prodotto Is Nothing, "", RigaDDT.Prodotto).Trim.Contains("_")) Then

                            ' The value is trimmed before splitting, so a leading or trailing
                            ' space does not move the pieces.
                            CodiceElvitia = (If(RigaDDT.Prodotto Is Nothing, "", RigaDDT.Prodotto)).Trim.Split("_")(0)
                            PrincipioAttivo = (If(RigaDDT.Prodotto Is Nothing, "", RigaDDT.Prodotto)).Trim.Split("_")(1)

                        Else

                            ' A product without an underscore leaves the SIGLA CODICE ELVITIA
                            ' column empty for every row of this line.
                            CodiceElvitia = (If(RigaDDT.Prodotto Is Nothing, "", RigaDDT.Prodotto)).Trim
                            PrincipioAttivo = ""

                        End If

                        ' This fetches the quality-control withdrawals booked against this DDT
                        ' line, selected by destination type, line key and the line's warehouse.
                        ' Each withdrawal becomes its own row, with its own quantity, warehouse
                        ' and lot.
                        ListaPrelievi = FunzioniQuality.RecuperaPrelievi(DBDataRead, FunzioniControlloQualita.TipoDestinazionePrelievo.RigaDDTVendita, RigaDDT.Chiave, RigaDDT.Magazzino, 0)

                        ' With withdrawals, the line produces one row per withdrawal. Without any,
                        ' it produces exactly one row built from the line's own quantity and
                        ' warehouse, with a blank lot.
                        If (Not ListaPrelievi Is Nothing AndAlso ListaPrelievi.Count > 0) Then

                            ' Each iteration writes one full row and then advances ContaRighe. A
                            ' line with three withdrawals therefore takes three worksheet rows.
                            For Each Prelievo As FunzioniControlloQualita.Prelievo In ListaPrelievi

                                Ordinamento = 1

                                ' A lot header is read only the first time its key appears during
                                ' this call, in either pass.
                                If (Not HashLotti.ContainsKey(Prelievo.ChiaveTestataLotto)) Then
                                    HashLotti.Add(Prelievo.ChiaveTestataLotto, FunzioniQuality.RecuperaTestataLotto(DBDataRead, Prelievo.ChiaveTestataLotto))
                                End If

                                ' The header comes from the cache, which was just filled if
                                ' needed. The LOTTO PRODUTTORE column below reads it.
                                TestataLotto = HashLotti(Prelievo.ChiaveTestataLotto)
                                ' A lot header whose Chiave is not positive is taken as missing
                                ' and aborts the document with an error coded by the lot key.
                                If (TestataLotto.Chiave <= 0) Then Throw New Exception("er_RecuperaTestataLotto_" & Prelievo.ChiaveTestataLotto)

                                'CODICE AZIENDA
                                Ordinamento = 1

                                'Apply styles to current cell
                                WorkSheet.Column(Ordinamento).Width = 20
                                ' The width is set again on every row, so each column ends at 20
                                ' whatever was set before. The named styles are looked up by name
                                ' on the worksheet's workbook.
                                WorkSheet.Cells(ContaRighe, Ordinamento).StyleName = "StyleBlack"


                                ' The line's own causale is mapped to an export code. OCV gives
                                ' CV15, OC15 or OC gives D15, OCP gives BC15, OTRD gives TR15, and
                                ' any other value is written trimmed as it is. This uses the
                                ' line's CausaleVendita, not the header causale resolved above.
                                Select Case If(RigaDDT.CausaleVendita Is Nothing, "", RigaDDT.CausaleVendita).Trim

                                    Case "OCV"

                                        WorkSheet.Cells(ContaRighe, Ordinamento).Value = "CV15"

                                    Case "OC15", "OC"

                                        WorkSheet.Cells(ContaRighe, Ordinamento).Value = "D15"

                                    Case "OCP"

                                        WorkSheet.Cells(ContaRighe, Ordinamento).Value = "BC15"

                                    Case "OTRD"

                                        WorkSheet.Cells(ContaRighe, Ordinamento).Value = "TR15"

                                    Case Else

                                        ' An unmapped or Nothing causale is copied through.
                                        ' Nothing becomes an empty cell value.
                                        WorkSheet.Cells(ContaRighe, Ordinamento).Value = (If(RigaDDT.CausaleVendita Is Nothing, "", RigaDDT.CausaleVendita)).Trim

                                End Select

                                'NUMERO FATTURA
                                Ordinamento += 1

                                'Apply styles to current cell
                                WorkSheet.Column(Ordinamento).Width = 20
                                WorkSheet.Cells(ContaRighe, Ordinamento).StyleName = "StyleBlack"
                                ' The document number is taken from the line, not from the header,
                                ' although both describe the same DDT.
                                WorkSheet.Cells(ContaRighe, Ordinamento).Value = RigaDDT.NumeroDDT

                                'DATA FATTURA
                                Ordinamento += 1

                                'Apply styles to current cell
                                WorkSheet.Column(Ordinamento).Width = 20
                                ' The date column uses its own centred date style. The value
                                ' written is text, not a DateTime.
                                WorkSheet.Cells(ContaRighe, Ordinamento).StyleName = "StyleBlackCenterData"

                                ' DataDDT is expected as an eight-digit year-month-day string. It
                                ' is rewritten as day/month/year text. ToString gets no format
                                ' provider, so the '/' in the pattern becomes the current
                                ' culture's date separator. When Utility.IsDate rejects the value,
                                ' the cell keeps its style but gets no value.
                                If (Utility.IsDate(RigaDDT.DataDDT)) Then
                                    WorkSheet.Cells(ContaRighe, Ordinamento).Value = DateTime.ParseExact(RigaDDT.DataDDT, "yyyyMMdd", New DateTimeFormatInfo).ToString("dd/MM/yyyy")
                                End If

                                'PARTITA IVA CLIENTE
                                Ordinamento += 1

                                'Apply styles to current cell
                                WorkSheet.Column(Ordinamento).Width = 20
                                WorkSheet.Cells(ContaRighe, Ordinamento).StyleName = "StyleBlack"
                                ' TrimStart removes every leading 'C', not just one. For example,
                                ' "CC0123" becomes "0123". VB converts the one-character string
                                ' argument to a Char here.
                                WorkSheet.Cells(ContaRighe, Ordinamento).Value = RigaDDT.CodiceIntestatario.TrimStart("C")

                                'CODICE CLIENTE
                                Ordinamento += 1

                                'Apply styles to current cell
                                WorkSheet.Column(Ordinamento).Width = 20
                                WorkSheet.Cells(ContaRighe, Ordinamento).StyleName = "StyleBlack"

                                ' A gift line is always written as OM. Otherwise the header
                                ' causale decides: a transport causale gives GCM and any other
                                ' gives VM. Every non-gift row of the document therefore shares
                                ' the same value.
                                If (RigaDDT.Omaggio) Then

                                    WorkSheet.Cells(ContaRighe, Ordinamento).Value = "OM"

                                Else

                                    If (DatiCausaleVendita.TipoCausale = FunzioniAnagrafiche.TipoCausaleVendita.Trasporto) Then

                                        WorkSheet.Cells(ContaRighe, Ordinamento).Value = "GCM"

                                    Else

                                        WorkSheet.Cells(ContaRighe, Ordinamento).Value = "VM"

                                    End If

                                End If

                                'CODICE ELVITIA
                                Ordinamento += 1

                                'Apply styles to current cell
                                WorkSheet.Column(Ordinamento).Width = 20
                                WorkSheet.Cells(ContaRighe, Ordinamento).StyleName = "StyleBlack"
                                ' This value was set once per DDT line before the withdrawal loop,
                                ' so every withdrawal row of the line repeats it.
                                WorkSheet.Cells(ContaRighe, Ordinamento).Value = CodiceElvitia

                                'QUANTITA'
                                Ordinamento += 1

                                'Apply styles to current cell
                                WorkSheet.Column(Ordinamento).Width = 20
                                ' The decimal style applies only to the quantity column.
                                WorkSheet.Cells(ContaRighe, Ordinamento).StyleName = "StyleDecimalBlack_Valori"
                                ' The quantity comes from the withdrawal, so the rows of one line
                                ' add up to the withdrawn amounts, not necessarily to the line's
                                ' quantity.
                                WorkSheet.Cells(ContaRighe, Ordinamento).Value = Prelievo.Quantita

                                'DEPOSITO
                                Ordinamento += 1

                                'Apply styles to current cell
                                WorkSheet.Column(Ordinamento).Width = 20
                                WorkSheet.Cells(ContaRighe, Ordinamento).StyleName = "StyleBlack"
                                ' The warehouse is the withdrawal's own, not the warehouse of the
                                ' DDT line.
                                WorkSheet.Cells(ContaRighe, Ordinamento).Value = Prelievo.Magazzino

                                'LOTTO PRODUTTORE
                                Ordinamento += 1

                                'Apply styles to current cell
                                WorkSheet.Column(Ordinamento).Width = 20
                                WorkSheet.Cells(ContaRighe, Ordinamento).StyleName = "StyleBlack"

                                ' A lot of type Fittizio is exported as the literal "XX". Any
                                ' other lot writes its external lot code.
                                If (TestataLotto.TipoLotto = FunzioniControlloQualita.TipoLotto.Fittizio) Then
                                    WorkSheet.Cells(ContaRighe, Ordinamento).Value = "XX"
                                Else
                                    WorkSheet.Cells(ContaRighe, Ordinamento).Value = TestataLotto.LottoEsterno
                                End If

                                'SIGLA CODICE ELVITIA
                                Ordinamento += 1

                                'Apply styles to current cell
                                WorkSheet.Column(Ordinamento).Width = 20
                                WorkSheet.Cells(ContaRighe, Ordinamento).StyleName = "StyleBlack"
                                ' This is empty when Prodotto had no underscore.
                                WorkSheet.Cells(ContaRighe, Ordinamento).Value = PrincipioAttivo

                                'CODIGO DEL PRODUTTORE 
                                Ordinamento += 1

                                'Apply styles to current cell
                                WorkSheet.Column(Ordinamento).Width = 20
                                WorkSheet.Cells(ContaRighe, Ordinamento).StyleName = "StyleBlack"

                                ' The order header's external ID fills the producer code column
                                ' when it is non-blank. Otherwise the column is written as an
                                ' explicit empty string, so the cell is set rather than left
                                ' untouched.
                                If (If(TestataOrdine.IDEsterno Is Nothing, "", TestataOrdine.IDEsterno).Trim <> "") Then
                                    WorkSheet.Cells(ContaRighe, Ordinamento).Value = TestataOrdine.IDEsterno
                                Else
                                    WorkSheet.Cells(ContaRighe, Ordinamento).Value = ""
                                End If

                                'NUMERO RIGA
                                Ordinamento += 1

                                'Apply styles to current cell
                                WorkSheet.Column(Ordinamento).Width = 20
                                WorkSheet.Cells(ContaRighe, Ordinamento).StyleName = "StyleBlack"

                                ' The row number is the ordering parsed from the group key. A zero
                                ' or negative value is written as an empty string, not as 0.
                                If (LineaOrdinamento > 0) Then
                                    WorkSheet.Cells(ContaRighe, Ordinamento).Value = LineaOrdinamento
                                Else
                                    WorkSheet.Cells(ContaRighe, Ordinamento).Value = ""
                                End If

                                'CODICE IVA
                                Ordinamento += 1

                                'Apply styles to current cell
                                WorkSheet.Column(Ordinamento).Width = 20
                                WorkSheet.Cells(ContaRighe, Ordinamento).StyleName = "StyleBlack"
                                ' The VAT code comes from the DDT line and is repeated on every
                                ' withdrawal row of that line.
                                WorkSheet.Cells(ContaRighe, Ordinamento).Value = RigaDDT.CodiceIva

                                ' This leaves the column cursor at 14. The next row resets it to 1
                                ' before writing.
                                Ordinamento += 1

                                ' Moving to the next worksheet row here also changes the caller's
                                ' counter, because ContaRighe is ByRef.
                                ContaRighe += 1

                            Next

                        Else

                            'CODICE AZIENDA

                            'Apply styles to current cell
                            WorkSheet.Column(Ordinamento).Width = 20
                            ' Ordinamento is still 1 from the reset before the withdrawal lookup.
                            ' This branch writes the same thirteen columns from the line alone.
                            WorkSheet.Cells(ContaRighe, Ordinamento).StyleName = "StyleBlack"


                            ' This is the same causale mapping as in the withdrawal branch. Both
                            ' copies must be changed together to keep the export consistent.
                            Select Case If(RigaDDT.CausaleVendita Is Nothing, "", RigaDDT.CausaleVendita).Trim

                                Case "OCV"

                                    WorkSheet.Cells(ContaRighe, Ordinamento).Value = "CV15"

                                Case "OC15", "OC"

                                    WorkSheet.Cells(ContaRighe, Ordinamento).Value = "D15"

                                Case "OCP"

                                    WorkSheet.Cells(ContaRighe, Ordinamento).Value = "BC15"

                                Case "OTRD"

                                    WorkSheet.Cells(ContaRighe, Ordinamento).Value = "TR15"

                                Case Else

                                    WorkSheet.Cells(ContaRighe, Ordinamento).Value = (If(RigaDDT.CausaleVendita Is Nothing, "", RigaDDT.CausaleVendita)).Trim

                            End Select

                            'NUMERO FATTURA
                            Ordinamento += 1

                            'Apply styles to current cell
                            WorkSheet.Column(Ordinamento).Width = 20
                            WorkSheet.Cells(ContaRighe, Ordinamento).StyleName = "StyleBlack"
                            WorkSheet.Cells(ContaRighe, Ordinamento).Value = RigaDDT.NumeroDDT

                            'DATA FATTURA
                            Ordinamento += 1

                            'Apply styles to current cell
                            WorkSheet.Column(Ordinamento).Width = 20
                            WorkSheet.Cells(ContaRighe, Ordinamento).StyleName = "StyleBlackCenterData"

                            If (Utility.IsDate(RigaDDT.DataDDT)) Then
                                WorkSheet.Cells(ContaRighe, Ordinamento).Value = DateTime.ParseExact(RigaDDT.DataDDT, "yyyyMMdd", New DateTimeFormatInfo).ToString("dd/MM/yyyy")
                            End If

                            'PARTITA IVA CLIENTE
                            Ordinamento += 1

                            'Apply styles to current cell
                            WorkSheet.Column(Ordinamento).Width = 20
                            WorkSheet.Cells(ContaRighe, Ordinamento).StyleName = "StyleBlack"
                            WorkSheet.Cells(ContaRighe, Ordinamento).Value = RigaDDT.CodiceIntestatario.TrimStart("C")

                            'CODICE CLIENTE
                            Ordinamento += 1

                            'Apply styles to current cell
                            WorkSheet.Column(Ordinamento).Width = 20
                            WorkSheet.Cells(ContaRighe, Ordinamento).StyleName = "StyleBlack"

                            If (RigaDDT.Omaggio) Then

                                WorkSheet.Cells(ContaRighe, Ordinamento).Value = "OM"

                            Else

                                If (DatiCausaleVendita.TipoCausale = FunzioniAnagrafiche.TipoCausaleVendita.Trasporto) Then

                                    WorkSheet.Cells(ContaRighe, Ordinamento).Value = "GCM"

                                Else

                                    WorkSheet.Cells(ContaRighe, Ordinamento).Value = "VM"

                                End If

                            End If

                            'CODICE ELVITIA
                            Ordinamento += 1

                            'Apply styles to current cell
                            WorkSheet.Column(Ordinamento).Width = 20
                            WorkSheet.Cells(ContaRighe, Ordinamento).StyleName = "StyleBlack"
                            WorkSheet.Cells(ContaRighe, Ordinamento).Value = CodiceElvitia

                            'QUANTITA'
                            Ordinamento += 1

                            'Apply styles to current cell
                            WorkSheet.Column(Ordinamento).Width = 20
                            WorkSheet.Cells(ContaRighe, Ordinamento).StyleName = "StyleDecimalBlack_Valori"
                            ' Without withdrawals, the line's own quantity is exported in a single
                            ' row.
                            WorkSheet.Cells(ContaRighe, Ordinamento).Value = RigaDDT.Quantita

                            'DEPOSITO
                            Ordinamento += 1

                            'Apply styles to current cell
                            WorkSheet.Column(Ordinamento).Width = 20
                            WorkSheet.Cells(ContaRighe, Ordinamento).StyleName = "StyleBlack"
                            ' The warehouse also comes from the DDT line when no withdrawal
                            ' exists.
                            WorkSheet.Cells(ContaRighe, Ordinamento).Value = RigaDDT.Magazzino

                            'LOTTO PRODUTTORE
                            Ordinamento += 1

                            'Apply styles to current cell
                            WorkSheet.Column(Ordinamento).Width = 20
                            WorkSheet.Cells(ContaRighe, Ordinamento).StyleName = "StyleBlack"
                            ' No withdrawal means no lot, so the lot column is written empty
                            ' instead of as "XX" or an external code.
                            WorkSheet.Cells(ContaRighe, Ordinamento).Value = ""

                            'SIGLA CODICE ELVITIA
                            Ordinamento += 1

                            'Apply styles to current cell
                            WorkSheet.Column(Ordinamento).Width = 20
                            WorkSheet.Cells(ContaRighe, Ordinamento).StyleName = "StyleBlack"
                            WorkSheet.Cells(ContaRighe, Ordinamento).Value = PrincipioAttivo

                            'CODIGO DEL PRODUTTORE 
                            Ordinamento += 1

                            'Apply styles to current cell
                            WorkSheet.Column(Ordinamento).Width = 20
                            WorkSheet.Cells(ContaRighe, Ordinamento).StyleName = "StyleBlack"

                            ' This uses the header picked up for this line in the second pass, the
                            ' same rule as in the withdrawal branch.
                            If (If(TestataOrdine.IDEsterno Is Nothing, "", TestataOrdine.IDEsterno).Trim <> "") Then
                                WorkSheet.Cells(ContaRighe, Ordinamento).Value = TestataOrdine.IDEsterno
                            Else
                                WorkSheet.Cells(ContaRighe, Ordinamento).Value = ""
                            End If

                            'NUMERO RIGA
                            Ordinamento += 1

                            'Apply styles to current cell
                            WorkSheet.Column(Ordinamento).Width = 20
                            WorkSheet.Cells(ContaRighe, Ordinamento).StyleName = "StyleBlack"

                            ' The row number again comes from the group key, so every line of one
                            ' order row shows the same number.
                            If (LineaOrdinamento > 0) Then
                                WorkSheet.Cells(ContaRighe, Ordinamento).Value = LineaOrdinamento
                            Else
                                WorkSheet.Cells(ContaRighe, Ordinamento).Value = ""
                            End If

                            'CODICE IVA
                            Ordinamento += 1

                            'Apply styles to current cell
                            WorkSheet.Column(Ordinamento).Width = 20
                            WorkSheet.Cells(ContaRighe, Ordinamento).StyleName = "StyleBlack"
                            WorkSheet.Cells(ContaRighe, Ordinamento).Value = RigaDDT.CodiceIva

                            ' After the thirteenth column the cursor is left at 14. It is reset at
                            ' the start of the next line.
                            Ordinamento += 1

                            ' One row is written per line without withdrawals, and the caller's
                            ' row counter advances with it.
                            ContaRighe += 1

                        End If

                    Next

                Next

            End If


            ' The third pass covers lines with no order row. These rows always leave the producer
            ' code and row number columns empty, even when the line has an order key.
            If (Not ListaRigheOrditem Is Nothing AndAlso ListaRigheOrditem.Count > 0) Then

                For Each Rigaditem As FunzioniDDTVendita.RigaDDT In ListaRigheOrditem

                    ' This reset covers both branches of the item line. The no-withdrawal branch
                    ' below starts writing at this column without setting it again.
                    Ordinamento = 1

                    ' This is the same split rule as in the second pass: the part before the first
                    ' underscore is the code, the part after it is the SIGLA column, and a product
                    ' without an underscore leaves the SIGLA column empty.
                    If (If(Rigaditem.Prodotto Is Nothing, "", Rigaditem.Prodotto).Trim.Contains("_")) Then

                        CodiceElvitia = (If(Rigaditem.Prodotto Is Nothing, "", Rigaditem.Prodotto)).Trim.Split("_")(0)
                        PrincipioAttivo = (If(Rigaditem.Prodotto Is Nothing, "", Rigaditem.Prodotto)).Trim.Split("_")(1)

                    Else

                        CodiceElvitia = (If(Rigaditem.Prodotto Is Nothing, "", Rigaditem.Prodotto)).Trim
                        PrincipioAttivo = ""

                    End If

                    ' Withdrawals are looked up the same way as for order-linked lines: by
                    ' destination type, line key and line warehouse.
                    ListaPrelievi = FunzioniQuality.RecuperaPrelievi(DBDataRead, FunzioniControlloQualita.TipoDestinazionePrelievo.RigaDDTVendita, Rigaditem.Chiave, Rigaditem.Magazzino, 0)

                    ' With withdrawals, the line gives one row per withdrawal. Without any, it
                    ' gives one row from its own quantity and warehouse.
                    If (Not ListaPrelievi Is Nothing AndAlso ListaPrelievi.Count > 0) Then

                        For Each Prelievo As FunzioniControlloQualita.Prelievo In ListaPrelievi

                            ' This reset is needed because each withdrawal row starts again at
                            ' column 1 after the previous row left the cursor at 14.
                            Ordinamento = 1

                            If (Not HashLotti.ContainsKey(Prelievo.ChiaveTestataLotto)) Then
                                HashLotti.Add(Prelievo.ChiaveTestataLotto, FunzioniQuality.RecuperaTestataLotto(DBDataRead, Prelievo.ChiaveTestataLotto))
                            End If

                            TestataLotto = HashLotti(Prelievo.ChiaveTestataLotto)
                            If (TestataLotto.Chiave <= 0) Then Throw New Exception("er_RecuperaTestataLotto_" & Prelievo.ChiaveTestataLotto)

                            'CODICE AZIENDA
                            Ordinamento = 1

                            'Apply styles to current cell
                            WorkSheet.Column(Ordinamento).Width = 20
                            ' Column widths and styles match the second pass, so rows from both
                            ' passes line up in the same columns.
                            WorkSheet.Cells(ContaRighe, Ordinamento).StyleName = "StyleBlack"

                            ' This is the causale mapping shared with the second pass: OCV, OC15
                            ' or OC, OCP and OTRD are translated, and anything else passes through
                            ' trimmed.
                            Select Case If(Rigaditem.CausaleVendita Is Nothing, "", Rigaditem.CausaleVendita).Trim

                                Case "OCV"

                                    WorkSheet.Cells(ContaRighe, Ordinamento).Value = "CV15"

                                Case "OC15", "OC"

                                    WorkSheet.Cells(ContaRighe, Ordinamento).Value = "D15"

                                Case "OCP"

                                    WorkSheet.Cells(ContaRighe, Ordinamento).Value = "BC15"

                                Case "OTRD"

                                    WorkSheet.Cells(ContaRighe, Ordinamento).Value = "TR15"

                                Case Else

                                    WorkSheet.Cells(ContaRighe, Ordinamento).Value = (If(Rigaditem.CausaleVendita Is Nothing, "", Rigaditem.CausaleVendita)).Trim

                            End Select

                            'NUMERO FATTURA
                            Ordinamento += 1

                            'Apply styles to current cell
                            WorkSheet.Column(Ordinamento).Width = 20
                            WorkSheet.Cells(ContaRighe, Ordinamento).StyleName = "StyleBlack"
                            WorkSheet.Cells(ContaRighe, Ordinamento).Value = Rigaditem.NumeroDDT

                            'DATA FATTURA
                            Ordinamento += 1

                            'Apply styles to current cell
                            WorkSheet.Column(Ordinamento).Width = 20
                            WorkSheet.Cells(ContaRighe, Ordinamento).StyleName = "StyleBlackCenterData"

                            If (Utility.IsDate(Rigaditem.DataDDT)) Then
                                WorkSheet.Cells(ContaRighe, Ordinamento).Value = DateTime.ParseExact(Rigaditem.DataDDT, "yyyyMMdd", New DateTimeFormatInfo).ToString("dd/MM/yyyy")
                            End If

                            'PARTITA IVA CLIENTE
                            Ordinamento += 1

                            'Apply styles to current cell
                            WorkSheet.Column(Ordinamento).Width = 20
                            WorkSheet.Cells(ContaRighe, Ordinamento).StyleName = "StyleBlack"
                            WorkSheet.Cells(ContaRighe, Ordinamento).Value = Rigaditem.CodiceIntestatario.TrimStart("C")

                            'CODICE CLIENTE
                            Ordinamento += 1

                            'Apply styles to current cell
                            WorkSheet.Column(Ordinamento).Width = 20
                            WorkSheet.Cells(ContaRighe, Ordinamento).StyleName = "StyleBlack"

                            If (Rigaditem.Omaggio) Then

                                WorkSheet.Cells(ContaRighe, Ordinamento).Value = "OM"

                            Else

                                If (DatiCausaleVendita.TipoCausale = FunzioniAnagrafiche.TipoCausaleVendita.Trasporto) Then

                                    WorkSheet.Cells(ContaRighe, Ordinamento).Value = "GCM"

                                Else

                                    WorkSheet.Cells(ContaRighe, Ordinamento).Value = "VM"

                                End If

                            End If

                            'CODICE ELVITIA
                            Ordinamento += 1

                            'Apply styles to current cell
                            WorkSheet.Column(Ordinamento).Width = 20
                            WorkSheet.Cells(ContaRighe, Ordinamento).StyleName = "StyleBlack"
                            WorkSheet.Cells(ContaRighe, Ordinamento).Value = CodiceElvitia

                            'QUANTITA'
                            Ordinamento += 1

                            'Apply styles to current cell
                            WorkSheet.Column(Ordinamento).Width = 20
                            WorkSheet.Cells(ContaRighe, Ordinamento).StyleName = "StyleDecimalBlack_Valori"
                            ' The withdrawn quantity is used, exactly as for order-linked lines.
                            WorkSheet.Cells(ContaRighe, Ordinamento).Value = Prelievo.Quantita

                            'DEPOSITO
                            Ordinamento += 1

                            'Apply styles to current cell
                            WorkSheet.Column(Ordinamento).Width = 20
                            WorkSheet.Cells(ContaRighe, Ordinamento).StyleName = "StyleBlack"
                            WorkSheet.Cells(ContaRighe, Ordinamento).Value = Prelievo.Magazzino

                            'LOTTO PRODUTTORE
                            Ordinamento += 1

                            'Apply styles to current cell
                            WorkSheet.Column(Ordinamento).Width = 20
                            WorkSheet.Cells(ContaRighe, Ordinamento).StyleName = "StyleBlack"

                            ' A fictitious lot becomes "XX". Any other lot writes its external
                            ' code from the cached header.
                            If (TestataLotto.TipoLotto = FunzioniControlloQualita.TipoLotto.Fittizio) Then
                                WorkSheet.Cells(ContaRighe, Ordinamento).Value = "XX"
                            Else
                                WorkSheet.Cells(ContaRighe, Ordinamento).Value = TestataLotto.LottoEsterno
                            End If

                            'SIGLA CODICE ELVITIA
                            Ordinamento += 1

                            'Apply styles to current cell
                            WorkSheet.Column(Ordinamento).Width = 20
                            WorkSheet.Cells(ContaRighe, Ordinamento).StyleName = "StyleBlack"
                            WorkSheet.Cells(ContaRighe, Ordinamento).Value = PrincipioAttivo

                            'CODIGO DEL PRODUTTORE 
                            Ordinamento += 1

                            'Apply styles to current cell
                            WorkSheet.Column(Ordinamento).Width = 20
                            WorkSheet.Cells(ContaRighe, Ordinamento).StyleName = "StyleBlack"
                            ' No order header is consulted in this pass, so the producer code
                            ' column is always empty for these rows.
                            WorkSheet.Cells(ContaRighe, Ordinamento).Value = ""

                            'NUMERO RIGA
                            Ordinamento += 1

                            'Apply styles to current cell
                            WorkSheet.Column(Ordinamento).Width = 20
                            WorkSheet.Cells(ContaRighe, Ordinamento).StyleName = "StyleBlack"
                            ' There is no order row to number, so this column is always empty
                            ' here.
                            WorkSheet.Cells(ContaRighe, Ordinamento).Value = ""

                            'CODICE IVA
                            Ordinamento += 1

                            'Apply styles to current cell
                            WorkSheet.Column(Ordinamento).Width = 20
                            WorkSheet.Cells(ContaRighe, Ordinamento).StyleName = "StyleBlack"
                            ' The VAT code comes from the line and is repeated on each of its
                            ' withdrawal rows.
                            WorkSheet.Cells(ContaRighe, Ordinamento).Value = Rigaditem.CodiceIva

                            Ordinamento += 1

                            ' Each withdrawal row advances the caller's row counter.
                            ContaRighe += 1

                        Next

                    Else

                        'CODICE AZIENDA

                        'Apply styles to current cell
                        WorkSheet.Column(Ordinamento).Width = 20
                        ' Ordinamento is still 1 from the reset at the top of this iteration.
                        WorkSheet.Cells(ContaRighe, Ordinamento).StyleName = "StyleBlack"

                        Select Case If(Rigaditem.CausaleVendita Is Nothing, "", Rigaditem.CausaleVendita).Trim

                            Case "OCV"

                                WorkSheet.Cells(ContaRighe, Ordinamento).Value = "CV15"

                            Case "OC15", "OC"

                                WorkSheet.Cells(ContaRighe, Ordinamento).Value = "D15"

                            Case "OCP"

                                WorkSheet.Cells(ContaRighe, Ordinamento).Value = "BC15"

                            Case "OTRD"

                                WorkSheet.Cells(ContaRighe, Ordinamento).Value = "TR15"

                            Case Else

                                WorkSheet.Cells(ContaRighe, Ordinamento).Value = (If(Rigaditem.CausaleVendita Is Nothing, "", Rigaditem.CausaleVendita)).Trim

                        End Select

                        'NUMERO FATTURA
                        Ordinamento += 1

                        'Apply styles to current cell
                        WorkSheet.Column(Ordinamento).Width = 20
                        WorkSheet.Cells(ContaRighe, Ordinamento).StyleName = "StyleBlack"
                        WorkSheet.Cells(ContaRighe, Ordinamento).Value = Rigaditem.NumeroDDT

                        'DATA FATTURA
                        Ordinamento += 1

                        'Apply styles to current cell
                        WorkSheet.Column(Ordinamento).Width = 20
                        WorkSheet.Cells(ContaRighe, Ordinamento).StyleName = "StyleBlackCenterData"

                        If (Utility.IsDate(Rigaditem.DataDDT)) Then
                            WorkSheet.Cells(ContaRighe, Ordinamento).Value = DateTime.ParseExact(Rigaditem.DataDDT, "yyyyMMdd", New DateTimeFormatInfo).ToString("dd/MM/yyyy")
                        End If

                        'PARTITA IVA CLIENTE
                        Ordinamento += 1

                        'Apply styles to current cell
                        WorkSheet.Column(Ordinamento).Width = 20
                        WorkSheet.Cells(ContaRighe, Ordinamento).StyleName = "StyleBlack"
                        WorkSheet.Cells(ContaRighe, Ordinamento).Value = Rigaditem.CodiceIntestatario.TrimStart("C")

                        'CODICE CLIENTE
                        Ordinamento += 1

                        'Apply styles to current cell
                        WorkSheet.Column(Ordinamento).Width = 20
                        WorkSheet.Cells(ContaRighe, Ordinamento).StyleName = "StyleBlack"

                        If (Rigaditem.Omaggio) Then

                            WorkSheet.Cells(ContaRighe, Ordinamento).Value = "OM"

                        Else

                            If (DatiCausaleVendita.TipoCausale = FunzioniAnagrafiche.TipoCausaleVendita.Trasporto) Then

                                WorkSheet.Cells(ContaRighe, Ordinamento).Value = "GCM"

                            Else

                                WorkSheet.Cells(ContaRighe, Ordinamento).Value = "VM"

                            End If

                        End If

                        'CODICE ELVITIA
                        Ordinamento += 1

                        'Apply styles to current cell
                        WorkSheet.Column(Ordinamento).Width = 20
                        WorkSheet.Cells(ContaRighe, Ordinamento).StyleName = "StyleBlack"
                        WorkSheet.Cells(ContaRighe, Ordinamento).Value = CodiceElvitia

                        'QUANTITA'
                        Ordinamento += 1

                        'Apply styles to current cell
                        WorkSheet.Column(Ordinamento).Width = 20
                        WorkSheet.Cells(ContaRighe, Ordinamento).StyleName = "StyleDecimalBlack_Valori"
                        ' The line's own quantity is used because no withdrawal was found.
                        WorkSheet.Cells(ContaRighe, Ordinamento).Value = Rigaditem.Quantita

                        'DEPOSITO
                        Ordinamento += 1

                        'Apply styles to current cell
                        WorkSheet.Column(Ordinamento).Width = 20
                        WorkSheet.Cells(ContaRighe, Ordinamento).StyleName = "StyleBlack"
                        WorkSheet.Cells(ContaRighe, Ordinamento).Value = Rigaditem.Magazzino

                        'LOTTO PRODUTTORE
                        Ordinamento += 1

                        'Apply styles to current cell
                        WorkSheet.Column(Ordinamento).Width = 20
                        WorkSheet.Cells(ContaRighe, Ordinamento).StyleName = "StyleBlack"
                        ' No withdrawal means no lot, so the lot column is empty.
                        WorkSheet.Cells(ContaRighe, Ordinamento).Value = ""

                        'SIGLA CODICE ELVITIA
                        Ordinamento += 1

                        'Apply styles to current cell
                        WorkSheet.Column(Ordinamento).Width = 20
                        WorkSheet.Cells(ContaRighe, Ordinamento).StyleName = "StyleBlack"
                        WorkSheet.Cells(ContaRighe, Ordinamento).Value = PrincipioAttivo

                        'CODIGO DEL PRODUTTORE 
                        Ordinamento += 1

                        'Apply styles to current cell
                        WorkSheet.Column(Ordinamento).Width = 20
                        WorkSheet.Cells(ContaRighe, Ordinamento).StyleName = "StyleBlack"
                        ' These item-only rows never carry a producer code.
                        WorkSheet.Cells(ContaRighe, Ordinamento).Value = ""

                        'NUMERO RIGA
                        Ordinamento += 1

                        'Apply styles to current cell
                        WorkSheet.Column(Ordinamento).Width = 20
                        WorkSheet.Cells(ContaRighe, Ordinamento).StyleName = "StyleBlack"
                        WorkSheet.Cells(ContaRighe, Ordinamento).Value = ""

                        'CODICE IVA
                        Ordinamento += 1

                        'Apply styles to current cell
                        WorkSheet.Column(Ordinamento).Width = 20
                        WorkSheet.Cells(ContaRighe, Ordinamento).StyleName = "StyleBlack"
                        ' The VAT code of the line closes the row in column 13.
                        WorkSheet.Cells(ContaRighe, Ordinamento).Value = Rigaditem.CodiceIva

                        Ordinamento += 1

                        ' After this the caller's counter points at the first free row for
                        ' whatever it writes next.
                        ContaRighe += 1

                    End If

                Next

            End If


            ' Success means every line was written. ContaRighe has moved forward by the number of
            ' rows produced.
            Return True

        Catch ex As Exception

            ' Any failure is logged with the current user. This covers a missing causale, missing
            ' order or lot headers, non-numeric group keys and errors from the worksheet or the
            ' database. Rows written before the failure stay in the worksheet, and ContaRighe
            ' keeps its advanced value, because nothing here removes them.
            Utility.LogRecord(ex, Login.Utente)

            ' This reports the header's DDT number, or an empty string if the failure came before
            ' it was read.
            DocConErrore = NumeroDocumento

            ' False tells the caller that this document's body is incomplete. The reason is only
            ' in the log.
            Return False

        End Try

    End Function

End Class
