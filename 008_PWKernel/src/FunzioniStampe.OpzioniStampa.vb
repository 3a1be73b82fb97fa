Partial Public Class FunzioniStampe
    ' The lower-case names the label configuration page uses for the same stored values.
    Public Enum modCopie
        nessuno = enumModalitaCopie.Nessuno : perpezzo = enumModalitaCopie.PerPezzo : perimballo = enumModalitaCopie.PerImballo
    End Enum
    Public Enum Sovrascrivi
        usadefault = SovrascriviDefault.UsaDefault : sovrascrivi = SovrascriviDefault.Sovrascrivi
    End Enum
    Public Enum AutoStampa
        nulla = EnumAutoStampa.Nessuno : stampa = EnumAutoStampa.Stampa : invia = EnumAutoStampa.Invia : stampainvia = EnumAutoStampa.StampaInvia : archiviastampa = EnumAutoStampa.ArchiviaStampa
    End Enum
End Class
