''' <summary>
''' Thirteen members numbered 1 to 13; no member is zero, so an unset value matches none.
''' </summary>
Public Enum FilterType
    [String] = 1
    PopUp = 2
    PopUpMulti = 3
    IntegerDate = 4
    [Date] = 5
    IntegerDateRange = 6
    DateRange = 7
    [Integer] = 8
    [Decimal] = 9
    DropDown = 10
    MultiDropDown = 11
    Numeric = 12
    [Boolean] = 13
End Enum
