Imports Siberix.Report.Section

Partial Public Class FunzioniOrdiniProduzione
    ''' <summary>TIPONOTA of dt_ordprz_note: the row note types, plus the work-cycle note.</summary>
    Public Enum TipoNotaOrdineProduzione
        Utente = 1 : Automatica1 = 2 : Automatica2 = 3 : Prodotto = 4 : Testata = 5 : NOTA_LAVORAZIONE = 6 : Referenza = 10
    End Enum
End Class

Partial Public Class FunzioniProdotti
    Partial Public Structure Prodotto
        Public ReadOnly Property DescrizioneProdotto As String
            Get
                Return Descrizione
            End Get
        End Property
        Public ReadOnly Property DescrizioneProdottoSecondaria As String
            Get
                Return DescrizioneBreve
            End Get
        End Property
        ''' <summary>The code without revision, or the code itself.</summary>
        Public ReadOnly Property CodiceProdottoGenerico As String
            Get
                Return If((CodiceNoRevisione & "").Trim <> "", CodiceNoRevisione, Codice)
            End Get
        End Property
        ''' <summary>The code of the product in the system it was imported from.</summary>
        Public ReadOnly Property CodiceJDE As String
            Get
                Return AliasImportazione
            End Get
        End Property
    End Structure
End Class

Partial Public Class Report
    ''' <summary>Mibevio uses the Etrade landscape header (company data read from DBsys).</summary>
    Public Function VelvoroMibevio_Header_O(ByRef DBdata As OdbcConnection, ByRef DBsys As OdbcConnection, ByRef Section As ISection, Titolo1 As String, Optional Sottotitolo1 As String = "") As IHeader
        Return VelvoroEtrade_Header_O(DBdata, DBsys, Section, Titolo1, Sottotitolo1, Nothing)
    End Function
End Class
