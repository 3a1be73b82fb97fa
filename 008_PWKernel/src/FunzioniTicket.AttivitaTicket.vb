Partial Public Class FunzioniTicket
    Partial Public Structure AttivitaTicket
        ''' <summary>Activity type code as text (as listed in the TIPIATTPRINC parameter).</summary>
        Public ReadOnly Property TipoAttivita As String
            Get
                Return CInt(Tipo).ToString
            End Get
        End Property
        Public ReadOnly Property TemplateAttivita As String
            Get
                Return TipoAttivita
            End Get
        End Property
        ''' <summary>The opening report of the ticket: a root comment.</summary>
        Public ReadOnly Property AttivitaInizialeSegnalazione As Boolean
            Get
                Return Tipo = FunzioniTicket.TipoAttivita.Commento AndAlso ChiaveAttivitaPadre <= 0
            End Get
        End Property
        Public ReadOnly Property AttivitaChiusuraTicket As Boolean
            Get
                Return Tipo = FunzioniTicket.TipoAttivita.Chiusura
            End Get
        End Property
    End Structure
End Class
