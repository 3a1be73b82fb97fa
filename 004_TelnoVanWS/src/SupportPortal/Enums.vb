Namespace SupportPortal
    ''' <summary>
    ''' Livelli di priorità dei Ticket
    ''' </summary>
    Public Enum SupportPriority
        ''' <summary>
        ''' Priorità bassa
        ''' </summary>
        Low = 0
        ''' <summary>
        ''' Priorità media
        ''' </summary>
        Medium = 1
        ''' <summary>
        ''' Priorità alta
        ''' </summary>
        High = 2
        ''' <summary>
        ''' Priorità bloccante
        ''' </summary>
        Blocking = 3
    End Enum

    ''' <summary>
    ''' Numbering starts at 1, so an unassigned TicketBaseState holds 0, which names no state, not
    ''' Bozza.
    ''' </summary>
    Public Enum TicketBaseState
        Bozza = 1
        InAttesa = 2
        InCorso = 3
        Chiuso = 4
    End Enum
End Namespace
