' Partial FunzioniAnagrafiche maintains rows of an_imballi_comp and converts and loads sales
' causal records. Each public component operation has two overloads: one opens its own ODBC
' connection on Login.DBAziendaString, begins a transaction and commits or rolls back, and the
' other works inside a connection and transaction the caller already holds. The update path reads
' the GruppoImballi, derives the component capacity and then builds the UPDATE. Failures are
' logged through Utility.LogRecord and reported as False or Nothing, not thrown. The causal
' helpers map between TipoCausale values and their single-letter codes and fill CausaleVendita and
' CausaleVenditaDefault from database rows.
Partial Public Class FunzioniAnagrafiche

    Public Function ModificaComponenteGruppoImballi(ByVal ChiaveComponenete As Integer, ByVal CodiceGruppoImballi As String, ByVal QuantitaComponente As Decimal, ByVal MultiploArrotondamento As Integer, ByVal ScaricoComponente As ModalitaScaricoComponenteGruppoImballi, ByVal TipoComponente As TipoComponenteGruppoImballi) As Boolean
        Dim DBdata As New Odbc.OdbcConnection
        Dim trans As Odbc.OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            trans = DBdata.BeginTransaction

            ' The inner overload has already logged and returned False, so throwing here sends
            ' control to the Catch, which rolls back the transaction and logs the wrapper's own
            ' error code as well.
            If Not ModificaComponenteGruppoImballi(DBdata, trans, ChiaveComponenete, CodiceGruppoImballi, QuantitaComponente, MultiploArrotondamento, ScaricoComponente, TipoComponente) Then Throw New Exception("er_ModificaComponenteGruppoImballi")

            trans.Commit()

            DBdata.Close()

            Return True
        Catch ex As Exception
            ' trans is still Nothing if opening the connection or beginning the transaction
            ' failed, so rollback is attempted only once a transaction exists.
            If trans IsNot Nothing Then trans.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' On success the connection is already closed; this only closes a connection left open
            ' by an exception.
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    Public Function ModificaComponenteGruppoImballi(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveComponenete As Integer, ByVal CodiceGruppoImballi As String, ByVal QuantitaComponente As Decimal, ByVal MultiploArrotondamento As Integer, ByVal ScaricoComponente As ModalitaScaricoComponenteGruppoImballi, ByVal TipoComponente As TipoComponenteGruppoImballi) As Boolean
        Try
            ' The group is read through the same connection and transaction, so it sees changes
            ' not yet committed in this transaction.
            Dim GruppoImballi As GruppoImballi = RecuperaGruppoImballi(DBdata, DBdataTran, CodiceGruppoImballi)

            ' A null or blank Codice means the group was not found; the component is then left
            ' unchanged.
            If If(GruppoImballi.Codice, "").Trim = "" Then
                Throw New Exception("er_RecuperaGruppoImballi")
            End If

            ' Capacity per component is the group capacity divided by the component quantity, e.g.
            ' Capacita 120 with QuantitaComponente 4 gives 30. A QuantitaComponente of 0 makes
            ' Decimal division throw, so the method logs and returns False.
            Dim CapacitaComponente As Decimal = GruppoImballi.Capacita / QuantitaComponente

            If Not ModificaComponenteGruppoImballi_Dati(DBdata, DBdataTran, ChiaveComponenete, QuantitaComponente, CapacitaComponente, MultiploArrotondamento, ScaricoComponente, TipoComponente) Then Throw New Exception("er_ModificaComponenteGruppoImballi_Dati")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    Private Function ModificaComponenteGruppoImballi_Dati(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveComponente As Integer, ByVal QuantitaComponente As Decimal, ByVal CapacitaComponente As Decimal, ByVal MultiploArrotondamento As Integer, ByVal ScaricoComponente As ModalitaScaricoComponenteGruppoImballi, ByVal TipoComponente As TipoComponenteGruppoImballi) As Boolean
        Try

            Dim Sql As String = "UPDATE an_imballi_comp"

            Sql = Sql + " SET PWDATA=CURRENT_TIMESTAMP,"
            Sql = Sql + " PWUTENTE=?,"
            Sql = Sql + " PWPROGRAMMA=?,"
            ' Values are rounded to 6 decimals and written as literals; the comma is replaced
            ' because ToString follows the current culture, so 2,5 under an Italian culture
            ' becomes 2.5 for the SQL text.
            Sql = Sql + " QUANTITACOMPONENTE=" & Math.Round(QuantitaComponente, 6).ToString.Replace(",", ".") & ","
            Sql = Sql + " CAPACITACOMPONENTE=" & Math.Round(CapacitaComponente, 6).ToString.Replace(",", ".") & ","
            Sql = Sql + " MULTIPLOARROTONDAMENTO=" & MultiploArrotondamento & ","

            ' The stored code is one letter: N for NonGestito, S for Spedizione, V for Versamento.
            Select Case ScaricoComponente
                Case ModalitaScaricoComponenteGruppoImballi.NonGestito
                    Sql = Sql + " SCARICOCOMPONENTE='N',"
                Case ModalitaScaricoComponenteGruppoImballi.Spedizione
                    Sql = Sql + " SCARICOCOMPONENTE='S',"
                Case ModalitaScaricoComponenteGruppoImballi.Versamento
                    Sql = Sql + " SCARICOCOMPONENTE='V',"
            End Select

            ' TIPOCOMPONENTE ends the SET list with no trailing comma, so the WHERE can follow
            ' directly.
            Select Case TipoComponente
                Case TipoComponenteGruppoImballi.NonGestito
                    Sql = Sql + " TIPOCOMPONENTE='N'"
                Case TipoComponenteGruppoImballi.Esterno
                    Sql = Sql + " TIPOCOMPONENTE='E'"
                Case TipoComponenteGruppoImballi.Interno
                    Sql = Sql + " TIPOCOMPONENTE='I'"
            End Select

            Sql = Sql + " WHERE CHIAVE=" & ChiaveComponente

            ' ODBC binds ? markers by position and ignores the parameter names, so PWUTENTE must
            ' be added before PWPROGRAMMA to match the order in the SQL text.
            Dim cmd As New Odbc.OdbcCommand(Sql, DBdata, DBdataTran)
            cmd.Parameters.AddWithValue("@PWUTENTE", If(Login.Utente, ""))
            cmd.Parameters.AddWithValue("@PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))
            ' Exactly one row must change; a key that matches no row fails here, and the wrapper
            ' rolls back.
            If cmd.ExecuteNonQuery <> 1 Then Throw New Exception("er_ModificaComponenteGruppoImballi_Dati")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same connection and transaction handling as the update wrapper: commit on success, rollback
    ''' and False on any failure.
    ''' </summary>
    Public Function EliminaComponenteGruppoImballi(ByVal Chiave As Integer) As Boolean
        Dim DBdata As New Odbc.OdbcConnection
        Dim trans As Odbc.OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            trans = DBdata.BeginTransaction

            If Not EliminaComponenteGruppoImballi(DBdata, trans, Chiave) Then Throw New Exception("er_EliminaComponenteGruppoImballi")

            trans.Commit()

            DBdata.Close()

            Return True
        Catch ex As Exception
            If trans IsNot Nothing Then trans.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' The key is passed as a ready-made condition string; a return value other than 1 counts as
    ''' failure, so a missing key gives False.
    ''' </summary>
    Public Function EliminaComponenteGruppoImballi(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Chiave As Integer) As Boolean
        Try
            Dim Keys As New Specialized.StringCollection
            Keys.Add("CHIAVE=" & Chiave)
            If Utility.DeleteRecord(DBdata, DBdataTran, "an_imballi_comp", Keys, True) <> 1 Then Throw New Exception("er_EliminaComponenteGruppoImballi")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#Region "Causali di vendita"
    ''' <summary>
    ''' Looks the enumerator name up in the purchase or sales collection chosen by TipoCausale; any
    ''' other TipoCausale returns an empty string.
    ''' </summary>
    Public Shared Function ConvertiTipoCausale_DaEnumeratore_ACodice(ByVal TipoCausale As TipoCausale, ByVal Enumeratore As String) As String
        Dim Ris As String = ""
        Select Case TipoCausale
            Case TipoCausale.Acquisto
                Return TIPI_CAUSALI_ACQUISTO.Item(Enumeratore)
            Case TipoCausale.Vendita
                Return TIPI_CAUSALI_VENDITA.Item(Enumeratore)
        End Select
        Return Ris
    End Function

    ''' <summary>
    ''' The result is a boxed TipoCausaleAcquisto or TipoCausaleVendita, so callers must cast it.
    ''' Codes are trimmed and uppercased, so " n" reads as N. The same letter means different things
    ''' per kind: A is RicezioneDaFornitore for purchases but Acconto for sales. Null, blank or
    ''' unknown codes fall back to RicezioneDaFornitore or Vendita. Any other TipoCausale returns
    ''' Nothing.
    ''' </summary>
    Public Shared Function ConvertiTipoCausale_DaCodice_AEnumeratore(ByVal TipoCausale As TipoCausale, ByVal Codice As String) As Object
        Select Case TipoCausale
            Case TipoCausale.Acquisto
                Dim Ris As TipoCausaleAcquisto = TipoCausaleAcquisto.RicezioneDaFornitore
                Select Case If(Codice, "").Trim.ToUpper
                    Case "P"
                        Ris = TipoCausaleAcquisto.ProgrammaAcquisti
                    Case "C"
                        Ris = TipoCausaleAcquisto.RicezioneDaCliente
                    Case "A"
                        Ris = TipoCausaleAcquisto.RicezioneDaFornitore
                    Case "O"
                        Ris = TipoCausaleAcquisto.RicezioneMerceGratuita
                    Case "R"
                        Ris = TipoCausaleAcquisto.RicezioneResoCliente
                    Case "N"
                        Ris = TipoCausaleAcquisto.RicezioneResoFornitore
                    Case "Z"
                        Ris = TipoCausaleAcquisto.RicezioneResoForFatt
                    Case "E"
                        Ris = TipoCausaleAcquisto.NotaCreditoFornitore
                    Case "D"
                        Ris = TipoCausaleAcquisto.NotaDebitoFornitore
                    Case "S"
                        Ris = TipoCausaleAcquisto.FornitoreServizi
                    Case "U"
                        Ris = TipoCausaleAcquisto.NotaCredFornitoreServizi
                    Case "V"
                        Ris = TipoCausaleAcquisto.ResoContoVisione
                    Case "B"
                        Ris = TipoCausaleAcquisto.Prebolla
                End Select
                Return Ris
            Case TipoCausale.Vendita
                Dim Ris As TipoCausaleVendita = TipoCausaleVendita.Vendita
                Select Case If(Codice, "").Trim.ToUpper
                    Case "V"
                        Ris = TipoCausaleVendita.Vendita
                    Case "N"
                        Ris = TipoCausaleVendita.NotaAccredito
                    Case "A"
                        Ris = TipoCausaleVendita.Acconto
                    Case "O"
                        Ris = TipoCausaleVendita.Omaggio
                    Case "P"
                        Ris = TipoCausaleVendita.ProgrammaVendite
                    Case "T"
                        Ris = TipoCausaleVendita.Trasporto
                    Case "R"
                        Ris = TipoCausaleVendita.Reso
                    Case "D"
                        Ris = TipoCausaleVendita.NotaDebito
                    Case "I"
                        Ris = TipoCausaleVendita.FattIntegrativa
                    Case "F"
                        Ris = TipoCausaleVendita.RicevutaFiscale
                    Case "W"
                        Ris = TipoCausaleVendita.AutoFattura
                End Select
                Return Ris
        End Select
        Return Nothing
    End Function

    ''' <summary>
    ''' enumData.Current is indexed by column name through late binding, and each value is converted
    ''' implicitly to the property type. Any read or conversion that throws makes the whole method
    ''' log and return Nothing, not a partly filled object.
    ''' </summary>
    Private Function RiempiStrutturaCausaleVendita(ByVal enumData As IEnumerator) As CausaleVendita
        Try
            Dim Ris As CausaleVendita = New CausaleVendita

            Ris.Codice = enumData.Current("CODICE")
            Ris.Descrizione = enumData.Current("DESCRIZIONE")
            ' An unrecognised TIPOCAUSALE code becomes TipoCausaleVendita.Vendita, through the
            ' fallback in the converter.
            Ris.TipoCausale = ConvertiTipoCausale_DaCodice_AEnumeratore(TipoCausale.Vendita, enumData.Current("TIPOCAUSALE"))
            Ris.CausaleFiscale = enumData.Current("CAUSALEFISCALE")
            Ris.CentroDiCosto = enumData.Current("CENTRODICOSTO")
            Ris.Nota = enumData.Current("NOTA")
            ' The column is parsed only when it holds non-blank text; Boolean.Parse accepts only
            ' True/False text, so a value such as 1 throws and ends in the Catch.
            If (enumData.Current("CONSIDERAINSTAT") & "").ToString.Trim <> "" Then Ris.ConsideraInStat = Boolean.Parse(enumData.Current("CONSIDERAINSTAT"))
            Ris.CausaleFatt = enumData.Current("CAUSALEFATT")
            Ris.VoceDiCosto = enumData.Current("VOCEDICOSTO")
            Ris.NoMovMaga = enumData.Current("NOMOVMAGA")
            Ris.TipoDocTrasm = enumData.Current("TIPODOCTRASM")
            Ris.MagaDefault = enumData.Current("MAGADEFAULT")
            ' Several column names differ from the property names (RAGGDDTFATTURA, DTCOMPFIX,
            ' SCADIMME, SPACAUTOVENDITA, CONDIZIONECONSEGNA); the query feeding this method must
            ' return exactly these column names.
            Ris.RaggDDTInFattura = enumData.Current("RAGGDDTFATTURA")
            Ris.RiportaNotaSuTipiDoc = enumData.Current("RIPORTANOTASUTIPIDOC")
            Ris.ConsideraPremiAnnuali = enumData.Current("CONSIDERAPREMIANNUALI")
            Ris.DataCompetenzaFix = enumData.Current("DTCOMPFIX")
            Ris.DescrizioneFattEle = enumData.Current("DESCRIZIONEFATTELE")
            Ris.NoFattEle = enumData.Current("NOFATTELE")
            Ris.ModPagDef = enumData.Current("MODPAGDEF")
            Ris.EscludiInvioVettAuto = enumData.Current("ESCLUDIINVIOVETTAUTO")
            Ris.TipoCessioneEDI = enumData.Current("TIPOCESSEDI")
            Ris.ScadenzaImmediata = enumData.Current("SCADIMME")
            Ris.InStatisticoNoQta = enumData.Current("INSTATNOQTA")
            Ris.DescTipoCausale = enumData.Current("DESCTIPO")
            Ris.NaturaTransazione = enumData.Current("NATURATRANSAZIONE")
            Ris.CondizioniConsegna = enumData.Current("CONDIZIONECONSEGNA")
            Ris.EscludiMRP = enumData.Current("ESCLUDIMRP")
            Ris.InvertiImportoImposta = enumData.Current("INVERTIIMPORTOIMPOSTA")
            Ris.IvaF24 = enumData.Current("IVAF24")
            Ris.ConsideraInProvvigioni = enumData.Current("CONSIDERAINPROVVIGIONI")
            Ris.EscludiDaPremi = enumData.Current("ESCLUDIDAPREMI")
            Ris.CodCausSpaccAutoVendita = enumData.Current("SPACAUTOVENDITA")
            Ris.AccorpaRigheUguali = enumData.Current("ACCORPARIGHEUGUALI")

            Return Ris
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads the current row of an open reader without advancing it; the caller must already have
    ''' called Read. Any failure returns Nothing.
    ''' </summary>
    Private Function RiempiStrutturaCausaleVenditaDefault(ByVal DBRead As IDataReader) As CausaleVenditaDefault
        Try
            Dim Ris As New CausaleVenditaDefault

            Ris.Chiave = DBRead("CHIAVE")
            Ris.LocaleEstero = DBRead("LOCAEST")
            Ris.Nazione = DBRead("NAZIONE")
            Ris.Causale = DBRead("CAUSALE")
            Ris.Cliente = DBRead("CLIENTE")

            Return Ris
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens a dedicated connection and passes a Nothing transaction, so the read runs outside any
    ''' transaction. On an exception it logs and returns Nothing, and the Finally closes the
    ''' connection.
    ''' </summary>
    Public Function RecuperaCausaleVendita(ByVal Codice As String) As CausaleVendita
        Dim DBdata As New Odbc.OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim Ris As CausaleVendita
            Dim trans As Odbc.OdbcTransaction = Nothing
            Ris = RecuperaCausaleVendita(DBdata, trans, Codice)
            DBdata.Close()
            Return Ris
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

#End Region

End Class
