Imports System.Runtime.Caching

Namespace WSCache
Public Module CacheCommon

#Region "Cache Policy"

    ''' <summary>
    ''' Return a 2 hours time for caching
    ''' </summary>
    Public ReadOnly Property LongTime() As DateTimeOffset
        Get
            ' Read on every access, so each call returns a new absolute expiry from now. A stored
            ' copy would make later entries expire early.
            Return DateTimeOffset.UtcNow.AddHours(2)
        End Get
    End Property

    ''' <summary>
    ''' Return a 60 minutes time for caching
    ''' </summary>
    Public ReadOnly Property MediumTime() As DateTimeOffset
        Get
            Return DateTimeOffset.UtcNow.AddMinutes(60)
        End Get
    End Property

    ''' <summary>
    ''' Return a 15 minutes time for caching
    ''' </summary>
    Public ReadOnly Property ShortTime() As DateTimeOffset
        Get
            ' The same applies here: it is recomputed from the current UTC time on each read.
            Return DateTimeOffset.UtcNow.AddMinutes(15)
        End Get
    End Property

#End Region

End Module
End Namespace
