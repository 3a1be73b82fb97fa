Imports TelnoVan
Imports PWPasswordManager
Imports System.Security.Cryptography
Imports System.Data.OleDb
Imports PWKernel.FunzioniTabelleDiSistema
Imports TelnoVan.Utility
Imports Ionic.Zip
Imports Siberix.Print

Partial Public Class FunzioniDDTTrasporto

    ''' <summary>
    ''' Informazioni sul DDT di vendita e di trasporto
    ''' </summary>
    ''' <remarks></remarks>
    Public Structure TestataDDTTrasporto

        ''' <summary>
        ''' Chiave della tabella
        ''' </summary>
        ''' <remarks></remarks>
        Public Chiave As Integer

        ''' <summary>
        ''' Numero del DDT
        ''' </summary>
        ''' <remarks></remarks>
        Public NumeroDDT As String

        ''' <summary>
        ''' Data del documento
        ''' </summary>
        ''' <remarks></remarks>
        Public DataDDT As Integer

        ''' <summary>
        ''' Tipo elemento
        ''' </summary>
        ''' <remarks></remarks>
        Public TipoElemento As String

        ''' <summary>
        ''' Codice elemento
        ''' </summary>
        ''' <remarks></remarks>
        Public CodiceElemento As String

        ''' <summary>
        ''' Codice del magazzino origine del DDT
        ''' </summary>
        ''' <remarks></remarks>
        Public MagazzinoOrigine As String

        ''' <summary>
        ''' Codice del magazzino destinazione del DDT
        ''' </summary>
        ''' <remarks></remarks>
        Public MagazzinoDestinazione As String

        ''' <summary>
        ''' Codice della causale di vendita/trasporto che ha generato il DDT
        ''' (SSCTAB)
        ''' </summary>
        ''' <remarks></remarks>
        Public Causale As String

        ''' <summary>
        ''' Eventuale indirizzo alternativo di spedizione dei beni
        ''' </summary>
        ''' <remarks></remarks>
        Public IndirizzoAlternativo As String

        ''' <summary>
        ''' Data / ora pianificazione della spedizione
        ''' </summary>
        ''' <remarks></remarks>
        Public DataOraSpedizione As DateTime

        ''' <summary>
        ''' Codice modalità di consegna della spedizione
        ''' (SSCTAB)
        ''' </summary>
        ''' <remarks></remarks>
        Public ModalitaConsegna As String

        ''' <summary>
        ''' Codice della modalità di spedizione
        ''' (SSCTAB)
        ''' </summary>
        ''' <remarks></remarks>
        Public ModalitaSpedizione As String

        ''' <summary>
        ''' Codice del vettore primario
        ''' </summary>
        ''' <remarks></remarks>
        Public Vettore As String

        ''' <summary>
        ''' Codice del vettore secondario
        ''' </summary>
        ''' <remarks></remarks>
        Public Vettore2 As String

        ''' <summary>
        ''' Peso totale derivato
        ''' </summary>
        ''' <remarks></remarks>
        Public PesoDerivato As Decimal

        ''' <summary>
        ''' Peso totale netto
        ''' </summary>
        ''' <remarks></remarks>
        Public PesoNetto As Decimal

        ''' <summary>
        ''' Peso totale lordo
        ''' </summary>
        ''' <remarks></remarks>
        Public PesoLordo As Decimal

        ''' <summary>
        ''' Numero delle confezioni
        ''' </summary>
        ''' <remarks></remarks>
        Public NumeroColli As Integer

        ''' <summary>
        ''' Descrizione aspetto esteriore beni 1
        ''' </summary>
        ''' <remarks></remarks>
        Public AspettoEsterioreBeni1 As String

        ''' <summary>
        ''' Descrizione aspetto esteriore beni 2
        ''' </summary>
        ''' <remarks></remarks>
        Public AspettoEsterioreBeni2 As String

        ''' <summary>
        ''' Valore logico che indica se il documento è stato stampato
        ''' </summary>
        ''' <remarks></remarks>
        Public Stampato As Boolean

        ''' <summary>
        ''' Valore logico che indica se il documento è stato inviato al cliente
        ''' </summary>
        ''' <remarks></remarks>
        Public Inviato As FunzioniDocumentale.StatoInvioDocumento

        ''' <summary>
        ''' Chiave degli ordini di conto lavoro di vendita che hanno 
        ''' generato questo DDT
        ''' </summary>
        ''' <remarks></remarks>
        Public ChiaviOrdiniContoLavoroCollegati As String

        ''' <summary>
        ''' Riferimenti alle commesse collegate all'ordine di vendita
        ''' </summary>
        ''' <remarks></remarks>
        Public RiferimentiCommesse As String

        ''' <summary>
        ''' Unità di misura del peso
        ''' </summary>
        ''' <remarks></remarks>
        Public UMPeso As String

        ''' <summary>
        ''' Indica se questo DDT è in corso di modifica e ha delle righe libere.
        ''' </summary>
        Public PresenzaRigheLibereTemp As Boolean

        ''' <summary>
        ''' Stato del DDT
        ''' </summary>
        Public StatoDDT As FunzioniDDTTrasporto.StatoDDTTrasporto

        ''' <summary>
        ''' Numero pallet
        ''' </summary>
        Public NumeroPallet As Integer

        ''' <summary>
        ''' Peso pallet
        ''' </summary>
        Public PesoPallet As Decimal

        ''' <summary>
        ''' Identificativo del contatto per la fatturazione
        ''' </summary>
        Public ContattoRifFatturazione As Integer

        ''' <summary>
        ''' Identificativo del contatto per la spedizione
        ''' </summary>
        Public ContattoRiFSpedizione As Integer

        ''' <summary>
        ''' Volume totale del DDT (che in automatico si popola con la somma dei volumi delle righe)
        ''' </summary>
        Public TotaleVolume As Decimal

        ''' <summary>
        ''' Utente di creazione documento
        ''' </summary>
        Public UserCreazione As String

        ''' <summary>
        ''' Data di creazione documento
        ''' </summary>
        Public DataCreazione As DateTime

        ''' <summary>
        ''' Indica se il DDT è stato inviato a flusso
        ''' </summary>
        Public InviatoFlusso As Boolean

    End Structure

    ''' <summary>
    ''' Progress stage of a delivery note, kept as Integer so each member converts to and from a
    ''' fixed number. Changing a member's value changes the number any existing conversion produces,
    ''' so members keep their explicit values.
    ''' </summary>
    Public Enum Valsped_AvanzamentoDDT As Integer
        ''' <summary>
        ''' Zero is the value of any unassigned variable of this type, so a stage that was never set
        ''' reads as Completa rather than as a part.
        ''' </summary>
        Completa = 0
        ''' <summary>
        ''' Parte1 and Parte2 are the numbers one and two in the same order as the part they name.
        ''' Converting an Integer outside zero to two gives no error and yields a value matching no
        ''' member.
        ''' </summary>
        Parte1 = 1
        Parte2 = 2
    End Enum

End Class
