' Numbers the filter input kinds from 1 and defines a portal-side OperazioniMobile.
Namespace SelnovanPortals

    Public Enum FilterType
        [String] = 1
        [PopUp] = 2
        [PopUpMulti] = 3
        [IntegerDate] = 4
        [Date] = 5
        [IntegerDateRange] = 6
        [DateRange] = 7
        [Integer] = 8
        [Decimal] = 9
        [DropDown] = 10
        [MultiDropDown] = 11
        [Numeric] = 12
        [Boolean] = 13
    End Enum

#Region "Mobile"

    ''' <summary>
    ''' Implicit values 0 to 5 match the first six members of SelnovanMobile.OperazioniMobile, so
    ''' casts between them keep their meaning while the order holds.
    ''' </summary>
    Public Enum OperazioniMobile
        Commenta
        Assegna
        CambiaStato
        Coinvolgi
        Approvazione
        CambioDate
    End Enum
#End Region

End Namespace
