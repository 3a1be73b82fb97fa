' Enumerations for mobile operations, expense-note row kinds and the value types of additional
' parameters.
Namespace SelnovanMobile

    ''' <summary>
    ''' No explicit values, so members number 0 to 6 in declaration order (the aliases come last); inserting or reordering
    ''' one changes every later integer.
    ''' </summary>
    Public Enum OperazioniMobile
        Commenta
        Assegna
        CambiaStato
        Coinvolgi
        Approvazione
        CambioDate
        Lettura
        ''' <summary>
        ''' Because these names share 2 and 4 with CambiaStato and Approvazione, converting either
        ''' integer back to text may give either name.
        ''' </summary>
        ModificaStato = CambiaStato
        ModificaAttivitaTicket = Approvazione
    End Enum

    Public Enum tipoRigaNota
        ''' <summary>
        ''' Km and Spesa are fixed at 0 and 1 and marked for data-contract serialization, so an
        ''' unset field reads as Km.
        ''' </summary>
        <System.Runtime.Serialization.EnumMember()> Km = 0
        <System.Runtime.Serialization.EnumMember()> Spesa = 1
    End Enum

    Public Enum TipoPAgg
        ''' <summary>
        ''' Every TipoPAgg value is explicit from 0 to 12, so new types can be appended without
        ''' renumbering; stringa is 0 and thus the default.
        ''' </summary>
        <System.Runtime.Serialization.EnumMember()> stringa = 0
        <System.Runtime.Serialization.EnumMember()> intero = 1
        <System.Runtime.Serialization.EnumMember()> decimale = 2
        <System.Runtime.Serialization.EnumMember()> booleano = 3
        <System.Runtime.Serialization.EnumMember()> lista = 4
        <System.Runtime.Serialization.EnumMember()> dataora = 5
        <System.Runtime.Serialization.EnumMember()> ora = 6
        <System.Runtime.Serialization.EnumMember()> data = 7
        <System.Runtime.Serialization.EnumMember()> colore = 8
        <System.Runtime.Serialization.EnumMember()> images = 9
        <System.Runtime.Serialization.EnumMember()> time = 10
        <System.Runtime.Serialization.EnumMember()> dinamico = 11
        <System.Runtime.Serialization.EnumMember()> calc = 12
    End Enum
End Namespace
