' Builds the data section of a pro forma invoice PDF by adding a row and a nested table to the
' main report table. It fills that table in order with the header, the document lines and a
' divider, then closes with a blank spacer bordered on the sides. Any exception is logged against
' the current user and not raised, so the section may be left partly built.
Imports System.Drawing.Color
Imports System.Drawing.Printing
Imports Siberix.Report
Imports Siberix.Report.Table
Imports TelnoVan
Imports System.Drawing
Imports System.Data.SqlTypes
Imports System.Data.Odbc

Partial Public Class Velvoro_FatturaProForma


    ''' <summary>
    ''' ElencoIva is passed by reference into the document-lines step.
    ''' </summary>
    Private Sub PDF_Body_Dati(ByRef DBData As Odbc.OdbcConnection, ByVal TablePrincipale As Siberix.Report.Table.ITable, _
                              ByVal ObjFatPro As PWKernel.FunzioniFattureProforma.TestataFatturaProforma, _
                              ByRef ElencoIva As Hashtable, ByVal Cliente As PWKernel.FunzioniElementi.AnagraficaElementi, ByVal ModalitaStampa As String)

        Try
            Dim RigaPrincipale As Siberix.Report.Table.IRow = TablePrincipale.AddRow

            Dim CellaPrincipaleEbay As Siberix.Report.Table.ICell = RigaPrincipale.AddCell
            Dim TableBodyDati As Siberix.Report.Table.ITable = CellaPrincipaleEbay.AddTable
            ' Zero spacing lets the nested rows sit edge to edge inside the main cell.
            TableBodyDati.Spacings.All = 0

            ' >>>>>>>>>>>>   [ INIZIO INTESTAZIONE ]

            '------------------------------------------------  [ GLOBALE ]
            PDF_Body_Dati_Intestazione(DBData, TableBodyDati, ObjFatPro, Cliente, ModalitaStampa)

            '------------------------------------------------  [ RIGHE Documento ]
            PDF_Body_Dati_RigheDoc(DBData, TableBodyDati, ObjFatPro, ElencoIva, Cliente)

            '------------------------------------------------  [ FILETTO Tra dati e dettali vari ]
            PDF_Body_Dati_RigheDoc_Divider(TableBodyDati)

            Dim RigaInterlinea As Siberix.Report.Table.IRow = TableBodyDati.AddRow
            Dim CellInterlinea As Siberix.Report.Table.ICell = RigaInterlinea.AddCell
            ' The spacer spans the full width of the nested table.
            CellInterlinea.Width = New RelativeWidth(100)

            ' Only left and right borders are set, so the side lines continue below the divider
            ' without closing the box.
            CellInterlinea.Borders.Left = New Border(Siberix.Graphics.Pens.Black)
            CellInterlinea.Borders.Right = New Border(Siberix.Graphics.Pens.Black)


            Dim Group1 As Siberix.Report.IGroup = CellInterlinea.AddGroup
            Dim DefaultStretcher As Siberix.Report.IStretcher = Group1.AddStretcher
            ' A stretcher with Clearance 140 governs how the blank bordered area extends.
            DefaultStretcher.Clearance = 140

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try

    End Sub


End Class
