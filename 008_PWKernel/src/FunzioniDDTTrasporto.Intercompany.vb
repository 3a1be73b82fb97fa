Partial Public Class FunzioniDDTTrasporto
    ''' <summary>
    ''' Purchase-side document in the intercompany company for a transport row: none is created here. A company flagged
    ''' intercompany is refused; for any other a warning is logged.
    ''' </summary>
    Private Function GestioneOrdineIntercompany(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef dbDataRead As OdbcConnection, ByVal MagazzinoDestinazione As String, ByVal MagazzinoInfo As FunzioniMagazzino.Magazzino, ByVal CodiceProdotto As String, ByVal ChiaveRigaDDT As Integer, ByVal UnitaMisura As String, ByVal Quantita As Double,
                                                ByVal TipoDDT As TelnoVan.TelnoVan.TipoDDT, ByVal TipoElemento As String, ByVal CodiceElemento As String, ByVal ChiaveDDT As Integer, ByVal NumeroDDT As String, ByVal DataDDT As Integer, ByVal ChiaveMovimentoMagazzino As Integer, ByVal AziendaSoggetto As FunzioniAnagrafiche.Azienda, ByVal VoceDiCosto As String, ByVal CodiceCommessa As String, ByVal Ubicazione As String) As Boolean
        If AziendaSoggetto.AziendaIntercompany Then Throw New Exception("er_GestioneOrdineIntercompany")
        Utility.LogRecord("GestioneOrdineIntercompany", "NonIntercompany_" & AziendaSoggetto.Codice & "_" & ChiaveRigaDDT, LogLevel.Warning, Login.Utente)
        Return True
    End Function
End Class
