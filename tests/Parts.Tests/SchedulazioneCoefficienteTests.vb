' 006 page 11, the production scheduling: a programme's coefficient box (its operators, the kind the shipped settings give) typed in
' edit mode and confirmed, through the page's own scripts (Script/schedulazione.js).
Public Class SchedulazioneCoefficienteTests
    Implements IDisposable
    Private ReadOnly Base As New SchedulazioneProduzioneTests

    Public Sub Dispose() Implements IDisposable.Dispose
        Base.Dispose()
    End Sub

    <Fact>
    Public Sub ProgrammeOperatorsTypedAreConfirmed()
        ' The programme of 1 operator from 08:00 to 12:00 given 2 in its box (what the box's change runs), Conferma: 2 operators
        ' stored, and the programme ends at 10:00.
        Dim K = SchedulazioneProduzioneTests.Programma()
        Base.Conferma(Base.Modifica(), "ProdSchedCoefficiente(ProdSchedInfo(), ProdSchedTrova(ProdSchedInfo().Programmati, '" & K(0) & "_" & K(1) & "'), 2);")
        Assert.Equal(2, CInt(Sql("SELECT NUMEROOPERAI FROM dt_ordprz_prog WHERE CHIAVE=?", K(1))))
        Assert.Equal(Today.AddHours(10), CDate(Sql("SELECT DATAFINE FROM dt_ordprz_prog WHERE CHIAVE=?", K(1))))
    End Sub
End Class
