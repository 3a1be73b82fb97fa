' Manages invoice rows held in transit in table dt_fatven_tran: it rewrites a row's commercial
' data, checks payment-method consistency across the delivery notes linked to a holder's rows, and
' recomputes a row's package count from its packaging lines. Each public check or update comes in
' two overloads: one opens its own connection from Login.DBAziendaString (and, for the package
' count, a transaction), then delegates to the overload that works on a connection the caller
' already opened. Failures are never raised to the caller; each method logs the exception with
' Utility.LogRecord and returns False.
Imports PWKernel
Imports System.Data.Odbc
Imports TelnoVan


Namespace Global.PWKernel
Partial Public Class FunzioniFattureVendita

#Region "Dichiarazioni"

#End Region

#Region "Fatture Vendita in Transito"

  ''' <summary>
  ''' Rewrites every editable field of one transit row inside the caller's connection and
  ''' transaction. It returns True only when exactly one row is updated. It does not commit or roll
  ''' back, so the caller must roll back when it gets False. Comment and description rows are stored
  ''' with quantity 1.
  ''' </summary>
  Private Function ModificaRigaFatturaVenditaInTransito_Dati(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, _
                                                 ByVal ChiaveRiga As Integer, ByVal TipoRiga As TelnoVan.TelnoVan.TipoRigaCicloAttivo, _
                                                 ByVal CodiceProdotto As String, ByVal Quantita As Decimal, _
                                                 ByVal Prezzo As Decimal, ByVal Sconto1 As Decimal, ByVal Sconto2 As Decimal, ByVal Sconto3 As Decimal, ByVal Sconto4 As Decimal, ByVal Sconto5 As Decimal, ByVal Sconto6 As Decimal, ByVal Sconto7 As Decimal, ByVal Sconto8 As Decimal, ByVal Sconto9 As Decimal, ByVal ScontoNC As Decimal, _
                                                 ByVal CodiceIva As String, ByVal Capozona As String, ByVal ProvvigioneCapozona As Decimal, ByVal Agente As String, ByVal ProvvigioneAgente As Decimal, _
                                                 ByVal Negozio As String, ByVal ProvvigioneNegozio As Decimal, ByVal RiferimentiCliente As String, ByVal DataRiferimentiCliente As Integer, ByVal Omaggio As Boolean, ByVal DescProdotto As String, ByVal Promozione As Integer, _
                                                 ByVal CentroDiCosto As String, ByVal VoceDiCosto As String, ByVal ContoStandard As String, _
                                                 ByVal UMVendita As String, ByVal QuantitaVendita As Decimal, ByVal PrezzoVendita As Decimal, ByVal Commessa As String) As Boolean

    Dim Testo As String
    Dim Cmd As OdbcCommand
    Dim numRecord As Integer

    Try

      'Modifica se la riga è un commento/blocco allora 1 per la quantità
      If TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Commento OrElse TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Descrizione Then Quantita = 1

      'Testo della Query di Modifica
      Testo = "UPDATE dt_fatven_tran"
      Testo = Testo & " SET PWDATA=CURRENT_TIMESTAMP,"
      ' ODBC parameters are positional, so the three "?" markers (user, program, VAT code) must
      ' stay in the same order as the AddWithValue calls further down. Every other value is
      ' concatenated into the text.
      Testo = Testo & " PWUTENTE=?,"
      Testo = Testo & " PWPROGRAMMA=?,"
      Testo = Testo & " CODICEARTICOLO='" & Utility.ValidateString(If(CodiceProdotto, ""), TelnoVan.TelnoVan.MatchType.ArticoloCodice) & "',"
      Testo = Testo & " DESCRIZIONEARTICOLO='" & Utility.ValidateString(If(DescProdotto, ""), TelnoVan.TelnoVan.MatchType.ArticoloCodice) & "',"
      ' Each decimal is rounded to 6 places, and any comma is turned into a dot, so the literal is
      ' valid SQL under a culture that uses a decimal comma. For example, 12.3456789 becomes
      ' "12,345679" under such a culture, then "12.345679".
      Testo = Testo & " QUANTITA=" & Math.Round(Quantita, 6).ToString.Replace(",", ".") & ","

      Testo = Testo & " PREZZO=" & Math.Round(Prezzo, 6).ToString.Replace(",", ".") & ","

      Testo = Testo & " SCONTO1=" & Math.Round(Sconto1, 6).ToString.Replace(",", ".") & ","
      Testo = Testo & " SCONTO2=" & Math.Round(Sconto2, 6).ToString.Replace(",", ".") & ","
      Testo = Testo & " SCONTO3=" & Math.Round(Sconto3, 6).ToString.Replace(",", ".") & ","
      Testo = Testo & " SCONTO4=" & Math.Round(Sconto4, 6).ToString.Replace(",", ".") & ","
      Testo = Testo & " SCONTO5=" & Math.Round(Sconto5, 6).ToString.Replace(",", ".") & ","
      Testo = Testo & " SCONTO6=" & Math.Round(Sconto6, 6).ToString.Replace(",", ".") & ","
      Testo = Testo & " SCONTO7=" & Math.Round(Sconto7, 6).ToString.Replace(",", ".") & ","
      Testo = Testo & " SCONTO8=" & Math.Round(Sconto8, 6).ToString.Replace(",", ".") & ","
      Testo = Testo & " SCONTO9=" & Math.Round(Sconto9, 6).ToString.Replace(",", ".") & ","
      Testo = Testo & " SCONTONC=" & Math.Round(ScontoNC, 6).ToString.Replace(",", ".") & ","

      Testo = Testo & " CODICEIVA=?,"
      Testo = Testo & " CAPOZONA='" & Utility.ValidateString(If(Capozona, ""), TelnoVan.TelnoVan.MatchType.ArticoloCodice) & "',"

      Testo = Testo & " PROVVIGIONECAPOZONA=" & Math.Round(ProvvigioneCapozona, 6).ToString.Replace(",", ".") & ","

      Testo = Testo & " AGENTE='" & Utility.ValidateString(If(Agente, ""), TelnoVan.TelnoVan.MatchType.ArticoloCodice) & "',"

      Testo = Testo & " PROVVIGIONEAGENTE=" & Math.Round(ProvvigioneAgente, 6).ToString.Replace(",", ".") & ","
      Testo = Testo & " NEGOZIO='" & Utility.ValidateString(If(Negozio, ""), TelnoVan.TelnoVan.MatchType.ArticoloCodice) & "',"

      Testo = Testo & " PROVVIGIONENEGOZIO=" & Math.Round(ProvvigioneNegozio, 6).ToString.Replace(",", ".") & ","

      Testo = Testo & " RIFERIMENTICLIENTE='" & Utility.ValidateString(If(RiferimentiCliente, ""), TelnoVan.TelnoVan.MatchType.Descrizione) & "',"

      ' The integer date and the promotion number are written unquoted, exactly as passed.
      Testo = Testo & " DATARIFERIMENTICLIENTE=" & DataRiferimentiCliente & ","
      Testo = Testo & " OMAGGIO=" & Utility.Convert_BooleanToInt(Omaggio) & ","
      Testo = Testo & " PROMOZIONE=" & Promozione & ","
      Testo = Testo & " CENTRODICOSTO='" & Utility.ValidateString(If(CentroDiCosto, ""), TelnoVan.TelnoVan.MatchType.Descrizione) & "',"
      Testo = Testo & " VOCEDICOSTO='" & Utility.ValidateString(If(VoceDiCosto, ""), TelnoVan.TelnoVan.MatchType.Descrizione) & "',"
      Testo = Testo & " CONTOSTANDARD='" & Utility.ValidateString(If(ContoStandard, ""), TelnoVan.TelnoVan.MatchType.Descrizione) & "',"
      Testo = Testo & " UMVEN='" & Utility.ValidateString(If(UMVendita, ""), TelnoVan.TelnoVan.MatchType.Descrizione) & "',"

      Testo = Testo & " QTAVEN=" & Math.Round(QuantitaVendita, 6).ToString.Replace(",", ".") & ","
      Testo = Testo & " COMMESSA='" & Utility.ValidateString(If(Commessa, ""), TelnoVan.TelnoVan.MatchType.ArticoloCodice) & "',"
      Testo = Testo & " PRZVEN=" & Math.Round(PrezzoVendita, 6).ToString.Replace(",", ".")
      ' The row is selected only by its key, so ChiaveRiga must identify an existing transit row.
      Testo = Testo & " WHERE CHIAVE=" & ChiaveRiga

      Cmd = New OdbcCommand(Testo, DBdata, DBdataTran)
      Cmd.Parameters.AddWithValue("@PWUTENTE", If(Login.Utente, ""))
      Cmd.Parameters.AddWithValue("@PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))
      Cmd.Parameters.AddWithValue("@CODICEIVA", If(CodiceIva, ""))
      numRecord = Cmd.ExecuteNonQuery

      ' Zero affected rows (unknown key) or more than one row both count as failure. The exception
      ' is caught below, logged, and turned into False.
      If numRecord <> 1 Then Throw New Exception("er_ModificaRigaOrdineVenditaInTransito_Dati")

      Return True

    Catch ex As Exception

      Utility.LogRecord(ex, Login.Utente)

      Return False

    End Try

  End Function

#End Region

#Region "Controlli"

  ''' <summary>
  ''' Convenience overload that opens a connection without a transaction and delegates the check.
  ''' The Finally block closes the connection on every path, including early failures.
  ''' </summary>
  Public Function ControllaModPagamentoRigheInTransito(ByVal CodiceIntestatario As String, ByVal Causale As String)

    Dim DBData As New OdbcConnection

    Try

      DBData.ConnectionString = Login.DBAziendaString
      DBData.Open()

      Dim outValue As Boolean = ControllaModPagamentoRigheInTransito(DBData, CodiceIntestatario, Causale)

      DBData.Close()

      Return outValue

    Catch ex As Exception

      Utility.LogRecord(ex, Login.Utente)

      Return False

    Finally

      If DBData.State <> ConnectionState.Closed Then DBData.Close()

    End Try

  End Function
  ''' <summary>
  ''' Returns True when every transit row of the holder and causal code that is linked to a delivery
  ''' note (ChiaveDDT &lt;&gt; 0) carries the same payment method in that note's header. Rows
  ''' without a delivery note are ignored, so a holder with no such rows also yields True. For
  ''' example, headers "A", "A", "B" return False when the third row is reached.
  ''' </summary>
  Public Function ControllaModPagamentoRigheInTransito(ByRef DBData As OdbcConnection, ByVal CodiceIntestatario As String, ByVal Causale As String)

    Try

      Dim ModPagamento As String = Nothing
      Dim FunzioniDDTv As New FunzioniDDTVendita(Login)

      For Each oRigaInTransito As RigaFatturaInTransito In RecuperaRigheFattureVenditaInTransito(DBData, CodiceIntestatario, Causale, False, FunzioniCommenti.ModalitaRestituzioneNota.Html, "")

        If oRigaInTransito.ChiaveDDT <> 0 Then

          Dim oTestataDDTVendita As FunzioniDDTVendita.TestataDDTVendita = FunzioniDDTv.RecuperaTestataDDTVendita(DBData, oRigaInTransito.ChiaveDDT)

          ' A missing delivery-note header is treated as an error, so the whole check returns
          ' False rather than skipping the row.
          If oTestataDDTVendita.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataOrdineVendita")

          ' The first linked header sets the reference method. A Nothing value becomes "", and VB
          ' string comparison treats Nothing and "" as equal, so a later header without a method
          ' matches it.
          If ModPagamento Is Nothing Then ModPagamento = If(oTestataDDTVendita.ModalitaPagamento, "")

          If ModPagamento <> oTestataDDTVendita.ModalitaPagamento Then

            Return False

          End If

        End If


      Next

      Return True

    Catch ex As Exception

      Utility.LogRecord(ex, Login.Utente)

      Return False

    End Try

  End Function

#End Region

#Region "Dati"
  ''' <summary>
  ''' Opens a connection and a transaction, recomputes the package count, and commits only if the
  ''' inner overload succeeds. Any failure rolls back and returns False.
  ''' </summary>
  Public Function AggiornaColliRigaFatturaInTransito(ByVal ChiaveRigaInTransito As Integer) As Boolean

    Dim DBData As OdbcConnection
    Dim DBDataTran As OdbcTransaction = Nothing

    Try

      DBData = New OdbcConnection

      DBData.ConnectionString = Login.DBAziendaString
      DBData.Open()

      DBDataTran = DBData.BeginTransaction

      If Not AggiornaColliRigaFatturaInTransito(DBData, DBDataTran, ChiaveRigaInTransito) Then Throw New Exception("er_AggiornaColliRigaFatturaInTransito")

      DBDataTran.Commit()
      DBData.Close()

      Return True

    Catch ex As Exception
      ' The transaction exists only if the connection opened, so the rollback is guarded.
      If DBDataTran IsNot Nothing Then DBDataTran.Rollback()

      Utility.LogRecord(ex, Login.Utente)

      Return False

    Finally

      If DBData.State <> ConnectionState.Closed Then DBData.Close()

    End Try

  End Function
  ''' <summary>
  ''' Recomputes the COLLI column of one transit row from its packaging lines, inside the caller's
  ''' transaction.
  ''' </summary>
  Public Function AggiornaColliRigaFatturaInTransito(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal ChiaveRigaInTransito As Integer) As Boolean

    Dim Colli As Integer

    Try

      ' Starting from zero means a row with no packaging lines gets a package count of 0.
      Colli = 0

      For Each oImballoRigaNC As ImballoRigaFatturaInTransito In RecuperaImballiRigaFatturaInTransito(DBData, DBDataTran, ChiaveRigaInTransito)

        ' Only packaging lines without a component code are counted; blank or Nothing codes both
        ' count as empty. For example, lines of 2 and 5 with no code plus a line of 4 with code
        ' "X" give Colli = 7.
        If If(oImballoRigaNC.CodiceComponente Is Nothing, "", oImballoRigaNC.CodiceComponente).Trim = "" Then Colli += oImballoRigaNC.QuantitaImballi

      Next

      Dim wFlagColli As New Specialized.StringCollection

      ' The condition list restricts SetFlag to the single row with this key.
      wFlagColli.Add("CHIAVE=" & ChiaveRigaInTransito)

      ' SetFlag writes the count into COLLI, and any affected-row count other than 1 is treated as
      ' a failure.
      If Utility.SetFlag(DBData, DBDataTran, "dt_fatven_tran", Colli, "COLLI", wFlagColli) <> 1 Then Throw New Exception("er_COLLI")

      Return True

    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)

      Return False

    End Try

  End Function

#End Region

End Class
End Namespace
