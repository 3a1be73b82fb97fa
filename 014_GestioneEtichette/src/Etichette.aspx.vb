' Turns pending label records into definitive ones and adds new label rows, each tied to a source
' document row chosen by request parameters. Both public methods read the reference-type code, the
' header and row keys and the current tab (the label type) from the request. They open an ODBC
' connection from Login.DBAziendaString and do all their work in one transaction. Any exception
' logs the error, rolls the transaction back and shows the "er_InserisciEtichetta" window,
' whatever step failed. The Finally blocks close the connection only when it is not already
' closed, so the explicit Close after Commit is never repeated.
Imports PWKernel
Imports TelnoVan
Imports Siberix.ReportWriter
Imports System.Globalization
Imports OnBarcode.Barcode
Imports GestioneEtichette.PWCodiciQRCode.QRCode
Imports System.Drawing.Printing
Imports System.Drawing

Partial Public Class OperazioniEtichette
    Inherits System.Web.UI.UserControl

#Region "Dichiarazioni"

    ''' <summary>
    ''' Supplies the company database connection string for every connection opened here, and the
    ''' user name passed to the error log.
    ''' </summary>
    Dim Login As TelnoVan.TelnoVan.StrutturaLogin
    ''' <summary>
    ''' Helper used for error logging, for code-table lookups (GetCodeValue) and for date
    ''' validation.
    ''' </summary>
    Dim Utility As TelnoVan.TelnoVan
    ''' <summary>
    ''' Every label read, insert and delete goes through this member. Each call gets the caller's
    ''' open connection and transaction, so they commit or roll back as one unit.
    ''' </summary>
    Dim FunzioniEtichette As FunzioniEtichette
    Dim FunzioniDDTFornitore As FunzioniDDTFornitore
    Dim FunzioniControlloQualita As FunzioniControlloQualita
    Dim FunzioniOrdiniProduzione As FunzioniOrdiniProduzione
    Dim FunzioniAllestimentiVendita As FunzioniAllestimentiVendita
    Dim FunzioniDDTVendita As FunzioniDDTVendita
    Dim FunzioniFattureVendita As FunzioniFattureVendita
    Dim FunzioniMagazzino As FunzioniMagazzino

    'caso in cui la virgola decimale è rappresentata da un puntino
    Dim FormatoDecimali As NumberFormatInfo

#End Region

#Region "Etichette"

    ''' <summary>
    ''' Confirms, for one source reference and one label type, every pending label: each is inserted
    ''' as a definitive label and then its pending record is deleted. Because both steps run in one
    ''' transaction, a failure on any label leaves every pending record in place and no new label
    ''' saved. If the reference type matches none of the eight cases, nothing is read and an empty
    ''' transaction is committed.
    ''' </summary>
    Public Sub ConfermaSospesiPerTipoEtichetta()


        'APRO LA COMUNICAZIONE CON IL DATABASE
        Dim ConnessioneDB As New Odbc.OdbcConnection
        ' Starts as Nothing so the Catch block can tell whether the transaction was ever begun,
        ' for example when Open itself fails.
        Dim TransazioneDB As Odbc.OdbcTransaction = Nothing

        Try

            ConnessioneDB.ConnectionString = Login.DBAziendaString
            ConnessioneDB.Open()
            TransazioneDB = ConnessioneDB.BeginTransaction()


            ' Appending "" turns a missing request value into an empty string, so an absent or
            ' blank parameter leaves the key at 0 instead of failing. A non-numeric value fails
            ' the implicit conversion and ends up in the Catch block.
            Dim ChiaveRigaRiferimento As Integer = 0
            If (Request("rigariferimento") & "").Trim <> "" Then
                ChiaveRigaRiferimento = Request("rigariferimento")
            End If

            Dim ChiaveTestataRiferimento As Integer = 0
            If (Request("testatariferimento") & "").Trim <> "" Then
                ChiaveTestataRiferimento = Request("testatariferimento")
            End If

            ' The current tab number is read as the label type. An empty or non-numeric tab makes
            ' Integer.Parse throw a FormatException after the transaction has begun, so the
            ' rollback path runs.
            Dim TipoEtichetta As FunzioniEtichette.TipoEtichetta = Integer.Parse((Request("tabattuale") & "").Trim)

            ' The request value is a string compared with Integer case values, so it is compared
            ' numerically. For example "3" selects the DDTVendita branch, and a non-numeric text
            ' raises a cast error that is caught below.
            Select Case Request("tiporigariferimento")

                ' All eight branches follow the same steps and differ only in the reference type
                ' passed to the lookup. A change to the confirm logic has to be made in each of
                ' them.
                Case CInt(FunzioniEtichette.TipoRiferimento.DDTFornitore) '1

                    ' Only pending labels that match this reference type, this header and row pair
                    ' and the selected label type are returned. An empty list means the loop does
                    ' nothing and the commit still runs.
                    Dim ElencoTemp As ArrayList = FunzioniEtichette.RecuperaEtichette_InSospeso_DaRiferimento(ConnessioneDB, TransazioneDB, _
                                                                                                              FunzioniEtichette.TipoRiferimento.DDTFornitore, _
                                                                                                              ChiaveTestataRiferimento, ChiaveRigaRiferimento, TipoEtichetta)

                    For Each ElementoTemp As FunzioniEtichette.Etichetta In ElencoTemp

                        Dim Etichetta As FunzioniEtichette.Etichetta = ElementoTemp

                        ' The definitive label copies every field of the pending one, including
                        ' the QR key. A result of zero or less counts as a failed insert and
                        ' aborts the whole confirmation.
                        If FunzioniEtichette.InserisciEtichetta(ConnessioneDB, TransazioneDB, Etichetta.TipoEtichetta, Etichetta.CodiceProdotto, _
                                                              Etichetta.ChiaveTestataLotto, Etichetta.UM, Etichetta.Quantita, Etichetta.TipoRiferimento, _
                                                              Etichetta.ChiaveRigaRiferimento, Etichetta.ChiaveTestataRiferimento, _
                                                              Etichetta.Elemento, Etichetta.Periodo, Etichetta.ChiaveQr) <= 0 Then
                            Throw New Exception("er_InserisciEtichetta")
                        End If

                        ' The pending record is deleted only after its copy is inserted, inside
                        ' the same transaction, so a label is never left both pending and
                        ' confirmed once the commit succeeds.
                        If FunzioniEtichette.EliminaEtichetta_InSospeso(ConnessioneDB, TransazioneDB, Etichetta.Chiave) = False Then
                            Throw New Exception("er_EliminaEtichetta_InSospeso")
                        End If

                    Next

                ' Allestimento reference: the steps are the same as the DDTFornitore branch.
                Case CInt(FunzioniEtichette.TipoRiferimento.Allestimento) '2

                    Dim ElencoTemp As ArrayList = FunzioniEtichette.RecuperaEtichette_InSospeso_DaRiferimento(ConnessioneDB, TransazioneDB, _
                                                                                                          FunzioniEtichette.TipoRiferimento.Allestimento, _
                                                                                                          ChiaveTestataRiferimento, ChiaveRigaRiferimento, TipoEtichetta)

                    For Each ElementoTemp As FunzioniEtichette.Etichetta In ElencoTemp

                        Dim Etichetta As FunzioniEtichette.Etichetta = ElementoTemp

                        If FunzioniEtichette.InserisciEtichetta(ConnessioneDB, TransazioneDB, Etichetta.TipoEtichetta, Etichetta.CodiceProdotto, _
                                                              Etichetta.ChiaveTestataLotto, Etichetta.UM, Etichetta.Quantita, Etichetta.TipoRiferimento, _
                                                              Etichetta.ChiaveRigaRiferimento, Etichetta.ChiaveTestataRiferimento, _
                                                              Etichetta.Elemento, Etichetta.Periodo, Etichetta.ChiaveQr) <= 0 Then
                            Throw New Exception("er_InserisciEtichetta")
                        End If

                        If FunzioniEtichette.EliminaEtichetta_InSospeso(ConnessioneDB, TransazioneDB, Etichetta.Chiave) = False Then
                            Throw New Exception("er_EliminaEtichetta_InSospeso")
                        End If

                    Next

                ' DDTVendita reference: the steps are the same as the DDTFornitore branch.
                Case CInt(FunzioniEtichette.TipoRiferimento.DDTVendita) '3

                    Dim ElencoTemp As ArrayList = FunzioniEtichette.RecuperaEtichette_InSospeso_DaRiferimento(ConnessioneDB, TransazioneDB, _
                                                                                                          FunzioniEtichette.TipoRiferimento.DDTVendita, _
                                                                                                          ChiaveTestataRiferimento, ChiaveRigaRiferimento, TipoEtichetta)

                    For Each ElementoTemp As FunzioniEtichette.Etichetta In ElencoTemp

                        Dim Etichetta As FunzioniEtichette.Etichetta = ElementoTemp

                        If FunzioniEtichette.InserisciEtichetta(ConnessioneDB, TransazioneDB, Etichetta.TipoEtichetta, Etichetta.CodiceProdotto, _
                                                              Etichetta.ChiaveTestataLotto, Etichetta.UM, Etichetta.Quantita, Etichetta.TipoRiferimento, _
                                                              Etichetta.ChiaveRigaRiferimento, Etichetta.ChiaveTestataRiferimento, _
                                                              Etichetta.Elemento, Etichetta.Periodo, Etichetta.ChiaveQr) <= 0 Then
                            Throw New Exception("er_InserisciEtichetta")
                        End If

                        If FunzioniEtichette.EliminaEtichetta_InSospeso(ConnessioneDB, TransazioneDB, Etichetta.Chiave) = False Then
                            Throw New Exception("er_EliminaEtichetta_InSospeso")
                        End If

                    Next

                ' FattureAcquisto reference: here pending labels are confirmed even though
                ' NuovaRiga inserts none for this type.
                Case CInt(FunzioniEtichette.TipoRiferimento.FattureAcquisto) '4

                    Dim ElencoTemp As ArrayList = FunzioniEtichette.RecuperaEtichette_InSospeso_DaRiferimento(ConnessioneDB, TransazioneDB, _
                                                                                                          FunzioniEtichette.TipoRiferimento.FattureAcquisto, _
                                                                                                          ChiaveTestataRiferimento, ChiaveRigaRiferimento, TipoEtichetta)

                    For Each ElementoTemp As FunzioniEtichette.Etichetta In ElencoTemp

                        Dim Etichetta As FunzioniEtichette.Etichetta = ElementoTemp

                        If FunzioniEtichette.InserisciEtichetta(ConnessioneDB, TransazioneDB, Etichetta.TipoEtichetta, Etichetta.CodiceProdotto, _
                                                              Etichetta.ChiaveTestataLotto, Etichetta.UM, Etichetta.Quantita, Etichetta.TipoRiferimento, _
                                                              Etichetta.ChiaveRigaRiferimento, Etichetta.ChiaveTestataRiferimento, _
                                                              Etichetta.Elemento, Etichetta.Periodo, Etichetta.ChiaveQr) <= 0 Then
                            Throw New Exception("er_InserisciEtichetta")
                        End If

                        If FunzioniEtichette.EliminaEtichetta_InSospeso(ConnessioneDB, TransazioneDB, Etichetta.Chiave) = False Then
                            Throw New Exception("er_EliminaEtichetta_InSospeso")
                        End If

                    Next

                ' FattureVendita reference: the steps are the same as the DDTFornitore branch.
                Case CInt(FunzioniEtichette.TipoRiferimento.FattureVendita) '5

                    Dim ElencoTemp As ArrayList = FunzioniEtichette.RecuperaEtichette_InSospeso_DaRiferimento(ConnessioneDB, TransazioneDB, _
                                                                                                          FunzioniEtichette.TipoRiferimento.FattureVendita, _
                                                                                                          ChiaveTestataRiferimento, ChiaveRigaRiferimento, TipoEtichetta)

                    For Each ElementoTemp As FunzioniEtichette.Etichetta In ElencoTemp

                        Dim Etichetta As FunzioniEtichette.Etichetta = ElementoTemp

                        If FunzioniEtichette.InserisciEtichetta(ConnessioneDB, TransazioneDB, Etichetta.TipoEtichetta, Etichetta.CodiceProdotto, _
                                                              Etichetta.ChiaveTestataLotto, Etichetta.UM, Etichetta.Quantita, Etichetta.TipoRiferimento, _
                                                              Etichetta.ChiaveRigaRiferimento, Etichetta.ChiaveTestataRiferimento, _
                                                              Etichetta.Elemento, Etichetta.Periodo, Etichetta.ChiaveQr) <= 0 Then
                            Throw New Exception("er_InserisciEtichetta")
                        End If

                        If FunzioniEtichette.EliminaEtichetta_InSospeso(ConnessioneDB, TransazioneDB, Etichetta.Chiave) = False Then
                            Throw New Exception("er_EliminaEtichetta_InSospeso")
                        End If

                    Next

                ' VersamentoProduzione reference: the steps are the same as the DDTFornitore
                ' branch.
                Case CInt(FunzioniEtichette.TipoRiferimento.VersamentoProduzione) '6

                    Dim ElencoTemp As ArrayList = FunzioniEtichette.RecuperaEtichette_InSospeso_DaRiferimento(ConnessioneDB, TransazioneDB, _
                                                                                                          FunzioniEtichette.TipoRiferimento.VersamentoProduzione, _
                                                                                                          ChiaveTestataRiferimento, ChiaveRigaRiferimento, TipoEtichetta)

                    For Each ElementoTemp As FunzioniEtichette.Etichetta In ElencoTemp

                        Dim Etichetta As FunzioniEtichette.Etichetta = ElementoTemp

                        If FunzioniEtichette.InserisciEtichetta(ConnessioneDB, TransazioneDB, Etichetta.TipoEtichetta, Etichetta.CodiceProdotto, _
                                                              Etichetta.ChiaveTestataLotto, Etichetta.UM, Etichetta.Quantita, Etichetta.TipoRiferimento, _
                                                              Etichetta.ChiaveRigaRiferimento, Etichetta.ChiaveTestataRiferimento, _
                                                              Etichetta.Elemento, Etichetta.Periodo, Etichetta.ChiaveQr) <= 0 Then
                            Throw New Exception("er_InserisciEtichetta")
                        End If

                        If FunzioniEtichette.EliminaEtichetta_InSospeso(ConnessioneDB, TransazioneDB, Etichetta.Chiave) = False Then
                            Throw New Exception("er_EliminaEtichetta_InSospeso")
                        End If

                    Next

                ' MovimentoInventario reference: the steps are the same as the DDTFornitore
                ' branch.
                Case CInt(FunzioniEtichette.TipoRiferimento.MovimentoInventario) '7

                    Dim ElencoTemp As ArrayList = FunzioniEtichette.RecuperaEtichette_InSospeso_DaRiferimento(ConnessioneDB, TransazioneDB, _
                                                                                                          FunzioniEtichette.TipoRiferimento.MovimentoInventario, _
                                                                                                          ChiaveTestataRiferimento, ChiaveRigaRiferimento, TipoEtichetta)

                    For Each ElementoTemp As FunzioniEtichette.Etichetta In ElencoTemp

                        Dim Etichetta As FunzioniEtichette.Etichetta = ElementoTemp

                        If FunzioniEtichette.InserisciEtichetta(ConnessioneDB, TransazioneDB, Etichetta.TipoEtichetta, Etichetta.CodiceProdotto, _
                                                              Etichetta.ChiaveTestataLotto, Etichetta.UM, Etichetta.Quantita, Etichetta.TipoRiferimento, _
                                                              Etichetta.ChiaveRigaRiferimento, Etichetta.ChiaveTestataRiferimento, _
                                                              Etichetta.Elemento, Etichetta.Periodo, Etichetta.ChiaveQr) <= 0 Then
                            Throw New Exception("er_InserisciEtichetta")
                        End If

                        If FunzioniEtichette.EliminaEtichetta_InSospeso(ConnessioneDB, TransazioneDB, Etichetta.Chiave) = False Then
                            Throw New Exception("er_EliminaEtichetta_InSospeso")
                        End If

                    Next

                ' MovimentoMagazzino reference: the steps are the same as the DDTFornitore branch.
                Case CInt(FunzioniEtichette.TipoRiferimento.MovimentoMagazzino) '8

                    Dim ElencoTemp As ArrayList = FunzioniEtichette.RecuperaEtichette_InSospeso_DaRiferimento(ConnessioneDB, TransazioneDB, _
                                                                                                          FunzioniEtichette.TipoRiferimento.MovimentoMagazzino, _
                                                                                                          ChiaveTestataRiferimento, ChiaveRigaRiferimento, TipoEtichetta)

                    For Each ElementoTemp As FunzioniEtichette.Etichetta In ElencoTemp
                        Dim Etichetta As FunzioniEtichette.Etichetta = ElementoTemp

                        If FunzioniEtichette.InserisciEtichetta(ConnessioneDB, TransazioneDB, Etichetta.TipoEtichetta, Etichetta.CodiceProdotto, _
                                                              Etichetta.ChiaveTestataLotto, Etichetta.UM, Etichetta.Quantita, Etichetta.TipoRiferimento, _
                                                              Etichetta.ChiaveRigaRiferimento, Etichetta.ChiaveTestataRiferimento, _
                                                              Etichetta.Elemento, Etichetta.Periodo, Etichetta.ChiaveQr) <= 0 Then
                            Throw New Exception("er_InserisciEtichetta")
                        End If

                        If FunzioniEtichette.EliminaEtichetta_InSospeso(ConnessioneDB, TransazioneDB, Etichetta.Chiave) = False Then
                            Throw New Exception("er_EliminaEtichetta_InSospeso")
                        End If

                    Next

            End Select

            ' The commit happens only after every pending label of the list has been moved.
            TransazioneDB.Commit()
            ConnessioneDB.Close()

        Catch ex As Exception

            ' The error is logged and shown in an error window, so the user can tell a failed
            ' confirmation from a successful one; the labels window is then drawn again.
            Utility.LogRecord(ex, Login.Utente)

            ' Rollback is skipped when the failure came before BeginTransaction, for example a
            ' failed Open.
            If TransazioneDB IsNot Nothing Then
                TransazioneDB.Rollback()
            End If

            ' The same message key is shown for every failure. The more specific keys such as
            ' "er_EliminaEtichetta_InSospeso" reach only the log record.
            GeneraWindowInformazioni("er_InserisciEtichetta")

        Finally

            ' This runs on success, on failure and on the early exits, and closes only a
            ' connection that is still open.
            If ConnessioneDB.State <> ConnectionState.Closed Then
                ConnessioneDB.Close()
            End If

        End Try

    End Sub

    ''' <summary>
    ''' Adds one definitive label for the source row named in the request, using the typed quantity
    ''' and the selected label type. Product, unit of measure, lot, element code and the month text
    ''' come from the source document, which is looked up according to the reference type. It
    ''' returns silently, without touching the database, when the quantity is blank or when a
    ''' lot-bound label type has no lot.
    ''' </summary>
    Public Sub NuovaRiga()


        Dim ConnessioneDB As New Odbc.OdbcConnection
        Dim TransazioneDB As Odbc.OdbcTransaction = Nothing

        Try

            ' The quantity is checked before the connection is opened, so the early Exit Sub below
            ' leaves nothing to close. The Finally block then sees a closed connection.
            Dim Quantita As Double = 0.0
            If (Request("quantita") & "").Trim <> "" Then

                ' Commas are turned into dots and the text is parsed with FormatoDecimali. For
                ' example "2,5" becomes "2.5" and parses to 2.5. A value such as "1.234,5" becomes
                ' "1.234.5", fails to parse and goes to the Catch block.
                Quantita = Double.Parse(Request("quantita").Replace(",", "."), FormatoDecimali)
            Else
                Exit Sub
            End If

            Dim TipoEtichetta As FunzioniEtichette.TipoEtichetta = Integer.Parse((Request("tabattuale") & "").Trim)
            ' GetCodeValue's result for the SOGGETTOALOTTO column of the current label type is
            ' read as a Boolean. When it is true, an empty "lotto" parameter ends the method with
            ' no message and no insert.
            If CBool(Utility.GetCodeValue(Login.DBAziendaString, "an_etichette", Integer.Parse((Request("tabattuale") & "").Trim), "CODICE", "SOGGETTOALOTTO", True, Nothing, "")) Then
                If (Request("lotto") & "").Trim = "" Then Exit Sub
            End If

            ' A blank or missing parameter leaves the key at 0. The lookups below then find no row
            ' and raise their own errors.
            Dim ChiaveRigaRiferimento As Integer = 0
            If (Request("rigariferimento") & "").Trim <> "" Then
                ChiaveRigaRiferimento = Request("rigariferimento")
            End If

            Dim ChiaveTestataRiferimento As Integer = 0
            If (Request("testatariferimento") & "").Trim <> "" Then
                ChiaveTestataRiferimento = Request("testatariferimento")
            End If

            ConnessioneDB.ConnectionString = Login.DBAziendaString
            ConnessioneDB.Open()
            TransazioneDB = ConnessioneDB.BeginTransaction()

            ' The branch decides which document row is read and which of its fields become
            ' product, lot, element code and month. The request string is compared numerically
            ' with the integer cases.
            Select Case Request("tiporigariferimento")

                Case CInt(FunzioniEtichette.TipoRiferimento.DDTFornitore) '1

                    ' DDT supplier rows carry their own lot, so the request's "lotto" value is not
                    ' used in this branch. A returned Chiave of zero or less is treated as "row
                    ' not found".
                    Dim RigaDDT As FunzioniDDTFornitore.RigaDDT = FunzioniDDTFornitore.RecuperaRigaDDTFornitore(ConnessioneDB, TransazioneDB, ChiaveRigaRiferimento, False, FunzioniCommenti.ModalitaRestituzioneNota.Normale)
                    If RigaDDT.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaDDTFornitore")

                    ' The document date is stored in yyyyMMdd form and parsed with a fresh
                    ' DateTimeFormatInfo. It is rewritten as two-digit month, the date separator,
                    ' then four-digit year. ToString gets no provider, so the separator printed
                    ' for "/" follows the current thread culture. A date that is not exactly eight
                    ' valid digits throws and rolls back.
                    Dim MeseDocumento As String = DateTime.ParseExact(CStr(RigaDDT.DataDDT), "yyyyMMdd", New DateTimeFormatInfo).ToString("MM/yyyy")

                    ' The supplier code is stored as the label's element code and the DDT header
                    ' key as the header reference. No QR key is passed.
                    If FunzioniEtichette.InserisciEtichetta(ConnessioneDB, TransazioneDB, TipoEtichetta, RigaDDT.Prodotto, RigaDDT.ChiaveTestataLotto, RigaDDT.UnitaMisura, Quantita, _
                                                            FunzioniEtichette.TipoRiferimento.DDTFornitore, RigaDDT.Chiave, RigaDDT.ChiaveDDT, _
                                                            RigaDDT.Fornitore, MeseDocumento, "") <= 0 Then Throw New Exception("er_InserisciEtichetta")

                Case CInt(FunzioniEtichette.TipoRiferimento.Allestimento) '2

                    ' Allestimento rows take the lot from the request instead of the document row,
                    ' and use the row's CodiceElemento as the element code.
                    Dim RigaAllestimento As FunzioniAllestimentiVendita.RigaAllestimento = FunzioniAllestimentiVendita.RecuperaRigaAllestimentoVendita(ConnessioneDB, TransazioneDB, ChiaveRigaRiferimento, False, FunzioniCommenti.ModalitaRestituzioneNota.Normale)
                    If RigaAllestimento.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaAllestimentoVendita")

                    Dim MeseDocumento As String = DateTime.ParseExact(CStr(RigaAllestimento.DataAllestimento), "yyyyMMdd", New DateTimeFormatInfo).ToString("MM/yyyy")
                    Dim ChiaveLotto As Integer = 0
                    ' An empty "lotto" gives lot key 0, which is allowed when the label type is
                    ' not lot-bound (see the SOGGETTOALOTTO check above).
                    If (Request("lotto") & "").Trim <> "" Then ChiaveLotto = Request("lotto")

                    If FunzioniEtichette.InserisciEtichetta(ConnessioneDB, TransazioneDB, TipoEtichetta, RigaAllestimento.Prodotto, ChiaveLotto, RigaAllestimento.UnitaMisura, Quantita, _
                                                            FunzioniEtichette.TipoRiferimento.Allestimento, RigaAllestimento.Chiave, RigaAllestimento.ChiaveAllestimento, _
                                                            RigaAllestimento.CodiceElemento, MeseDocumento, "") <= 0 Then Throw New Exception("er_InserisciEtichetta")

                Case CInt(FunzioniEtichette.TipoRiferimento.DDTVendita) '3

                    ' Sales DDT rows take the lot from the request and use the customer code as
                    ' the element code. ChiaveDDT is converted with CInt to match the Integer
                    ' header-key parameter.
                    Dim RigaDDT As FunzioniDDTVendita.RigaDDT = FunzioniDDTVendita.RecuperaRigaDDTVendita(ConnessioneDB, TransazioneDB, ChiaveRigaRiferimento, False, FunzioniCommenti.ModalitaRestituzioneNota.Normale)
                    If RigaDDT.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaDDTVendita")

                    Dim MeseDocumento As String = DateTime.ParseExact(CStr(RigaDDT.DataDDT), "yyyyMMdd", New DateTimeFormatInfo).ToString("MM/yyyy")
                    Dim ChiaveLotto As Integer = 0
                    If (Request("lotto") & "").Trim <> "" Then ChiaveLotto = Request("lotto")

                    If FunzioniEtichette.InserisciEtichetta(ConnessioneDB, TransazioneDB, TipoEtichetta, RigaDDT.Prodotto, ChiaveLotto, RigaDDT.UnitaMisura, Quantita, _
                                                            FunzioniEtichette.TipoRiferimento.DDTVendita, RigaDDT.Chiave, CInt(RigaDDT.ChiaveDDT), _
                                                            RigaDDT.CodiceIntestatario, MeseDocumento, "") <= 0 Then Throw New Exception("er_InserisciEtichetta")

                Case CInt(FunzioniEtichette.TipoRiferimento.FattureAcquisto) '4

                Case CInt(FunzioniEtichette.TipoRiferimento.FattureVendita) '5

                    ' Sales invoice rows follow the same pattern as sales DDTs: the lot comes from
                    ' the request and the customer code is the element code.
                    Dim RigaFattura As FunzioniFattureVendita.RigaFattura = FunzioniFattureVendita.RecuperaRigaFatturaVendita(ConnessioneDB, TransazioneDB, ChiaveRigaRiferimento, False, FunzioniCommenti.ModalitaRestituzioneNota.Normale)
                    If RigaFattura.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaFatturaVendita")

                    Dim MeseDocumento As String = DateTime.ParseExact(CStr(RigaFattura.DataFattura), "yyyyMMdd", New DateTimeFormatInfo).ToString("MM/yyyy")
                    Dim ChiaveLotto As Integer = 0
                    If (Request("lotto") & "").Trim <> "" Then ChiaveLotto = Request("lotto")

                    If FunzioniEtichette.InserisciEtichetta(ConnessioneDB, TransazioneDB, TipoEtichetta, RigaFattura.Prodotto, ChiaveLotto, RigaFattura.UnitaMisura, Quantita, _
                                                            FunzioniEtichette.TipoRiferimento.FattureVendita, RigaFattura.Chiave, CInt(RigaFattura.ChiaveFattura), _
                                                            RigaFattura.CodiceIntestatario, MeseDocumento, "") <= 0 Then Throw New Exception("er_InserisciEtichetta")

                Case CInt(FunzioniEtichette.TipoRiferimento.VersamentoProduzione) '6

                    ' For production output the row key points to the output record. Its order key
                    ' is then used to load the production order, whose date and product drive the
                    ' label.
                    Dim Versamento As FunzioniOrdiniProduzione.VersamentoProduzione = FunzioniOrdiniProduzione.RecuperaVersamentoProduzione(ConnessioneDB, TransazioneDB, ChiaveRigaRiferimento)
                    If Versamento.Chiave <= 0 Then Throw New Exception("er_RecuperaVersamentoProduzione")
                    Dim RigaOP As FunzioniOrdiniProduzione.OrdineProduzione = FunzioniOrdiniProduzione.RecuperaRigaOrdineProduzione(ConnessioneDB, TransazioneDB, Versamento.ChiaveOrdine, False, FunzioniCommenti.ModalitaRestituzioneNota.Normale)
                    If RigaOP.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaOrdineProduzione")
                    Dim MeseDocumento As String = DateTime.ParseExact(CStr(RigaOP.DataOrdine), "yyyyMMdd", New DateTimeFormatInfo).ToString("MM/yyyy")
                    ' The lot is found from the order's product, the Accettazione lot type and the
                    ' order number used as the external lot code. The request's "lotto" is not
                    ' used here.
                    Dim TestataLotto As FunzioniControlloQualita.TestataLotto = FunzioniControlloQualita.RecuperaTestataLottoDaLottoEsterno(ConnessioneDB, TransazioneDB, RigaOP.CodiceProdotto, FunzioniControlloQualita.TipoLotto.Accettazione, RigaOP.NumeroOrdine, "")
                    If TestataLotto.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataLottoAAA")

                    ' The output record key is the row reference and the order key is the header
                    ' reference. The element code is left empty.
                    If FunzioniEtichette.InserisciEtichetta(ConnessioneDB, TransazioneDB, TipoEtichetta, RigaOP.CodiceProdotto, TestataLotto.Chiave, RigaOP.UnitaMisura, Quantita, _
                                                            FunzioniEtichette.TipoRiferimento.VersamentoProduzione, Versamento.Chiave, RigaOP.Chiave, "", _
                                                            MeseDocumento, "") <= 0 Then Throw New Exception("er_InserisciEtichetta")

                Case CInt(FunzioniEtichette.TipoRiferimento.MovimentoInventario) '7

                    ' The inventory row lookup takes the key as text, hence the CStr conversion.
                    Dim RigaInventario As FunzioniMagazzino.RigaInventario = FunzioniMagazzino.RecuperaRigaInventario(ConnessioneDB, TransazioneDB, CStr(ChiaveRigaRiferimento))
                    If RigaInventario.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaInventario")
                    Dim MeseDocumento As String = ""
                    ' Unlike the other branches, a missing or invalid lot date does not fail here;
                    ' the month text just stays empty.
                    If Utility.IsDate(CStr(RigaInventario.DataLotto)) Then MeseDocumento = DateTime.ParseExact(CStr(RigaInventario.DataLotto), "yyyyMMdd", New DateTimeFormatInfo).ToString("MM/yyyy")
                    ' Inventory rows supply no unit of measure, so the product's UM is read
                    ' through GetCodeValue. GetCodeValue gets the connection string, not the open
                    ' transaction.
                    Dim UMProdotto As String = CStr(Utility.GetCodeValue(Login.DBAziendaString, "an_prod", RigaInventario.CodiceProdotto, "CODICE", "UM", True, Nothing, ""))

                    ' The header reference is 0 because inventory rows are inserted with no header
                    ' key.
                    If FunzioniEtichette.InserisciEtichetta(ConnessioneDB, TransazioneDB, TipoEtichetta, RigaInventario.CodiceProdotto, RigaInventario.ChiaveTestataLottoEsistente, UMProdotto, Quantita, _
                                                            FunzioniEtichette.TipoRiferimento.MovimentoInventario, RigaInventario.Chiave, 0, "", MeseDocumento, "") <= 0 Then Throw New Exception("er_InserisciEtichetta")

                Case CInt(FunzioniEtichette.TipoRiferimento.MovimentoMagazzino) '8

                    ' The movement record is loaded by the row key.
                    Dim Movimento As FunzioniMagazzino.MovimentoMagazzino = FunzioniMagazzino.RecuperaMovimentoMagazzino(ConnessioneDB, TransazioneDB, ChiaveRigaRiferimento)
                    ' The check is on the movement's lot key rather than its own key, so a
                    ' movement with no lot stops with "er_RecuperaMovimentoMagazzino".
                    If Movimento.ChiaveLotto <= 0 Then Throw New Exception("er_RecuperaMovimentoMagazzino")
                    Dim MeseDocumento As String = DateTime.ParseExact(CStr(Movimento.Data), "yyyyMMdd", New DateTimeFormatInfo).ToString("MM/yyyy")

                    If FunzioniEtichette.InserisciEtichetta(ConnessioneDB, TransazioneDB, TipoEtichetta, Movimento.Prodotto, Movimento.ChiaveLotto, Movimento.UnitaMisura, Quantita, _
                                                            FunzioniEtichette.TipoRiferimento.MovimentoMagazzino, Movimento.Chiave, 0, "", MeseDocumento, "") <= 0 Then Throw New Exception("er_InserisciEtichetta")

            End Select

            ' Each branch inserts at most one label, so the commit saves one row or none.
            TransazioneDB.Commit()
            ConnessioneDB.Close()

        Catch ex As Exception

            ' The rollback comes before logging here, while the confirm method logs first. In both
            ' methods the user sees the same generic message.
            If TransazioneDB IsNot Nothing Then
                TransazioneDB.Rollback()
            End If

            Utility.LogRecord(ex, Login.Utente)

            GeneraWindowInformazioni("er_InserisciEtichetta")

        Finally

            ' Covers the early Exit Sub paths as well, where the connection was never opened and
            ' the close is skipped.
            If ConnessioneDB.State <> ConnectionState.Closed Then
                ConnessioneDB.Close()
            End If

        End Try

    End Sub

#End Region

End Class
