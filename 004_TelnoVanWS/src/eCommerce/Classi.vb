' Declares the serializable result structure and the enumerations used by the eCommerce code for
' order origin and type, causal, the RAE setting, payment method and shipping progress. Several
' enums add alias names that reuse an existing value, so both names compare equal.
Imports PWKernel
Imports System.Runtime.Serialization

Namespace eCommerce

    ''' <summary>
    ''' ErrorList has no initializer, so on a default instance it is Nothing rather than an empty
    ''' list.
    ''' </summary>
    <DataContract()>
    Public Structure OperationResult
        <DataMember()>
        Public Result As Boolean
        <DataMember()>
        Public ErrorList As List(Of String)
    End Structure

    Public Enum OrderOrigin
        <EnumMember> Store = 3
        <EnumMember> MKP = 4
        <EnumMember> BackOffice = 5
    End Enum

    Public Enum OrderType
        <EnumMember> Shop = 0
        <EnumMember> MKP = 1
        <EnumMember> ManoMano = 2
        <EnumMember> Decathlon = 6
        <EnumMember> LeroyMerlin = 7
        <EnumMember> Ebay = 8
        <EnumMember> All = 99
        ' the profiled customers' kinds of CheckClient: the main catalogue's (codes C + the ELEMENTO structure), the next one's (E + web code)
        <EnumMember> AddClient = CATALOGO_CICLISMO
        ''' <summary>
        ''' This and AddClient take their values from later members of this enum: AddClient is 30
        ''' and AddClientDisabil is 31, equal to the first two catalogue entries.
        ''' </summary>
        <EnumMember> AddClientDisabil = CATALOGO_MOUNTAINBIKE
        <EnumMember> Aziende = 22
        <EnumMember> Riparazione = 23
        <EnumMember> Taratura = 24
        <EnumMember> CATALOGO_CICLISMO = 30
        <EnumMember> CATALOGO_MOUNTAINBIKE = 31
        <EnumMember> CATALOGO_MOUNTAINBIKE_2 = 32
        <EnumMember> CATALOGO_MOUNTAINBIKE_3 = 33
        <EnumMember> CATALOGO_MOUNTAINBIKE_4 = 34
        <EnumMember> CATALOGO_MOUNTAINBIKE_5 = 35
        <EnumMember> _0_MERCAT = 40
        <EnumMember> _1_GRES_CERAMIC = 41
        <EnumMember> _2_ACCESSORI_BAGNO = 42
        <EnumMember> _6_TERRACOTTA = 46
        <EnumMember> _7_COMPLEMENTI = 47
        <EnumMember> _8_GRUPPO_RUBINETERIA = 48
    End Enum

    Public Enum OrdCausalType
        <EnumMember> Normal = 0
        <EnumMember> Substitution = 1
    End Enum

    Public Enum UtilizzaRae
        ''' <summary>
        ''' NotSet is -1 so that 0 stays free for an explicit NotUse, keeping an unset value apart
        ''' from a choice not to use it.
        ''' </summary>
        <EnumMember> NotSet = -1
        <EnumMember> NotUse = 0
        <EnumMember> Use = 1
    End Enum

    Public Enum TipoPagamento
        <EnumMember> [Nothing] = 0
        <EnumMember> Mastercard = 1
        <EnumMember> Visa = 2
        <EnumMember> PayPal = 3
        <EnumMember> MyBank = 4
        <EnumMember> MKP = 5
        <EnumMember> Findomestic = 6
        <EnumMember> BankTransfer = 7      'Bonifico
        <EnumMember> Internal = 8
        <EnumMember> Klarna = 9
        <EnumMember> DirectCredictCard = 10
        ''' <summary>
        ''' Bonifico and Finanziamento have no EnumMember attribute; they are aliases equal to 7 and
        ''' 6.
        ''' </summary>
        Bonifico = BankTransfer
        Finanziamento = Findomestic
        <EnumMember> Credito = 11
        <EnumMember> IDeal = 12
        <EnumMember> STRIPE = 13
        <EnumMember> Cassa = 14
        <EnumMember> PaypalExpress = 15
    End Enum

    Public Enum ShippingProgress
        ''' <summary>
        ''' Values rise from 0 to 3 in step order, so later stages compare greater; the Italian
        ''' names below are aliases of these four.
        ''' </summary>
        <EnumMember> [New] = 0
        <EnumMember> SetUpped = 1
        <EnumMember> Shipped = 2
        <EnumMember> Invoiced = 3
        Acquisito = [New]
        Allestito = SetUpped
        Bolletato = Shipped
        Fatturato = Invoiced
    End Enum

End Namespace
