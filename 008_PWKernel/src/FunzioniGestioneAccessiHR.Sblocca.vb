Partial Public Class FunzioniGestioneAccessiHR

    ' Releases the zone/group locks of this login or session (PegasoWeb closure), like SbloccaRecordSede.
    Public Function SbloccaRecordZona(ByVal SbloccaInteroLogin As Boolean, Optional ByVal SessionID As String = "SessionID") As Boolean
        Return SbloccaRecord(SbloccaInteroLogin, "an_accessi_zone", SessionID)
    End Function

    Public Function SbloccaRecordGruppo(ByVal SbloccaInteroLogin As Boolean, Optional ByVal SessionID As String = "SessionID") As Boolean
        Return SbloccaRecord(SbloccaInteroLogin, "an_accessi_gruppi", SessionID)
    End Function

End Class
