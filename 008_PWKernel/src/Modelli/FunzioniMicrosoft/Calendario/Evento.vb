' Holds a calendar event's fields and converts its metadata to and from a string-keyed dictionary.
' FromAdditionalData reads the keys Company, Type, Code and Other into the four metadata fields,
' and AdditionalDataDict writes the same keys back, so the two round-trip every field that is not
' Nothing.
Namespace Modelli.FunzioniMicrosoft.Calendario

    Public Class Evento
        Public IDUtente As String
        Public IDCalendario As String
        Public IDEvento As String
        Public Oggetto As String
        Public Corpo As String
        Public DataInizio As DateTime
        Public DataFine As DateTime
        Public GiornoIntero As Boolean
        Public Metadata As MetadataEvento
        Public Disponibilita As DisponibilitaEvento
    End Class

    Public Structure MetadataEvento
        Public Azienda As String
        Public Programma As String
        Public Codice As String
        Public Altro As String

        ''' <summary>
        ''' A Nothing dictionary yields a value whose four fields are all Nothing, and any missing
        ''' key leaves its field Nothing too.
        ''' </summary>
        Public Shared Function FromAdditionalData(AdditionalData As Dictionary(Of String, Object)) As MetadataEvento
            Dim MetaData As MetadataEvento

            If AdditionalData Is Nothing Then Return Metadata

            AdditionalData.TryGetValue("Company", MetaData.Azienda)
            AdditionalData.TryGetValue("Type", MetaData.Programma)
            AdditionalData.TryGetValue("Code", MetaData.Codice)
            AdditionalData.TryGetValue("Other", MetaData.Altro)

            Return Metadata
        End Function

        ''' <summary>
        ''' Fields that are Nothing are left out, so each read builds a new dictionary that may be
        ''' empty.
        ''' </summary>
        Public ReadOnly Property AdditionalDataDict As Dictionary(Of String, Object)
            Get
                Dim AdditionalData As New Dictionary(Of String, Object)

                If Azienda IsNot Nothing Then
                    AdditionalData.Add("Company", Azienda)
                End If

                If Programma IsNot Nothing Then
                    AdditionalData.Add("Type", Programma)
                End If

                If Codice IsNot Nothing Then
                    AdditionalData.Add("Code", Codice)
                End If

                If Altro IsNot Nothing Then
                    AdditionalData.Add("Other", Altro)
                End If

                Return AdditionalData
            End Get
        End Property
    End Structure
End Namespace
