Imports OfficeOpenXml
Imports OfficeOpenXml.Style
Imports System.IO

''' <summary>
''' Builds the single-sheet "Config" workbook holding only the header row for label configuration
''' imports.
''' </summary>
Public Class TemplateImportConfigLabels
    Private Login As TelnoVan.TelnoVan.StrutturaLogin
    Private Utility As TelnoVan.TelnoVan

    Sub New(ByVal LoginValue As TelnoVan.TelnoVan.StrutturaLogin)
        Try
            Login = LoginValue
            Utility = New TelnoVan.TelnoVan(Login)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Genera file in Excel
    ''' </summary>
    Public Function GeneraXls() As String
        Try
            ' creo workbook e worksheet 
            Dim percorso As String = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.HTTPErrore, "GENERIC", "", "", 0, "") + "ImportConfigLabels.xlsx"
            Dim fileXls As FileInfo = New FileInfo(percorso)
            ' An earlier template on this path would be opened (and its "Config" sheet added twice): it is written anew.
            If fileXls.Exists Then fileXls.Delete()
            ' The package is bound to the fixed file name under the CreatePath folder, and Save
            ' writes to that same file on every call.
            Using excel As ExcelPackage = New ExcelPackage(fileXls)
                Dim ws As ExcelWorksheet = excel.Workbook.Worksheets.Add("Config")
                ' genera lo stile 
                GeneraXls_Style(ws)
                ' EPPlus rows and columns are 1-based. The header takes this counter ByRef and
                ' leaves it at 2, the first free row.
                Dim contaRighe As Integer = 1
                ' riga di intestazione 
                GeneraXls_Header(ws, contaRighe)
                ' salva file 
                excel.Save()
            End Using
            ' The path is returned only after Save and disposal of the package. A header or style
            ' failure inside the helpers still yields a path.
            Return percorso
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            ' Nothing means no usable template. Callers must check before using the path.
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Aggiunge lo stile 
    ''' </summary>
    Private Sub GeneraXls_Style(ByRef WorkSheet As ExcelWorksheet)
        Try
            ' crea lo stile di una riga 
            Dim stile As OfficeOpenXml.Style.XmlAccess.ExcelNamedStyleXml
            ' stile intestazione 
            stile = WorkSheet.Workbook.Styles.CreateNamedStyle("StyleHeader")
            ' allineamento 
            stile.Style.HorizontalAlignment = ExcelHorizontalAlignment.Left
            stile.Style.VerticalAlignment = ExcelVerticalAlignment.Center
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Genera riga di intestazione 
    ''' </summary>
    Private Sub GeneraXls_Header(ByRef WorkSheet As ExcelWorksheet, ByRef ContaRighe As Integer)
        Try
            ' Headers go left to right in this fixed order, each 15 wide. A new column needs its
            ' own width, value and increment before the styling step.
            Dim ContaColonne As Integer = 1
            ' stato
            WorkSheet.Column(ContaColonne).Width = 15
            WorkSheet.Cells(ContaRighe, ContaColonne).Value = "STATO"
            ' incrementa colonne
            ContaColonne += 1
            ' tipologia
            WorkSheet.Column(ContaColonne).Width = 15
            WorkSheet.Cells(ContaRighe, ContaColonne).Value = "TIPOLOGIA"
            ' incrementa colonne
            ContaColonne += 1
            ' prodotto
            WorkSheet.Column(ContaColonne).Width = 15
            WorkSheet.Cells(ContaRighe, ContaColonne).Value = "PRODOTTO"
            ' incrementa colonne
            ContaColonne += 1
            ' formato
            WorkSheet.Column(ContaColonne).Width = 15
            WorkSheet.Cells(ContaRighe, ContaColonne).Value = "FORMATO"
            ' incrementa colonne
            ContaColonne += 1
            ' stampante
            WorkSheet.Column(ContaColonne).Width = 15
            WorkSheet.Cells(ContaRighe, ContaColonne).Value = "STAMPANTE"
            ' incrementa colonne
            ContaColonne += 1
            ' usa loghi
            WorkSheet.Column(ContaColonne).Width = 15
            WorkSheet.Cells(ContaRighe, ContaColonne).Value = "LOGHI"
            ' incrementa colonne
            ContaColonne += 1
            ' nazione 
            WorkSheet.Column(ContaColonne).Width = 15
            WorkSheet.Cells(ContaRighe, ContaColonne).Value = "NAZIONE"
            ' incrementa colonne
            ContaColonne += 1
            ' id elemento 
            WorkSheet.Column(ContaColonne).Width = 15
            WorkSheet.Cells(ContaRighe, ContaColonne).Value = "ELEMENTO"
            ' incrementa colonne
            ContaColonne += 1
            ' numero copie 
            WorkSheet.Column(ContaColonne).Width = 15
            WorkSheet.Cells(ContaRighe, ContaColonne).Value = "COPIE"
            ' incrementa colonne
            ContaColonne += 1
            ' utente 
            WorkSheet.Column(ContaColonne).Width = 15
            WorkSheet.Cells(ContaRighe, ContaColonne).Value = "UTENTE"
            ' incrementa colonne
            ContaColonne += 1
            ' modalità copie   
            WorkSheet.Column(ContaColonne).Width = 15
            WorkSheet.Cells(ContaRighe, ContaColonne).Value = "MODCOPIE"
            ' incrementa colonne
            ContaColonne += 1
            ' sovrascrivi
            WorkSheet.Column(ContaColonne).Width = 15
            WorkSheet.Cells(ContaRighe, ContaColonne).Value = "SOVRASCRIVI"
            ' incrementa colonne
            ContaColonne += 1
            ' stampa automatica 
            WorkSheet.Column(ContaColonne).Width = 15
            WorkSheet.Cells(ContaRighe, ContaColonne).Value = "AUTOSTAMPA"
            ' incrementa colonne
            ContaColonne += 1
            ' codice asta stampa
            WorkSheet.Column(ContaColonne).Width = 15
            WorkSheet.Cells(ContaRighe, ContaColonne).Value = "CODASTAMPA"
            ' incrementa colonne
            ContaColonne += 1
            ' incrementa codice etichetta 
            WorkSheet.Column(ContaColonne).Width = 15
            WorkSheet.Cells(ContaRighe, ContaColonne).Value = "INCREMENTAETICH"
            ' incrementa colonne
            ContaColonne += 1
            ' utilizza pallet id
            WorkSheet.Column(ContaColonne).Width = 15
            WorkSheet.Cells(ContaRighe, ContaColonne).Value = "UTILIZZAPALLETID"
            ' incrementa colonne
            ContaColonne += 1
            ' imposta lo stile ad una riga 
            WorkSheet.Cells(ContaRighe, 1, ContaRighe, ContaColonne - 1).StyleName = "StyleHeader"
            ' incrementa le righe 
            ContaRighe += 1
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
End Class
