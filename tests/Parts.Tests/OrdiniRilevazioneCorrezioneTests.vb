' 006 production-order corrections as the order's windows post them: a recording's edit refuses more defects than its pieces,
' a program whose recorded pieces are all deposited, given a new quantity in the release window, is in progress again, and
' a recording distributed from its window stays on its own open program (orders 99004x, removed by OrdiniJobsTests).
Public Class OrdiniRilevazioneCorrezioneTests
    Implements IDisposable
    Private Const Op = "app=GestioneOrdiniProduzione&page=2&container1=C1&container2=C2&container3=C3&azione="
    Private ReadOnly Base As New OrdiniSchedaModificaTests

    Public Sub Dispose() Implements IDisposable.Dispose
        Base.Dispose()
    End Sub

    ' The helpers of OrdiniSchedaModificaTests and OrdiniVersamentiTests, called as they are.
    Private Shared Function Aiuto(Classe As Type, Nome As String, ParamArray Valori As Object()) As Object
        Return Classe.GetMethod(Nome, BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, Valori)
    End Function

    Private Shared Function Operazioni(Query As String) As String
        Return CStr(Aiuto(GetType(OrdiniSchedaModificaTests), "Operazioni", Query))
    End Function

    <Fact>
    Public Sub RecordingEditRefusesMoreDefectsThanPieces()
        Dim KR = CType(Aiuto(GetType(OrdiniSchedaModificaTests), "OrdineRilevato", "990046", 2), Integer()), K = KR(0), R = KR(1)
        Dim D = CInt(Sql("SELECT MAX(CHIAVE) FROM dt_ordprz_dif WHERE CHIAVERILEVAZIONE=?", R))
        Dim Finestra = Operazioni(Op & "modificarilevazione&chiaveordine=" & K & "&chiaverilevazione=" & R)
        Dim Html = Operazioni(Clic(Finestra, {"azione=modificarilevazione&", "confermato=true"}, New Dictionary(Of String, String) From {{"_TextNumDif" & D, "50"}}))
        Assert.True(CDec(Sql("SELECT NUMERODIFETTOSITA FROM dt_ordprz_dif WHERE CHIAVE=?", D)) = 2D, Finestra & Html & Log())
    End Sub

    <Fact>
    Public Sub ChangedProgramWithItsPiecesDepositedIsInProgressAgain()
        Dim KR = CType(Aiuto(GetType(OrdiniSchedaModificaTests), "OrdineRilevato", "990047", 0), Integer()), K = KR(0), R = KR(1)
        Aiuto(GetType(OrdiniVersamentiTests), "Versa", K, R, 40, 0)
        Dim F = CInt(Sql("SELECT CHIAVEFASE FROM dt_ordprz_ril WHERE CHIAVE=?", R)), P = CInt(Sql("SELECT CHIAVEPROGRAMMA FROM dt_ordprz_ril WHERE CHIAVE=?", R))
        Dim Finestra = Operazioni(Op & "rilasciaordine&chiaveordine=" & K & "&chiavefase=" & F)
        Dim Html = Operazioni(Clic(Finestra, {"azione=rilasciaordine&", "confermato=true"}, New Dictionary(Of String, String) From {{"_TextQuantitaProg" & P, "50"}}))
        Assert.True(CStr(Sql("SELECT STATOPROGRAMMA FROM dt_ordprz_prog WHERE CHIAVE=?", P)) = "I", Finestra & Html & Log())
    End Sub

    <Fact>
    Public Sub RecordingDistributedStaysOnItsOpenProgram()
        Dim KR = CType(Aiuto(GetType(OrdiniSchedaModificaTests), "OrdineRilevato", "990048", 0), Integer()), K = KR(0), R = KR(1)
        Dim P = CInt(Sql("SELECT CHIAVEPROGRAMMA FROM dt_ordprz_ril WHERE CHIAVE=?", R))
        Dim Finestra = Operazioni(Op & "distribuisciqprod&chiaveordine=" & K & "&chiaverilevazione=" & R)
        Dim Html = Operazioni(Clic(Finestra, {"azione=distribuisciqprod&", "confermato=true"}))
        Assert.True(Html.Contains("informazioni=ok_distribuisciquantita") AndAlso CDec(Sql("SELECT SUM(QUANTITA) FROM dt_ordprz_ril WHERE CHIAVEPROGRAMMA=?", P)) = 40D, Finestra & Html & Log())
    End Sub
End Class
