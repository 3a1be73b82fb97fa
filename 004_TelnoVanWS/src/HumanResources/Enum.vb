Namespace HumanResources
    ''' <summary>
    ''' Categoria delle giustificative di presenza
    ''' </summary>
    Public Enum JustificativeType
        ''' <summary>
        ''' Giustificativi di tipo assenza
        ''' </summary>
        Absence = 2
        ''' <summary>
        ''' Giustificativi di tipo straordinario
        ''' </summary>
        Overtime = 1
        ''' <summary>
        ''' Giustificativi di tipo permesso o altro
        ''' </summary>
        Other = 0
    End Enum

    ''' <summary>
    ''' Tipo di unità di misura di una giustificativa di presenza
    ''' </summary>
    Public Enum JustificativeValueType
        ''' <summary>
        ''' Giustificativo in minuti
        ''' </summary>
        Minutes
        ''' <summary>
        ''' Giustificativo in ore
        ''' </summary>
        Hours
        ''' <summary>
        ''' Giustificativo in numero
        ''' </summary>
        Number
    End Enum

    ''' <summary>
    ''' Tipologie di richieste di presenza 
    ''' </summary>
    Public Enum PermitInfoType
        ''' <summary>
        '''  Mie richieste
        ''' </summary>
        Mine = 1
        ''' <summary>
        ''' Richieste chiuse
        ''' </summary>
        Closed = 2
        ''' <summary>
        ''' Richieste da approvare 
        ''' </summary>
        ToApprove = 3
        ''' <summary>
        ''' Richieste mie+chiuse
        ''' </summary>
        AllMine = 4
        ''' <summary>
        ''' Richieste  aperte da approvare
        ''' </summary>
        ToApproveOpen = 5
        ''' <summary>
        ''' Richieste  chiuse da approvare
        ''' </summary>
        ToApproveClosed = 6
        All = AllMine
        Approved = Closed
        Approving = ToApproveOpen
        Consumed = ToApproveClosed
        ApprovedLogged = ToApprove
    End Enum
End Namespace
