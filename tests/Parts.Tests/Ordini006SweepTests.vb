' 006 sweep: jobs of the production-order screens and of the kernel functions they reach that stopped on a slip.
Public Class Ordini006SweepTests

    ' A supplier DDT return row of a complaint (dt_reclami_ddtfor, 5 pieces), its quantity changed to 8: the row and the
    ' complaint's received quantity take it.
    <Fact>
    Public Sub ComplaintReturnQuantityIsChanged()
        Sql("INSERT INTO an_reclami_tipo (CHIAVE, DESCRIZIONE, DITTA) VALUES (99006, 'Reclamo sweep', '01')")
        Sql("INSERT INTO dt_reclami (NUMERORECLAMO, TIPOLOGIARECLAMO, QUANTITARECLAMO, DITTA) VALUES ('RS006', 99006, 10, '01')")
        Dim R = CInt(Sql("SELECT MAX(CHIAVE) FROM dt_reclami WHERE NUMERORECLAMO='RS006'"))
        Sql("INSERT INTO dt_reclami_ddtfor (CHIAVERECLAMO, CHIAVERIGADDT, QTA, DITTA) VALUES (?, 99006, 5, '01')", R)
        Dim K = CInt(Sql("SELECT MAX(CHIAVE) FROM dt_reclami_ddtfor WHERE CHIAVERECLAMO=?", R))
        Try
            Assert.True(New PWKernel.FunzioniReclami(Login).ModificaDDTRientroReclamo(K, 8D), Log())
            Assert.Equal(8D, CDec(Sql("SELECT QTA FROM dt_reclami_ddtfor WHERE CHIAVE=?", K)))
            Assert.Equal(8D, CDec(Sql("SELECT QTARIC FROM dt_reclami WHERE CHIAVE=?", R)))
        Finally
            Sql("DELETE FROM dt_reclami_ddtfor WHERE CHIAVERECLAMO=?", R) : Sql("DELETE FROM dt_reclami WHERE CHIAVE=?", R) : Sql("DELETE FROM an_reclami_tipo WHERE CHIAVE=99006")
        End Try
    End Sub
End Class
