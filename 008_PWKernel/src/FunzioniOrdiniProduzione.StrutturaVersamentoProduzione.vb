' Declares a structure, nested in the partial FunzioniOrdiniProduzione class, that only holds
' data: integer keys, timestamps, three decimal quantities, a printed flag and a user string.
Imports System.Drawing.Imaging
Imports Ionic.Zip
Imports TelnoVan.DateTimeHelper
Imports PWKernel.FunzioniPWKernel
Imports PWKernel.FunzioniDatabase
Imports PWKernel.FunzioniRilevazioneDati
Imports PWKernel.FunzioniMateriali
Imports TelnoVan
Imports TelnoVan.Numeric

Partial Public Class FunzioniOrdiniProduzione

    ''' <summary>
    ''' Struttura di un versamento di produzione
    ''' </summary>
    Structure VersamentoProduzione
        ''' <summary>
        ''' As a value type, an assigned or passed copy is independent, and unset fields default to
        ''' zero, Nothing or False.
        ''' </summary>
        Public Chiave, ChiaveRilevazione As Integer
        Public ChiaveProgramma As Integer
        Public ChiaveFase As Integer
        Public ChiaveOrdine As Integer
        Public DataOra As Date
        Public Quantita As Decimal
        Public QuantitaRecuperata As Decimal
        Public QuantitaNonRecuperata As Decimal
        Public Stampato As Boolean
        Public PwInUsr As String
        Public PwInData As Date
    End Structure

End Class
