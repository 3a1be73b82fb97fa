Partial Public Class FunzioniOfferteVendita

    Public Function RecuperaRigheOffertaVenditeInTransito(ByRef DBdata As OdbcConnection, ByVal Cliente As String, ByVal CausaleVendita As String, ByVal RecuperaNote As Boolean,
                                                          ByVal ModalitaRestituzioneNote As FunzioniCommenti.ModalitaRestituzioneNota, ByVal ChiaveListino As Integer, Optional ByVal FiltroTipoRiga As String = "") As ArrayList
        Return RecuperaRigheOffertaVenditeInTransito(DBdata, Nothing, Cliente, CausaleVendita, RecuperaNote, ModalitaRestituzioneNote, ChiaveListino, FiltroTipoRiga)
    End Function

    'Righe di dt_offven_tran del cliente per causale e listino (FiltroTipoRiga: lista di TIPORIGA separati da virgola), con le note se richieste.
    Public Function RecuperaRigheOffertaVenditeInTransito(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Cliente As String, ByVal CausaleVendita As String, ByVal RecuperaNote As Boolean,
                                                          ByVal ModalitaRestituzioneNote As FunzioniCommenti.ModalitaRestituzioneNota, ByVal ChiaveListino As Integer, Optional ByVal FiltroTipoRiga As String = "") As ArrayList
        Try
            Dim Sql As String = "SELECT * FROM dt_offven_tran WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='') AND ELEMENTO=? AND CAUSALE=? AND CHIAVELISTINO=?"
            If If(FiltroTipoRiga, "").Trim <> "" Then Sql &= " AND TIPORIGA IN (" & String.Join(",", FiltroTipoRiga.Split(","c).Select(Function(x) CStr(CInt(x.Trim)))) & ")"
            Dim Cmd As OdbcCommand = If(DBdataTran Is Nothing, New OdbcCommand(Sql & " ORDER BY CHIAVE", DBdata), New OdbcCommand(Sql & " ORDER BY CHIAVE", DBdata, DBdataTran))
            For Each V As Object In New Object() {If(Login.Azienda, ""), If(Cliente, ""), If(CausaleVendita, ""), ChiaveListino}
                Cmd.Parameters.AddWithValue("@P" & Cmd.Parameters.Count, V)
            Next
            Dim Dt As New DataTable
            Call New OdbcDataAdapter(Cmd).Fill(Dt)
            Dim Lista As New ArrayList
            Dim Righe As IEnumerator = Dt.Rows.GetEnumerator()
            While Righe.MoveNext()
                Dim Note As ArrayList = If(RecuperaNote, PrelevaNoteRigaInTransito(DBdata, DBdataTran, Righe.Current("CHIAVE"), ModalitaRestituzioneNote), Nothing)
                Lista.Add(RiempiStrutturaRigaOffertaInTransito(Righe, Note))
            End While
            Return Lista
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    'Riga di tm_offven_rows (importazione righe offerta); colonne come RiempiStrutturaJALNENEXRigaTmp.
    Public Function RiempiStrutturaRigaTmp(RigheDati As IEnumerator) As RigaOffertaTmp
        Try
            Dim R As DataRow = CType(RigheDati.Current, DataRow)
            Dim C = Function(Nome As String) As Object
                        Return If(R.Table.Columns.Contains(Nome) AndAlso Not IsDBNull(R(Nome)), R(Nome), Nothing)
                    End Function
            Return New RigaOffertaTmp With {
                .Chiave = CInt(C("CHIAVE")), .KOfferta = CInt(C("KOFFERTA")), .KImport = CInt(C("KIMPORT")), .Prodotto = C("CODICEARTICOLO") & "",
                .prodPart1 = C("COD_PART1") & "", .prodPart2 = C("COD_PART2") & "", .prodPart3 = C("COD_PART3") & "", .prodPart4 = C("COD_PART4") & "",
                .DescrizioneProdotto = C("DESCRIZIONE") & "", .DescProdAgg = C("DESCRIZIONEAGG") & "", .Quantita = CDec(C("QUANTITA")), .soggListino = CBool(C("SOGGETTOALISTINO")),
                .Prezzo = CDec(C("PREZZO")), .Sconto1 = CDec(C("SCONTO1")), .Sconto2 = CDec(C("SCONTO2")), .Sconto3 = CDec(C("SCONTO3")), .Omaggio = CBool(C("OMAGGIO")),
                .DataConsegnaRichiesta = CInt(C("DATACONSEGNARICHIESTA")), .Note = C("NOTE") & "", .Riferimenti = C("RIFERIMENTICLIENTE") & "", .DataRiferimenti = CInt(C("DATARIFERIMENTICLIENTE")),
                .dimensLun = CDec(C("DIMENSLUN")), .dimensLar = CDec(C("DIMENSLAR")), .dimensAlt = CDec(C("DIMENSALT")), .dimensioni = C("DIMENSIONI") & "", .volume = CDec(C("VOLUME")),
                .Esito = C("ESITO") & "", .UM = C("UM") & ""}
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

End Class
