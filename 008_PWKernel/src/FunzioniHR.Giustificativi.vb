' Exposes the justification code of Giustificativo under two more names and sorts an update by its
' Inserisci, Modifica and Elimina flags into three overlapping checks: inserted, modified or
' deleted, and inserted only.
Partial Public Class FunzioniHR

    Partial Public Structure Giustificativo
        ''' <summary>The justification code (column GIUSTIFICATIVO): another name for CodiceGiustificativo.</summary>
        Public Property Giustificativo As String
            Get
                Return CodiceGiustificativo
            End Get
            Set(value As String)
                CodiceGiustificativo = value
            End Set
        End Property
        ''' <summary>
        ''' Read-only alias: it returns the same code as Giustificativo, but it cannot set it.
        ''' </summary>
        Public ReadOnly Property fi As String
            Get
                Return CodiceGiustificativo
            End Get
        End Property
    End Structure

    Private Shared Function GiustificativoInserito(Info As InfoAggiornaGiustificativo) As Boolean
        Return Info.Inserisci
    End Function

    Private Shared Function GiustificativoModificatoOEliminato(Info As InfoAggiornaGiustificativo) As Boolean
        ' An entry flagged both Inserisci and Modifica passes here and also in
        ' GiustificativoInserito.
        Return Info.Modifica OrElse Info.Elimina
    End Function

    ''' <summary>Slices inserted for the entry, dropped when the entry itself is modified instead.</summary>
    Private Shared Function StessoGiustificativo_NonProgrammato(Info As InfoAggiornaGiustificativo) As Boolean
        ' With Inserisci=True and Modifica=True the result is False, because either other flag
        ' excludes it.
        Return Info.Inserisci AndAlso Not Info.Modifica AndAlso Not Info.Elimina
    End Function

End Class
