Imports PdfSharp.Pdf
Imports PdfSharp.Pdf.IO

''' <summary>Joins the invoice PDFs of a block print (OperazioniFatture.StampaBloccoFatture) into one file.</summary>
Public Class BloccoFatture

    Private Login As TelnoVan.TelnoVan.StrutturaLogin
    Private Utility As TelnoVan.TelnoVan

    Public Sub New(ByVal LoginValue As TelnoVan.TelnoVan.StrutturaLogin, ByVal ListaParametri As Dictionary(Of String, String), ByVal ListaFunzioni As Dictionary(Of String, String), ByVal IndirizzoDictionary As String)
        Login = LoginValue
        Utility = New TelnoVan.TelnoVan(Login)
    End Sub

    ''' <summary>ListaFatture holds the encrypted paths of the PDFs, in print order. Returns the plain path of the joined PDF, "" on failure.</summary>
    Public Function StampaReportPDF(ByVal ListaFatture As ArrayList) As String
        Try
            Dim Documento As New PdfDocument
            For Each Fattura As String In ListaFatture
                Dim Percorso As String = Utility.DecryptData(Fattura)
                If Not System.IO.File.Exists(Percorso) Then Throw New Exception("er_filenontrovato_" & Percorso)
                Using Sorgente As PdfDocument = PdfReader.Open(Percorso, PdfDocumentOpenMode.Import)
                    For Each Pagina As PdfPage In Sorgente.Pages
                        Documento.AddPage(Pagina)
                    Next
                End Using
            Next
            Dim Uscita As String = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.Temp) & "BloccoFatture_" & Login.Utente & "_" & Now.ToString("yyyyMMddHHmmss") & ".pdf"
            Documento.Save(Uscita)
            Return Uscita
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        End Try
    End Function

End Class
