' Declares the enumerations and small records that the commessa functions share: load, withdrawal
' and closure modes, product and cost-column kinds, quantity and cost categories, statistic row
' kinds, and cost-analysis report requests. Several enums give two names to one value, so ToString
' on such a value may return either name, and parsing either name yields the same number.
Partial Public Class FunzioniCommessa

#Region "Dichiarazioni"

    Public Enum ModalitaCaricoInCommessa
        NonCaricare
        PrenotaResiduo
        PrenotaOrdinato
        CaricaResiduo
        CaricaOrdinato
        ''' <summary>
        ''' Aggiuntivi is 3 and Anticipi is 4, the same values as CaricaResiduo and CaricaOrdinato,
        ''' so code cannot tell an alias from its original.
        ''' </summary>
        Aggiuntivi = CaricaResiduo : Anticipi = CaricaOrdinato
    End Enum

    Public Enum ModalitaPrelievoMagazzino
        CaricaInCommessa
        Prenota
    End Enum

    Public Enum ModalitaChiusura
        Nessuno
        Commessa
        Stazioni
    End Enum

    ''' <summary>
    ''' Numbering starts at 1, so a field left at its default of 0 matches no member; the same holds
    ''' for TipoColonnaCostoCommessa and TipoRigaStatistiche.
    ''' </summary>
    Public Enum TipoProdotto
            Prodotto = 1
            VoceDiSpesa = 2
            Nessuno = 3
            VoceDiCosto = 4
    End Enum

    Public Enum TipoColonnaCostoCommessa
        Ordinato = 1
        ContoLavoro
        Produzione
    End Enum

    Public Enum TipoChiaveTotaleCostiPerCommessa
        OrdineAcquisto
        OrdineContoLavoro
        OrdineProduzione
        DDTFornitore
        DDTTrasporto
        FatturaFornitore
        FatturaAcconto
    End Enum

    Public Enum TipoQuantitaInCommessa
        InCommessa
        InOrdineAcquisto
        InOrdineContoLavoro
        InAllestimento
        InLavorazione
        ImpegnataPerContoLavoro
        ImpegnataPerProduzione
        InOrdineAcquistoInTransito
        InOrdineContoLavoroInTransito
        Ereditata
        EreditataAcquisto
        Utilizzata
        Prenotata
        PrenotataEreditata
        ''' <summary>
        ''' Counting from 0, Commessa equals InCommessa (0) and Prenotato equals Prenotata (12).
        ''' </summary>
        Commessa = InCommessa
        Prenotato = Prenotata
    End Enum

    Public Enum TipoCostoTotaleCostiPerCommessa
        Ordinato
        Bollettato
        Fatturato
        Acconto
    End Enum

    Public Enum CYVINOR_TipoCostoXCalcolo
        Acquisto
        ContoLavoro
    End Enum

    ''' <summary>
    ''' Value 5 is skipped, and the aliases below reuse existing numbers: for example, FaVers is 8
    ''' and FaSenzaValore is 15.
    ''' </summary>
    Public Enum TipoRigaStatistiche
        OrdineAcquisto = 1
        VoceSpesaAcquisto = 2
        OrdineContoLavoro = 3
        VoceSpesaContoLavoro = 4
        BollettatoAcquisto = 6
        BollettatoContoLavoro = 7
        FatturatoAcquisto = 8
        FatturatoVoceSpesaAcquisto = 9
        FatturatoContoLavoro = 10
        FatturatoVoceSpesaContoLavoro = 11
        Progettazione = 12
        Montaggio = 13
        Produzione = 14
        FatturatoNonOrdinato = 15
        FaVers = FatturatoAcquisto
        RicVers = BollettatoAcquisto
        FaContoLavoro = FatturatoContoLavoro
        RicContoLavoro = BollettatoContoLavoro
        ContoLavorazione = FatturatoVoceSpesaAcquisto
        OrdineAcquistoVisione = VoceSpesaAcquisto
        FaContoVisione = FatturatoVoceSpesaContoLavoro
        ContoVisione = VoceSpesaContoLavoro
        FaSenzaValore = FatturatoNonOrdinato
    End Enum

    Public Structure RiepAnalisiCosti
        ''' <summary>
        ''' Dim fields in a Structure are Public, so every field here is reachable from outside.
        ''' </summary>
        Dim tipoAnalisi As FunzioniCommessa.TipoRiepAnalisiCosti
        Dim codeCommessa As String
        Dim dataRicCosti As Date
        Dim paraRicCosti As String
        Dim dataRichElab As Date
        Dim userRichElab As String
        Dim statoElab As FunzioniPegasoWeb.jobsState
        Dim risultato As String
    End Structure

    Public Enum TipoRiepAnalisiCosti
        CostiCommAttuale
        CostiCommInData
        CostiMovMagaComp_PDF
        CostiMovMagaComp_XLS
        CostiMovMagaNoVal_PDF
        CostiMovMagaNoVal_XLS
        CostiMovCommMaga_PDF
        CostiMovCommMaga_XLS
        CostiMovComm_PDF
        CostiMovComm_XLS
        CostiMovRiepComm_PDF
        CostiMovRiepComm_XLS
    End Enum

#Region "Gestione rendicontazione PLM"

    Public Structure TavolaPLMDaStampareCYVINOR
        Dim Utente As String
        Dim Chiave As Integer
        Dim ChiaveRigaCommessa As Integer
        Dim ChiaveDettaglioRigaCommessa As Integer
    End Structure

#End Region


#End Region

End Class
