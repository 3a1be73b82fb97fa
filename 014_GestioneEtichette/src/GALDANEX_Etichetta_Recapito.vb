' Builds a PDF of address labels from a comma-separated list of record codes and returns the
' output of Utility.CryptData on the published file path. GeneraEtichetta loads each code's record
' with all its addresses and calls PDF once per address, which appends one section holding the
' name and address. The constructor must run first, because both methods use the login, path,
' logging and lookup helpers it creates. A failure in the main loop discards the whole run and
' returns "", while a failure inside one label is only logged.
Imports PWKernel
Imports Siberix.Report
Imports Siberix.Graphics
Imports System.Collections.specialized
Imports System.Collections
Imports Siberix.Report.Text
Imports Siberix.Report.Table


Public Class GALDANEX_Etichetta_Recapito

    ''' <summary>
    ''' The user context for both helpers; its Utente goes into log records and its DBAziendaString
    ''' is used for the country lookup.
    ''' </summary>
    Private Login As TelnoVan.TelnoVan.StrutturaLogin
    Private Utility As TelnoVan.TelnoVan
    Private FunzioniElementi As PWKernel.FunzioniElementi


    Public Sub New(ByVal LoginValue As TelnoVan.TelnoVan.StrutturaLogin, _
                   ByVal LanguageValue As System.Collections.Generic.Dictionary(Of String, String))
        Login = LoginValue
        Utility = New TelnoVan.TelnoVan(Login)
        FunzioniElementi = New PWKernel.FunzioniElementi(Login)
    End Sub

    ''' <summary>
    ''' Returns the CryptData result, or "" on any error. For "A1, ,B2", the blank middle item is
    ''' skipped; if A1 has two addresses and B2 has one, three sections are published.
    ''' </summary>
    Public Function GeneraEtichetta(ByVal ListaIntestatari As String) As String

        Dim PDFFile As String = ""
        Dim FileNameInternal As String = ""
        Dim PDFFileName As String = ""

        Try

            '-----------PRIMA DI TUTTO RINOMINO IL NOME DEL FILE CON UN NOME INTERNO UNIVOCO GLOBALE, LO FACCIO RICONOSCERE COME PDF-----------------
            FileNameInternal = "Recapiti_" & DateTime.Now.ToString("yyyyMMddHHmm") & "_" & Guid.NewGuid().ToString("N") & ".pdf"
            ' The timestamp has minute resolution, so a GUID keeps two runs in the same minute
            ' on different file names in the same folder.
            PDFFileName = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.Temp, "GENERIC", "", "", 0, "") & FileNameInternal


            '-----------ISTANZIO IL DOCUMENTO E GLI ATTRIBUISCO IL DOCUMENTO----------------
            Dim Report As Siberix.Report.Report = New Siberix.Report.Report()

            ' A Nothing list becomes "", which splits into one empty item, so no section is added
            ' before Publish. Items are tested trimmed but passed to the lookup untrimmed.
            Dim RecapitiIntestatari() As String = If(ListaIntestatari, "").Trim.Split(","c)
            For Each RecapitoIntestatario As String In RecapitiIntestatari

                If If(RecapitoIntestatario, "").Trim <> "" Then

                    Dim Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi
                    Intestatario = FunzioniElementi.PrelevaAnagraficaElementi(RecapitoIntestatario, PWKernel.FunzioniElementi.ModalitaRecuperoindirizzi.Tutti, False, False, False, False, False)
                    ' An empty Codice counts as not found; the throw skips Publish, so earlier
                    ' valid codes produce no file either.
                    If If(Intestatario.Codice, "").Trim = "" Then
                        Throw New Exception("er_PrelevaAnagraficaElementi")
                    End If

                    ' A record with no addresses adds nothing to the report.
                    For Each Recapito As PWKernel.FunzioniElementi.AnagraficaIndirizzo In Intestatario.Indirizzi
                        PDF(Report, Intestatario, Recapito)
                    Next

                End If

            Next


            '----------------GENERO GRAFICAMENTE IL DOCUMENTO-------------------

            Report.Publish(PDFFileName, Siberix.Report.FileFormat.PDF)

            '-----------------CRITTOGRAFO IL RISULTATO PER LA TRASMISSIONE----------
            PDFFile = Utility.CryptData(PDFFileName)

        Catch ex As Exception

            ' An empty string is the only failure signal the caller receives.
            Utility.LogRecord(ex, Login.Utente)
            PDFFile = ""

        End Try

        Return PDFFile

    End Function

    ''' <summary>
    ''' Errors here are logged and swallowed so the remaining labels still print; a section added
    ''' before the error stays in the report, partly filled.
    ''' </summary>
    Private Sub PDF(ByRef Report As Siberix.Report.Report, _
                    ByVal Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi, _
                    ByVal Recapito As PWKernel.FunzioniElementi.AnagraficaIndirizzo)

        Try

            'SETTAGGIO FOGLIO
            Dim Section As Section.ISection = Report.AddSection
            ' The section is 566 high and 377 wide, with landscape orientation also set.
            Section.PageSize.Height = 566
            Section.PageSize.Width = 377
            Section.PageOrientation = PageOrientation.Landscape

            'STILI TESTO
            Dim TextStyleTitleDescriptionTitle As New Text.Style(New Font("Times New Roman", 44, FontStyle.Bold), Brushes.Black)
            Dim TextStyleTitleDescriptionSubTitle As New Text.Style(New Font("Times New Roman", 40, FontStyle.Bold), Brushes.Black)


            'CREAZIONE TABELLA PRINCIPALE
            Dim Table As ITable = Section.AddTable
            ' The table fills the whole section with two rows: the name first, then the address.
            Table.Width = New RelativeWidth(100)
            Table.Height = New RelativeHeight(100)


            Dim Row As IRow = Table.AddRow


            'PRIMA COLONNA
            Dim Cell As ICell = Row.AddCell
            Cell.Alignment.Vertical = Alignment.Middle
            Cell.Alignment.Horizontal = Alignment.Left
            ' This top padding of 50, against 5 on the second row, moves the name away from the
            ' top edge.
            Cell.Paddings.Top = 50
            Cell.Paddings.Bottom = 10
            Cell.Paddings.Left = 20
            Cell.Paddings.Right = 20

            Dim ItemProdotto As Text.IText

            'NOME INTESTATARIO
            ItemProdotto = Cell.AddText
            ItemProdotto.Style = TextStyleTitleDescriptionTitle
            ItemProdotto.Alignment = TextAlignment.Left
            ItemProdotto.AddContent(Intestatario.RagioneSociale)

            'INSERISCO LA CELLA SEPARATRICE ("A CAPO", ALTRIMENTI TUTTI GLI ELEMENTI STAREBBERO SULLA STESSA RIGA)
            Row = Table.AddRow


            Cell = Row.AddCell
            Cell.Alignment.Vertical = Alignment.Middle
            Cell.Alignment.Horizontal = Alignment.Left
            Cell.Paddings.Top = 5
            Cell.Paddings.Bottom = 10
            Cell.Paddings.Left = 20
            Cell.Paddings.Right = 20

            'NOME DELL'INDIRIZZO
            ItemProdotto = Cell.AddText
            ItemProdotto.Style = TextStyleTitleDescriptionSubTitle
            ItemProdotto.Alignment = TextAlignment.Left


            'VIA E CIVICO
            ItemProdotto.AddContent(Recapito.Via.ToUpper & " " & Recapito.Civico.ToUpper)
            'A CAPO
            ItemProdotto.AddContent(System.Environment.NewLine)
            'CAP E LOCALITA
            ItemProdotto.AddContent(Recapito.CAP.ToUpper & " " & Recapito.Localita.ToUpper)
            'A CAPO
            ItemProdotto.AddContent(System.Environment.NewLine)
            'NAZIONE
            If Recapito.Nazione > 0 Then ItemProdotto.AddContent((Utility.GetCodeValue(Login.DBAziendaString, "an_nazioni", Recapito.Nazione, "CODICE", "DESCRIZIONE", False, Nothing, "") & "").ToString.ToUpper)

        Catch ex As Exception
            'QUI DEVO LO STESSO STAMPARE ALTRIMENTI PERDO ORE PRODUTTIVE
            Utility.LogRecord(ex, Login.Utente)
        End Try

    End Sub

End Class
