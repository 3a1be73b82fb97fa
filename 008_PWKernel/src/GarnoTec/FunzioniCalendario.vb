Imports PWKernel
Imports System.Data.SqlClient
Namespace Global.PWKernel
Partial Public Class FunzioniCalendario


    ''' <summary>
    ''' Values are set explicitly, so reordering or adding members leaves each existing member's
    ''' number unchanged.
    ''' </summary>
    Enum TipoGiornoCalendario
        Lavorativo = 0
        Festa = 1
        Ferie = 2
        Reperibilita = 3
        Normale = Lavorativo
        Festivo = Festa
    End Enum



    ''' <summary>
    ''' Being a Structure, a Pausa read from a list is a copy; changing its fields leaves the stored
    ''' item unchanged.
    ''' </summary>
    Public Structure Pausa
        ''' <summary>
        ''' Id pausa
        ''' </summary>
        Public Chiave As Int32


        ''' <summary>
        ''' impianto
        ''' </summary>
        Public Impianto As String


        ''' <summary>
        ''' data di inizio di validità
        ''' </summary>
        Public ValiditaDa As Int32
        ''' <summary>
        ''' data fine di validità
        ''' </summary>
        Public ValiditaA As Int32

        ''' <summary>
        ''' Descrizione
        ''' </summary>
        Public Descrizione As String

        ''' <summary>
        ''' Ora inizio
        ''' </summary>
        Public OraInizio As TimeSpan

        ''' <summary>
        ''' Ora fine
        ''' </summary>
        Public OraFine As TimeSpan
    End Structure

    Public Structure tipoCalendar
        Public chiave As Integer
        Public descrizione As String
        Public userOwner As String
        Public color As String
        Public Programma As String
    End Structure


End Class
End Namespace
