' Keeps monthly statistic totals and maps pairs of family-analysis bands to an interpretation. The
' constructor takes a login structure and builds the TelnoVan helper from it, so construction must
' happen before any method can log a failure. SommaValoriStatMese turns a month string into a
' number and adds or removes a quantity and a value on that month's pair of fields in a
' ValoriStat. It reports a failed call through its Boolean result rather than by throwing. The
' shared Interpretazioni table is built once for the type and is the same for every instance.
Partial Public Class FunzioniStatistiche

#Region "Membri"

    ''' <summary>
    ''' Login data passed to the constructor; it is kept so the TelnoVan helper is created from the
    ''' same login.
    ''' </summary>
    Private Login As TelnoVan.TelnoVan.StrutturaLogin
    ''' <summary>
    ''' Helper used here only to record exceptions caught in SommaValoriStatMese.
    ''' </summary>
    Private Utility As TelnoVan.TelnoVan

    ''' <summary>
    ''' Two-level lookup: the outer key picks a band, the inner key picks a second band, and the
    ''' pair gives an Interpretazione, for example Medio then Basso gives Sbilanciato. The Singolo
    ''' outer entry holds only a Singolo inner key, and no other outer entry holds Singolo as an
    ''' inner key. A lookup with the Dictionary indexer on a pair that is not listed, such as
    ''' Singolo then Alto, throws KeyNotFoundException. Because the field is Shared, every instance
    ''' reads the same table.
    ''' </summary>
    Private Shared Interpretazioni As New Dictionary(Of ScaglioneAnalisiFamiglia, Dictionary(Of ScaglioneAnalisiFamiglia, Interpretazione)) From {
            {ScaglioneAnalisiFamiglia.Singolo, New Dictionary(Of ScaglioneAnalisiFamiglia, Interpretazione) From {
                {ScaglioneAnalisiFamiglia.Singolo, Interpretazione.MonoAcquisto}}},
            {ScaglioneAnalisiFamiglia.MoltoBasso, New Dictionary(Of ScaglioneAnalisiFamiglia, Interpretazione) From {
                {ScaglioneAnalisiFamiglia.MoltoBasso, Interpretazione.MonoAcquisto},
                {ScaglioneAnalisiFamiglia.Basso, Interpretazione.ScarsiVolumi},
                {ScaglioneAnalisiFamiglia.Medio, Interpretazione.Equilibrato},
                {ScaglioneAnalisiFamiglia.Alto, Interpretazione.Ideale},
                {ScaglioneAnalisiFamiglia.MoltoAlto, Interpretazione.Ideale} _
                    }},
            {ScaglioneAnalisiFamiglia.Basso, New Dictionary(Of ScaglioneAnalisiFamiglia, Interpretazione) From {
                {ScaglioneAnalisiFamiglia.MoltoBasso, Interpretazione.ScarsiVolumi},
                {ScaglioneAnalisiFamiglia.Basso, Interpretazione.ScarsiVolumi},
                {ScaglioneAnalisiFamiglia.Medio, Interpretazione.Equilibrato},
                {ScaglioneAnalisiFamiglia.Alto, Interpretazione.Ideale},
                {ScaglioneAnalisiFamiglia.MoltoAlto, Interpretazione.Ideale}
            }},
            {ScaglioneAnalisiFamiglia.Medio, New Dictionary(Of ScaglioneAnalisiFamiglia, Interpretazione) From {
                {ScaglioneAnalisiFamiglia.MoltoBasso, Interpretazione.MoltoSbilanciato},
                {ScaglioneAnalisiFamiglia.Basso, Interpretazione.Sbilanciato},
                {ScaglioneAnalisiFamiglia.Medio, Interpretazione.Sbilanciato},
                {ScaglioneAnalisiFamiglia.Alto, Interpretazione.SbilanciatoParziale},
                {ScaglioneAnalisiFamiglia.MoltoAlto, Interpretazione.SbilanciatoParziale}
            }},
            {ScaglioneAnalisiFamiglia.Alto, New Dictionary(Of ScaglioneAnalisiFamiglia, Interpretazione) From {
                {ScaglioneAnalisiFamiglia.MoltoBasso, Interpretazione.MoltoSbilanciato},
                {ScaglioneAnalisiFamiglia.Basso, Interpretazione.MoltoSbilanciato},
                {ScaglioneAnalisiFamiglia.Medio, Interpretazione.Equilibrato},
                {ScaglioneAnalisiFamiglia.Alto, Interpretazione.Anomalia},
                {ScaglioneAnalisiFamiglia.MoltoAlto, Interpretazione.Anomalia}
            }},
            {ScaglioneAnalisiFamiglia.MoltoAlto, New Dictionary(Of ScaglioneAnalisiFamiglia, Interpretazione) From {
                {ScaglioneAnalisiFamiglia.MoltoBasso, Interpretazione.MoltoSbilanciato},
                {ScaglioneAnalisiFamiglia.Basso, Interpretazione.MoltoSbilanciato},
                {ScaglioneAnalisiFamiglia.Medio, Interpretazione.Equilibrato},
                {ScaglioneAnalisiFamiglia.Alto, Interpretazione.Anomalia},
                {ScaglioneAnalisiFamiglia.MoltoAlto, Interpretazione.Anomalia}
            }}}

#End Region

#Region "Costruttori"

    ''' <summary>
    ''' The helper is built right after Login is stored, so the exception logging in
    ''' SommaValoriStatMese has a TelnoVan instance to use.
    ''' </summary>
    Public Sub New(ByVal LoginValue As TelnoVan.TelnoVan.StrutturaLogin)
        Login = LoginValue
        Utility = New TelnoVan.TelnoVan(Login)
    End Sub

#End Region

#Region "Metodi"

    ''' <summary>
    ''' Adds qta and vaTot to the QUnn and VAnn fields for the month when somma is True, or
    ''' subtracts them when it is False. Example: mese "03", qta 5, vaTot 120, somma False lowers
    ''' QU03 by 5 and VA03 by 120. objValStat is ByRef, so if ValoriStat is a structure the changes
    ''' still reach the caller's variable. Returns False only when an exception is caught.
    ''' </summary>
    Public Function SommaValoriStatMese(ByRef objValStat As ValoriStat, ByVal mese As String, ByVal qta As Decimal, ByVal vaTot As Decimal, ByVal somma As Boolean) As Boolean
        Try
            ' Integer.Parse accepts leading zeros and surrounding spaces, so "03" and " 3" both
            ' pick month 3. Null, empty or non-numeric text throws and ends up in the Catch. A
            ' number outside 1 to 12 matches no Case, so nothing changes and the function still
            ' returns True.
            Select Case Integer.Parse(mese)
                ' Each month Case uses the same pattern on its own two-digit QU and VA pair, so
                ' quantity and value always move together and in the same direction.
                Case 1
                    If somma Then
                        objValStat.QU01 += qta
                        objValStat.VA01 += vaTot
                    Else
                        objValStat.QU01 -= qta
                        objValStat.VA01 -= vaTot
                    End If
                Case 2
                    If somma Then
                        objValStat.QU02 += qta
                        objValStat.VA02 += vaTot
                    Else
                        objValStat.QU02 -= qta
                        objValStat.VA02 -= vaTot
                    End If
                Case 3
                    If somma Then
                        objValStat.QU03 += qta
                        objValStat.VA03 += vaTot
                    Else
                        objValStat.QU03 -= qta
                        objValStat.VA03 -= vaTot
                    End If
                Case 4
                    If somma Then
                        objValStat.QU04 += qta
                        objValStat.VA04 += vaTot
                    Else
                        objValStat.QU04 -= qta
                        objValStat.VA04 -= vaTot
                    End If
                Case 5
                    If somma Then
                        objValStat.QU05 += qta
                        objValStat.VA05 += vaTot
                    Else
                        objValStat.QU05 -= qta
                        objValStat.VA05 -= vaTot
                    End If
                Case 6
                    If somma Then
                        objValStat.QU06 += qta
                        objValStat.VA06 += vaTot
                    Else
                        objValStat.QU06 -= qta
                        objValStat.VA06 -= vaTot
                    End If
                Case 7
                    If somma Then
                        objValStat.QU07 += qta
                        objValStat.VA07 += vaTot
                    Else
                        objValStat.QU07 -= qta
                        objValStat.VA07 -= vaTot
                    End If
                Case 8
                    If somma Then
                        objValStat.QU08 += qta
                        objValStat.VA08 += vaTot
                    Else
                        objValStat.QU08 -= qta
                        objValStat.VA08 -= vaTot
                    End If
                Case 9
                    If somma Then
                        objValStat.QU09 += qta
                        objValStat.VA09 += vaTot
                    Else
                        objValStat.QU09 -= qta
                        objValStat.VA09 -= vaTot
                    End If
                Case 10
                    If somma Then
                        objValStat.QU10 += qta
                        objValStat.VA10 += vaTot
                    Else
                        objValStat.QU10 -= qta
                        objValStat.VA10 -= vaTot
                    End If
                Case 11
                    If somma Then
                        objValStat.QU11 += qta
                        objValStat.VA11 += vaTot
                    Else
                        objValStat.QU11 -= qta
                        objValStat.VA11 -= vaTot
                    End If
                Case 12
                    If somma Then
                        objValStat.QU12 += qta
                        objValStat.VA12 += vaTot
                    Else
                        objValStat.QU12 -= qta
                        objValStat.VA12 -= vaTot
                    End If
            End Select
            ' True means the month text parsed and no exception was raised. It does not mean a
            ' field was changed.
            Return True
        Catch ex As Exception
            ' Any exception, including a parse failure or an overflow in the Decimal arithmetic,
            ' is logged under the "PWNET" tag and turned into a False result instead of reaching
            ' the caller.
            Utility.LogRecord(ex, "PWNET")
            Return False
        End Try
    End Function

#End Region

End Class
