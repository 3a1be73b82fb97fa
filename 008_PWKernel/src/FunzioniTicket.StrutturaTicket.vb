' Holds the plain data shapes for the ticket module: a ticket record exposed through ITicket, the
' settings of a ticket type, and a four-value alert configuration that round-trips through a text
' form. Ticket and Tipologia carry no behaviour beyond small derived read-only properties, so
' callers fill and read them directly. ConfAlert is the only one with logic: a shared pattern
' describes its text form, ToString writes that form, and the string constructor hands the text to
' Parse. All three are structures, so assigning or passing one copies its values, and changing a
' copy leaves the original untouched.
Imports System.Text.RegularExpressions
Imports PWKernel.FunzioniTicket.StatoPrj

Partial Public Class FunzioniTicket

    ''' <summary>
    ''' Value type implementing ITicket. Converting it to ITicket boxes a copy, so changes made
    ''' through the interface do not reach the original variable.
    ''' </summary>
    Public Structure Ticket
        Implements ITicket
        Public Property Approvato As approvazioneProject Implements ITicket.Approvato
        Public Property Argomento As String Implements ITicket.Argomento
        Public Property Avanzamento As Integer Implements ITicket.Avanzamento
        Public Property AzioneCorrettiva As String Implements ITicket.AzioneCorrettiva
        Public Property AzionePreventiva As String Implements ITicket.AzionePreventiva
        Public Property Chiave As Integer Implements ITicket.Chiave
        Public Property CodColorePers As Integer Implements ITicket.CodColorePers
        Public Property CodiceElemento As String Implements ITicket.CodiceElemento
        Public Property CodiceProdotto As String Implements ITicket.CodiceProdotto
        Public Property CodIconaArgomentoPers As Integer Implements ITicket.CodIconaArgomentoPers
        Public Property CodIconaTipologiaPers As Integer Implements ITicket.CodIconaTipologiaPers
        Public Property DataAzCorAtt As Integer Implements ITicket.DataAzCorAtt
        Public Property DataAzCorPrev As Integer Implements ITicket.DataAzCorPrev
        Public Property DataAzCorVer As Integer Implements ITicket.DataAzCorVer
        Public Property DataAzPrevAtt As Integer Implements ITicket.DataAzPrevAtt
        Public Property DataAzPrevPrev As Integer Implements ITicket.DataAzPrevPrev
        Public Property DataAzPrevVer As Integer Implements ITicket.DataAzPrevVer
        Public Property DataImmissione As Date Implements ITicket.DataImmissione
        Public Property DataInizioPrevista As Integer Implements ITicket.DataInizioPrevista
        Public Property DataFinePrevista As Integer Implements ITicket.DataFinePrevista
        Public Property Descrizione As String Implements ITicket.Descrizione
        Public Property DittaOrigine As String Implements ITicket.DittaOrigine
        Public Property GruppoAssegnato As String Implements ITicket.GruppoAssegnato
        Public Property Impianto As String Implements ITicket.Impianto
        Public Property InUse As Boolean Implements ITicket.InUse
        Public Property KTicketOrigineCopia As Integer Implements ITicket.KTicketOrigineCopia
        Public Property ListaGGLavorativiConfAlert As String Implements ITicket.ListaGGLavorativiConfAlert
        Public Property Numero As String Implements ITicket.Numero
        Public Property Oggetto As String Implements ITicket.Oggetto
        Public Property OrdineCompletamento As Integer Implements ITicket.OrdineCompletamento
        Public Property OreTeoriche As Decimal Implements ITicket.OreTeoriche

        Public Property Priorita As Priorita Implements ITicket.Priorita
        Public Property Reparto As String Implements ITicket.Reparto
        Public Property Ricorsivo As Ricorsivo Implements ITicket.Ricorsivo
        Public Property Stato As String Implements ITicket.Stato
        Public Property StatoTicket As StatoPrj Implements ITicket.StatoTicket
        Public Property TicketOrigine As Integer Implements ITicket.TicketOrigine
        Public Property Tipo As String Implements ITicket.Tipo
        Public Property UserAzCor As String Implements ITicket.UserAzCor
        Public Property UserAzPrev As String Implements ITicket.UserAzPrev
        Public Property UserInUse As String Implements ITicket.UserInUse
        Public Property UtenteAssegnato As String Implements ITicket.UtenteAssegnato
        Public Property UtenteImmissione As String Implements ITicket.UtenteImmissione
        Public Property UtentiCoinvolti As String Implements ITicket.UtentiCoinvolti
        Public Property VersioneCopia As Integer Implements ITicket.VersioneCopia
        Public Property Milestone As Boolean Implements ITicket.Milestone
        Public Property TipoAvanzamento As TipoAvanzamento Implements ITicket.TipoAvanzamento
        Public Property ConteggioOreManuale As Boolean Implements ITicket.ConteggioOreManuale

        ''' <summary>
        ''' This property and the others without an Implements clause are not part of ITicket, so
        ''' code that holds only the interface cannot read or set them.
        ''' </summary>
        Public Property DataAssegnazione As Date


        ''' <summary>
        ''' A Ticket structure never reports itself as a model, whatever its other values are.
        ''' </summary>
        Public ReadOnly Property ISModello As Boolean Implements ITicket.ISModello
            Get
                Return False
            End Get
        End Property

        Public ReadOnly Property IsAnnullato As Boolean Implements ITicket.IsAnnullato
            Get
                ' Concatenating with "" turns a Nothing Stato into an empty string, so a missing
                ' state gives False instead of an exception. The comparison ignores case: "a" and
                ' "A" both mark the ticket as cancelled.
                Return ("" & Stato).ToUpper = "A"
            End Get
        End Property

        Public Property DataChiusura As Date

        Public Property UtenteChiusura As String


        Public Property ChiaveLotto As Integer


        Public Property ChiaveContrManuten As Integer


        Public Property ContrManutenEffettuato As Boolean

        Public Property DataInzioGestione As Integer

        Public Property SendMailNotifica As FunzioniPegasoWeb.SendMail
        Public Property KTicketOrigineRicorsivo As Integer
        Public Property OreEffettive As Decimal
        Public Property OreEffettiveDerivate As Decimal
        Public Property OreTeoricheDerivate As Decimal
        Public Property GiaIniziato As Boolean
        Public Property GiaChiuso As Boolean
        Public Property PercorsoSharepoint As String
    End Structure


    ''' <summary>
    ''' Settings of a ticket type, kept as public fields rather than properties.
    ''' </summary>
    Public Structure Tipologia
        Public Codice As String
        Public Descrizione As String
        Public DaApprovare As Boolean
        Public Categoria As Categoria
        Public Icona As Integer
        Public PrevistoOrdineAcq As Boolean
        Public IsTipoGlobale As Boolean
        Public TipoDocAllegatoDefault As String
        Public UtenzeGestioneEsclusiva As String
        Public UtenzeVisualizzaAll As String
        Public ModUtilizzoEventualiPA As FunzioniParametriAggiuntivi.ModalitaGestione
        Public NomeEventualiPA As String
        Public ListaLingueDettagli As String
        Public FocusAutoSuParamAgg As Boolean
        Public InsDirettoParamAgg As Boolean

        Public ReadOnly Property Approvazione As Boolean
            Get
                ' Computed on every read from Categoria and never stored, so it always matches the
                ' current Categoria.
                Return IsApproval(Categoria)
            End Get
        End Property
        Public GestisciOrari As Boolean
        Public AssegnaApprovazione As AssegnazioneApprovazione
        Public EscludiDaRapp As Boolean
        Public TipoAvanz As TipoAvanzamento
        Public MinutiCaricoGiornaliero As Integer
    End Structure


    Partial Public Structure ConfAlert
        ''' <summary>
        ''' Shared by all instances and compiled once. It expects two dash-separated pairs split by
        ''' a semicolon. Each group is \d*, so any number may be empty: "3-1;-" and even "-;-" both
        ''' match.
        ''' </summary>
        Public Shared RegexFormat As New Regex("^(\d*)-(\d*);(\d*)-(\d*)$", RegexOptions.Compiled)
        Public GGAlert1Inizio As Integer?
        Public GGAlert2Inizio As Integer?
        Public GGAlert1Fine As Integer?
        Public GGAlert2Fine As Integer?


        ''' <summary>
        ''' True as soon as any one of the four values is set; False only when all four are Nothing.
        ''' </summary>
        Public Function AlmenoUnValore() As Boolean
            Return GGAlert1Fine.HasValue OrElse GGAlert1Inizio.HasValue OrElse GGAlert2Fine.HasValue OrElse GGAlert2Inizio.HasValue
        End Function
        Public Overrides Function ToString() As String
            ' The first pair holds the two Inizio values and the second pair holds the two Fine
            ' values, matching the group order of RegexFormat. An unset value prints as empty
            ' text. For example, GGAlert1Inizio = 3 and GGAlert2Inizio = 1 with both Fine values
            ' unset give "3-1;-". When nothing is set the result is "-;-", which still matches the
            ' pattern.
            Return String.Format("{0}-{1};{2}-{3}", GGAlert1Inizio, GGAlert2Inizio, GGAlert1Fine, GGAlert2Fine)
        End Function

        Public Sub New(Value As String)
            ' Construction is handed entirely to Parse, which receives the instance being built.
            ' The four values start unset, so any value Parse does not assign stays Nothing.
            Parse(Value, Me)
        End Sub
    End Structure

End Class
