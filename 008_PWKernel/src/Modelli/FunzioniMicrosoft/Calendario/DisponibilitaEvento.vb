' Defines the availability states a calendar event can show.
Namespace Modelli.FunzioniMicrosoft.Calendario

    Public Enum DisponibilitaEvento

        Nessuno
        Disponibile
        AltraPostazioneDiLavoro
        Provvisorio
        Occupato
        FuoriSede

    End Enum

End Namespace
