' Holds one medical visit record as a nested value type with no behaviour of its own, so callers
' fill and read its fields directly.
Imports System.Data.SqlClient
Imports TelnoVan

''' <summary>
''' Medicina del Lavoro/Visite Mediche
''' Risk Analysis
''' </summary>
Partial Public Class FunzioniHR

    ''' <summary>
    ''' Being a Structure, assignment copies every field, so edits made to a copy never reach the
    ''' original.
    ''' </summary>
    Public Structure VisitaMedica
        Dim Inuse As Boolean
        Dim UserInuse As String
        Dim PrgInuse As String

        Dim PWData As Date
        Dim PWUtente As String
        Dim PWProgramma As String
        Dim Stato As String

        '-- Record specific fields -------------
        Dim Ditta As String
        Dim Chiave As Integer
        Dim CodiceDipendente As String
        Dim ChiaveAnagrafica As Integer
        Dim OggettoVisita As String
        Dim Medico As String
        Dim DataOra As Date
        Dim Completato As Boolean
        Dim PeriodoValidita As Integer
        ''' <summary>
        ''' Pairs with PeriodoValidita, whose integer carries no unit by itself.
        ''' </summary>
        Dim TipoPeriodoValidita As TipoPeriodo
        Dim Esito As String
        Dim Note As String
        Dim ChiaveCertificato As Integer
    End Structure

End Class
