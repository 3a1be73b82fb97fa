' an_enti.TIPO holds the entity kind as text: the supplier lookup by VAT number (the one the supplier e-invoice pass runs,
' FunzioniFattureFornitore.AggiornaStatoNotificaConFornitoriPresenti) finds only suppliers, never a customer with that number.
Public Class EntiTipoTests

    <Fact>
    Public Sub SupplierLookupByVatSkipsCustomers()
        Sql("DELETE FROM an_enti WHERE CODICE IN ('TSETF', 'TSETZ', 'TSETY')")
        Sql("INSERT INTO an_enti (CODICE, RAGIONE, TIPO, PARTITAIVA, CLIENTEFATTURAZIONE, DITTA) VALUES ('TSETF', 'Fornitore Tipo Srl', 'FORNITORE', '09876543210', '', '01'), ('TSETZ', 'Cliente Tipo Srl', 'CLIENTE', '09876543210', 'TSETZ', '01'), ('TSETY', 'Cliente Solo Srl', 'CLIENTE', '05556667778', 'TSETY', '01')")
        Try
            Dim F As New PWKernel.FunzioniElementi(Login())
            Using C As New OdbcConnection(TestDb.ConnString)
                C.Open()
                Dim Fornitore = F.PrelevaAnagraficaElementiDaPartitaIva(C, Nothing, "09876543210", "FORNITORE", PWKernel.FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, False, False, False, False, False)
                Assert.Equal("TSETF", Fornitore.Codice)
                Assert.Equal("FORNITORE", Fornitore.Tipo)
                Dim Nessuno = F.PrelevaAnagraficaElementiDaPartitaIva(C, Nothing, "05556667778", "FORNITORE", PWKernel.FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, False, False, False, False, False)
                Assert.True((Nessuno.Codice & "").Trim = "", "a customer's VAT number found as supplier " & Nessuno.Codice)
            End Using
        Finally
            Sql("DELETE FROM an_enti WHERE CODICE IN ('TSETF', 'TSETZ', 'TSETY')")
        End Try
    End Sub

    <Fact>
    Public Sub NoticePassWithNullAndBlankSupplier()
        ' A NULL and a blank supplier on two notices become the same trimmed key: the pass still ends True.
        Sql("DELETE FROM dt_fattele_suppl WHERE CHIAVE IN (990001, 990002)")
        Sql("INSERT INTO dt_fattele_suppl (CHIAVE, FORNITORE, DITTA, STATO) VALUES (990001, NULL, '01', ''), (990002, '', '01', '')")
        Try
            Using C As New OdbcConnection(TestDb.ConnString)
                C.Open()
                Assert.True(New PWKernel.FunzioniFattureFornitore(Login()).AggiornaStatoNotificaConFornitoriPresenti(C, Nothing))
            End Using
        Finally
            Sql("DELETE FROM dt_fattele_suppl WHERE CHIAVE IN (990001, 990002)")
        End Try
    End Sub
End Class
