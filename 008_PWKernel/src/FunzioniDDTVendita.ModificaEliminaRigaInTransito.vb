' Deletes and edits rows of in-transit sales delivery notes (table dt_ddtven_tran) together with
' their dependent notes, quality-control pickings and packaging rows, and computes a row's
' discounted price. Most operations come in pairs. A public wrapper opens a connection on
' Login.DBAziendaString, begins a transaction, calls the overload that takes connection and
' transaction, and then commits on success or rolls back on any exception. The inner overloads log
' their own errors and report failure as False instead of throwing, so they can be chained inside
' a caller's transaction. Every failure is logged through Utility.LogRecord with the current user.
Imports System.Data.Odbc
Imports TelnoVan

Partial Public Class FunzioniDDTVendita

#Region " DDT IN TRANSITO "
#Region "Delete"
  ''' <summary>
  ''' Deletes one in-transit row by key as a single unit of work: either the row and all its
  ''' dependents are removed, or the rollback leaves everything as it was. Returns False, after
  ''' logging, on any failure.
  ''' </summary>
  Public Function EliminaRigaDDTVenditaInTransito(ByVal Chiave As Integer) As Boolean
    Dim DBdata As New OdbcConnection
    Dim DBdataTRAN As OdbcTransaction = Nothing
    Dim dbDataRead As New OdbcConnection
    Try
      DBdata.ConnectionString = Login.DBAziendaString
      DBdata.Open()
      ' Only DBdata carries the transaction; dbDataRead is a separate connection with no
      ' transaction, opened only to be handed down to the picking deletion.
      DBdataTRAN = DBdata.BeginTransaction

      dbDataRead.ConnectionString = Login.DBAziendaString
      dbDataRead.Open()

      ' The inner overload signals failure by returning False rather than throwing, so the False
      ' is turned into an exception here to reach the rollback in the Catch.
      If EliminaRigaDDTVenditaInTransito(dbDataRead, DBdata, DBdataTRAN, Chiave) = False Then Throw New Exception("er_EliminaRigaDDTVenditaInTransito")

      DBdataTRAN.Commit()
      DBdata.Close()

      dbDataRead.Close()

      Return True
    Catch ex As Exception
      ' DBdataTRAN is still Nothing when opening the connection or beginning the transaction
      ' failed, and then there is nothing to roll back.
      If Not DBdataTRAN Is Nothing Then
        DBdataTRAN.Rollback()
      End If
      Utility.LogRecord(ex, Login.Utente)

      Return False
    Finally
      ' State 0 is ConnectionState.Closed; this closes any connection an exception left open and
      ' skips those already closed on the success path.
      If DBdata.State <> 0 Then
        DBdata.Close()
      End If
      If dbDataRead.State <> 0 Then
        dbDataRead.Close()
      End If
    End Try
  End Function
  ''' <summary>
  ''' Loads the row by key inside the caller's transaction, with its notes, then delegates to the
  ''' overload taking the loaded row. It neither commits nor rolls back; the caller owns the
  ''' transaction.
  ''' </summary>
  Public Function EliminaRigaDDTVenditaInTransito(ByRef dbDataRead As OdbcConnection, ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer) As Boolean
    Try
      Dim RigaOrigine As RigaDDTInTransito
      RigaOrigine = RecuperaRigaDDTVendita_InTransito(DBdata, DBdataTran, Chiave, True, FunzioniCommenti.ModalitaRestituzioneNota.Html)
      ' A Chiave of zero or less on the returned row is taken as not found, for example a key that
      ' was already deleted.
      If RigaOrigine.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaDDTVendita")

      If EliminaRigaDDTVenditaInTransito(dbDataRead, DBdata, DBdataTran, RigaOrigine) = False Then Throw New Exception("er_EliminaRigaDDTVenditaInTransito")

      Return True
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)

      Return False
    End Try
  End Function
  ''' <summary>
  ''' Removes a loaded row and what hangs off it, in this order: its notes, the row itself, its
  ''' quality-control pickings, its packaging rows. The later lookups use only the key and warehouse
  ''' held in RigaOrigine, so they still work after the row's record is gone. The first failing step
  ''' aborts the rest and returns False; the steps already done are undone only by the caller's
  ''' rollback.
  ''' </summary>
  Public Function EliminaRigaDDTVenditaInTransito(ByRef dbDataRead As OdbcConnection, ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal RigaOrigine As RigaDDTInTransito) As Boolean
    Try
      ' ListaNote is Nothing when no notes were loaded, and the loop is then skipped. The failing
      ' note's key is appended to the error text.
      If Not RigaOrigine.ListaNote Is Nothing Then
        For Each Nota As FunzioniCommenti.Nota In RigaOrigine.ListaNote
          If EliminaNotaRigaDDTInTransito(DBdata, DBdataTran, Nota.Chiave) = False Then Throw New Exception("er_EliminaNotaRigaDDTInTransito_" & Nota.Chiave)
        Next
      End If


      Dim where As New Collections.Specialized.StringCollection
      where.Add("CHIAVE=" & RigaOrigine.Chiave)
      ' Exactly one record must be deleted: 0 means the key no longer exists, more than 1 means it
      ' matched several records, and both abort.
      If Utility.DeleteRecord(DBdata, DBdataTran, "dt_ddtven_tran", where, True) <> 1 Then Throw New Exception("er_EliminaRigaDDTVenditaInTransito")

      ''ELIMINAZIONE PRELIEVI
      Dim F As New FunzioniControlloQualita(Login)
      ' Pickings are found by destination type RigaDDTVenditaInTransito plus the row key and
      ' warehouse; EliminaPrelievo is the only step here that also receives the untransacted
      ' dbDataRead connection.
      Dim Prelievi As ArrayList = F.RecuperaPrelievi(DBdata, DBdataTran, FunzioniControlloQualita.TipoDestinazionePrelievo.RigaDDTVenditaInTransito, RigaOrigine.Chiave, RigaOrigine.Magazzino, 0)
      For Each PrelievoBackup As FunzioniControlloQualita.Prelievo In Prelievi
        If F.EliminaPrelievo(dbDataRead, DBdata, DBdataTran, PrelievoBackup.Chiave, True) = False Then Throw New Exception("er_EliminaPrelievo")
      Next

      Dim Imballi As ArrayList
      ' Packaging rows are read in the same transaction; an empty list simply skips the loop.
      Imballi = RecuperaImballiRigaDDTInTransito(DBdata, DBdataTran, RigaOrigine.Chiave)
      For Each RigaImballo As ImballoRigaDDTInTransito In Imballi
        If EliminaImballoRigaDDTInTransito(DBdata, DBdataTran, RigaImballo.Chiave, False) = False Then Throw New Exception("er_EliminaImballoRigaDDTInTransito")
      Next

      Return True
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)

      Return False
    End Try
  End Function

#Region " Intestatario, Causale, Magazzino "
  ''' <summary>
  ''' Deletes, in one transaction, every in-transit row matching the given Intestatario, Causale,
  ''' Magazzino and Valuta. Either all matching rows go or, on the first failure, none do.
  ''' </summary>
  Public Function EliminaRigheDDTVenditaInTransito(ByVal Intestatario As String, ByVal Causale As String, ByVal Magazzino As String, ByVal Valuta As String) As Boolean
    Dim DBdata As New OdbcConnection
    Dim DBdataTRAN As OdbcTransaction = Nothing
    Dim dbDataRead As New OdbcConnection
    Try
      DBdata.ConnectionString = Login.DBAziendaString
      DBdata.Open()
      ' The transaction is started before the second connection is opened, so a failure opening
      ' dbDataRead still reaches the rollback.
      DBdataTRAN = DBdata.BeginTransaction

      dbDataRead.ConnectionString = Login.DBAziendaString
      dbDataRead.Open()

      If EliminaRigheDDTVenditaInTransito(dbDataRead, DBdata, DBdataTRAN, Intestatario, Causale, Magazzino, Valuta) = False Then Throw New Exception("er_EliminaRigheDDTVenditaInTransito")

      DBdataTRAN.Commit()
      DBdata.Close()

      dbDataRead.Close()

      Return True
    Catch ex As Exception
      If Not DBdataTRAN Is Nothing Then
        DBdataTRAN.Rollback()
      End If
      Utility.LogRecord(ex, Login.Utente)

      Return False
    Finally
      If DBdata.State <> 0 Then
        DBdata.Close()
      End If
      If dbDataRead.State <> 0 Then
        dbDataRead.Close()
      End If
    End Try
  End Function
  ''' <summary>
  ''' Loads the matching rows in the caller's transaction and deletes them one by one through the
  ''' row-based overload, so each gets the same notes, pickings and packaging cleanup. No match
  ''' gives an empty list and a result of True. The first failing row stops the loop and returns
  ''' False without undoing earlier rows; the caller's rollback does that.
  ''' </summary>
  Public Function EliminaRigheDDTVenditaInTransito(ByRef dbDataRead As OdbcConnection, ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Intestatario As String, ByVal Causale As String, ByVal Magazzino As String, ByVal Valuta As String) As Boolean
    Try
      Dim ListaDDT As ArrayList
      ListaDDT = RecuperaRigheDDTVenditaInTransito(DBdata, DBdataTran, Intestatario, Causale, Magazzino, Valuta, True, FunzioniCommenti.ModalitaRestituzioneNota.TextBox, "")
      For Each RigaOrigine As RigaDDTInTransito In ListaDDT
        If EliminaRigaDDTVenditaInTransito(dbDataRead, DBdata, DBdataTran, RigaOrigine) = False Then Throw New Exception("er_EliminaRigaDDTVenditaInTransito")
      Next

      Return True
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)

      Return False
    End Try
  End Function
#End Region

#End Region

#Region "Modify"
  ''' <summary>
  ''' Public entry for editing an in-transit row: wraps the transactional overload in its own
  ''' connection and transaction, committing only if the whole edit, packaging recalculation
  ''' included, succeeds.
  ''' </summary>
  Public Function ModificaRigaDDTVenditaInTransito(ByVal ChiaveRiga As Integer, ByVal CodiceProdotto As String, ByVal Magazzino As String, ByVal UM As String, ByVal Quantita As Decimal, _
                                                    ByVal Prezzo As Decimal, _
                                                    ByVal Sconto1 As Decimal, ByVal Sconto2 As Decimal, ByVal Sconto3 As Decimal, ByVal Sconto4 As Decimal, ByVal Sconto5 As Decimal, _
                                                    ByVal Sconto6 As Decimal, ByVal Sconto7 As Decimal, ByVal Sconto8 As Decimal, ByVal Sconto9 As Decimal, ByVal ScontoNC As Decimal, _
                                                    ByVal CodiceIva As String, _
                                                    ByVal DataConsegna As Integer, _
                                                    ByVal Capozona As String, ByVal ProvvigioneCapozona As Decimal, ByVal Agente As String, ByVal ProvvigioneAgente As Decimal, ByVal Negozio As String, ByVal ProvvigioneNegozio As Decimal, _
                                                    ByVal RiferimentiCliente As String, ByVal DataRiferimentiCliente As Integer, ByVal Omaggio As Boolean, ByVal DescProdotto As String, ByVal Promozione As Integer, ByVal UMVendita As String, ByVal QuantitaVendita As Decimal, ByVal PrezzoVendita As Decimal, ByVal Commessa As Boolean) As Boolean

    Dim DBdata As New OdbcConnection
    Dim DBdataTran As OdbcTransaction = Nothing
    Try
      DBdata.ConnectionString = Login.DBAziendaString
      DBdata.Open()
      DBdataTran = DBdata.BeginTransaction

      ' Commessa arrives as a Boolean and is passed on as text: CType turns True into "True" and
      ' False into "False", which is what the COMMESSA column receives.
      If ModificaRigaDDTVenditaInTransito(DBdata, DBdataTran, ChiaveRiga, CodiceProdotto, Magazzino, UM, Quantita, _
                                          Prezzo, _
                                          Sconto1, Sconto2, Sconto3, Sconto4, Sconto5, Sconto6, Sconto7, Sconto8, Sconto9, ScontoNC, _
                                          CodiceIva, _
                                          DataConsegna, _
                                          Capozona, ProvvigioneCapozona, Agente, ProvvigioneAgente, Negozio, ProvvigioneNegozio, _
                                          RiferimentiCliente, DataRiferimentiCliente, Omaggio, DescProdotto, Promozione, UMVendita, QuantitaVendita, PrezzoVendita, CType(Commessa, String)) = False Then Throw New Exception("er_ModificaRigaFatturaVendita")

      DBdataTran.Commit()
      DBdata.Close()

      Return True
    Catch ex As Exception
      If Not DBdataTran Is Nothing Then
        DBdataTran.Rollback()
      End If
      Utility.LogRecord(ex, Login.Utente)

      Return False
    Finally
      If DBdata.State <> 0 Then
        DBdata.Close()
      End If
    End Try
  End Function
  ''' <summary>
  ''' Reloads the stored row to get its type, old quantity and old weight, derives the new weight,
  ''' writes all fields through ModificaRigaDDTVenditaInTransito_Dati and, if the quantity changed,
  ''' drops and recalculates the row's packaging. Runs inside the caller's transaction; commit and
  ''' rollback are left to the caller.
  ''' </summary>
  Public Function ModificaRigaDDTVenditaInTransito(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRiga As Integer, ByVal CodiceProdotto As String, ByVal Magazzino As String, ByVal UM As String, ByVal Quantita As Decimal, _
                                                   ByVal Prezzo As Decimal, _
                                                   ByVal Sconto1 As Decimal, ByVal Sconto2 As Decimal, ByVal Sconto3 As Decimal, ByVal Sconto4 As Decimal, ByVal Sconto5 As Decimal, _
                                                  ByVal Sconto6 As Decimal, ByVal Sconto7 As Decimal, ByVal Sconto8 As Decimal, ByVal Sconto9 As Decimal, ByVal ScontoNC As Decimal, _
                                                   ByVal CodiceIva As String, _
                                                   ByVal DataConsegna As Integer, _
                                                   ByVal Capozona As String, ByVal ProvvigioneCapozona As Decimal, ByVal Agente As String, ByVal ProvvigioneAgente As Decimal, ByVal Negozio As String, ByVal ProvvigioneNegozio As Decimal, _
                                                   ByVal RiferimentiCliente As String, ByVal DataRiferimentiCliente As Integer, ByVal Omaggio As Boolean, ByVal DescProdotto As String, ByVal Promozione As Integer, ByVal UMVendita As String, ByVal QuantitaVendita As Decimal, ByVal PrezzoVendita As Decimal, ByVal Commessa As String) As Boolean

    ' DBdata2 is a second connection outside the transaction, used only for the unit-of-measure
    ' lookup and weight conversion, and closed in Finally whatever happens.
    Dim DBdata2 As New OdbcConnection
    Try
      DBdata2.ConnectionString = Login.DBAziendaString
      DBdata2.Open()

      Dim RigaOrigine As RigaDDTInTransito
      ' The row is read before the update, so RigaOrigine holds the old values; the weight ratio
      ' and the quantity comparison below depend on that.
      RigaOrigine = RecuperaRigaDDTVendita_InTransito(DBdata, DBdataTran, ChiaveRiga, True, FunzioniCommenti.ModalitaRestituzioneNota.Html)
      If RigaOrigine.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaDDTVendita")

      Dim Elementi As New FunzioniElementi(Login)

      Dim Peso As Decimal = 0
      ' If UMVendita is a code found in an_unitmisurapeso, the weight comes from converting
      ' QuantitaVendita in that unit; the & "" turns a Nothing result into an empty string before
      ' the comparison.
      If Utility.GetCodeValue(DBdata2, "an_unitmisurapeso", UMVendita, "CODICE", "CODICE", True).ToString & "" <> "" Then
        Dim PesoDaCalcolare As Decimal
        PesoDaCalcolare = Utility.ConversionePesoProdotti(DBdata2, UMVendita, QuantitaVendita)
        ' ConversionePesoProdotti returns -1 on failure, which aborts the whole edit.
        If PesoDaCalcolare = -1 Then Throw New Exception("er_ ConversionePesoProdotti")
        Peso = PesoDaCalcolare
      Else
        ' Otherwise the old weight per unit is scaled to the new quantity: stored Peso 10 for
        ' Quantita 4 and a new Quantita of 6 gives 10 / 4 * 6 = 15. When the stored weight or
        ' quantity is zero, Peso stays 0.
        If RigaOrigine.Peso > 0 AndAlso RigaOrigine.Quantita > 0 Then
          Peso = RigaOrigine.Peso / RigaOrigine.Quantita * Quantita
        End If
      End If
      ' TipoRiga is taken from the stored row, not from the caller, so an edit cannot change the
      ' row's type.
      If ModificaRigaDDTVenditaInTransito_Dati(DBdata, DBdataTran, ChiaveRiga, RigaOrigine.TipoRiga, CodiceProdotto, Magazzino, UM, Quantita, _
                                               Prezzo, _
                                               Sconto1, Sconto2, Sconto3, Sconto4, Sconto5, Sconto6, Sconto7, Sconto8, Sconto9, ScontoNC, _
                                               CodiceIva, _
                                               DataConsegna, Peso, _
                                               Capozona, ProvvigioneCapozona, Agente, ProvvigioneAgente, Negozio, ProvvigioneNegozio, _
                                               RiferimentiCliente, DataRiferimentiCliente, Omaggio, DescProdotto, Promozione, UMVendita, QuantitaVendita, PrezzoVendita, Commessa) = False Then Throw New Exception("er_ModificaRigaDDTVenditaInTransito_Dati")



      ' Packaging is rebuilt only when the quantity differs from the stored one: every packaging
      ' row is deleted, then RicalcolaGruppoImballiRigaDDTInTransito recomputes them for this row.
      ' An edit touching only price or discounts leaves packaging untouched.
      If RigaOrigine.Quantita <> Quantita Then
        Dim Imballi As ArrayList
        Imballi = RecuperaImballiRigaDDTInTransito(DBdata, DBdataTran, RigaOrigine.Chiave)
        For Each RigaImballo In Imballi
          If EliminaImballoRigaDDTInTransito(DBdata, DBdataTran, RigaImballo.chiave, False) = False Then Throw New Exception("er_EliminaImballoRigaDDTInTransito")
        Next
        If RicalcolaGruppoImballiRigaDDTInTransito(DBdata, DBdataTran, ChiaveRiga) = False Then Throw New Exception("er_RicalcolaGruppoImballiRigaDDTInTransito")
      End If

      DBdata2.Close()

      Return True
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)

      Return False
    Finally
      If DBdata2.State <> 0 Then
        DBdata2.Close()
      End If
    End Try
  End Function
  ''' <summary>
  ''' Writes every editable column of one in-transit row with a single UPDATE by key, stamping it
  ''' with the current time, user and application. Returns False, after logging, unless exactly one
  ''' record was changed.
  ''' </summary>
  Private Function ModificaRigaDDTVenditaInTransito_Dati(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRiga As Integer, ByVal TipoRiga As TelnoVan.TelnoVan.TipoRigaCicloAttivo, ByVal CodiceProdotto As String, ByVal Magazzino As String, ByVal UM As String, ByVal Quantita As Decimal, _
                                                         ByVal Prezzo As Decimal, _
                                                  ByVal Sconto1 As Decimal, ByVal Sconto2 As Decimal, ByVal Sconto3 As Decimal, ByVal Sconto4 As Decimal, ByVal Sconto5 As Decimal, _
                                                  ByVal Sconto6 As Decimal, ByVal Sconto7 As Decimal, ByVal Sconto8 As Decimal, ByVal Sconto9 As Decimal, ByVal ScontoNC As Decimal, _
                                                   ByVal CodiceIva As String, _
                                                   ByVal DataConsegna As Integer, ByVal Peso As Decimal, _
                                                   ByVal Capozona As String, ByVal ProvvigioneCapozona As Decimal, ByVal Agente As String, ByVal ProvvigioneAgente As Decimal, ByVal Negozio As String, ByVal ProvvigioneNegozio As Decimal, _
                                                   ByVal RiferimentiCliente As String, ByVal DataRiferimentiCliente As Integer, ByVal Omaggio As Boolean, ByVal DescProdotto As String, ByVal Promozione As Integer, _
                                                    ByVal UMVendita As String, ByVal QuantitaVendita As Decimal, ByVal PrezzoVendita As Decimal, ByVal Commessa As String) As Boolean
    Try
      ' Accessory and transport rows always store a quantity of 1, whatever was passed; a
      ' transport line edited with Quantita 3 is saved with 1.
      If TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Accessorio OrElse TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Trasporto Then
        Quantita = 1
      End If

      Dim sqlSTRING As String
      ' Numbers are written into the SQL text and most text values go through positional ?
      ' parameters. Each number is rounded to 6 decimals and a comma is replaced by a dot, so a
      ' value the current culture prints as 12,5 becomes the literal 12.5.
      sqlSTRING = "UPDATE dt_ddtven_tran"
      sqlSTRING &= " SET PWDATA=CURRENT_TIMESTAMP,"
      sqlSTRING &= " PWUTENTE=?,"
      sqlSTRING &= " PWPROGRAMMA=?,"
      sqlSTRING &= " MAGAZZINO=?,"
      sqlSTRING &= " UM=?,"
      sqlSTRING &= " QUANTITA=" & Math.Round(Quantita, 6).ToString.Replace(",", ".") & ","
      sqlSTRING &= " CODICEARTICOLO=?,"
      sqlSTRING &= " DESCRIZIONEARTICOLO=?,"
      sqlSTRING &= " PREZZO=" & Math.Round(Prezzo, 6).ToString.Replace(",", ".") & ","
      sqlSTRING &= " SCONTO1=" & Math.Round(Sconto1, 6).ToString.Replace(",", ".") & ","
      sqlSTRING &= " SCONTO2=" & Math.Round(Sconto2, 6).ToString.Replace(",", ".") & ","
      sqlSTRING &= " SCONTO3=" & Math.Round(Sconto3, 6).ToString.Replace(",", ".") & ","
      sqlSTRING &= " SCONTO4=" & Math.Round(Sconto4, 6).ToString.Replace(",", ".") & ","
      sqlSTRING &= " SCONTO5=" & Math.Round(Sconto5, 6).ToString.Replace(",", ".") & ","
      sqlSTRING &= " SCONTO6=" & Math.Round(Sconto6, 6).ToString.Replace(",", ".") & ","
      sqlSTRING &= " SCONTO7=" & Math.Round(Sconto7, 6).ToString.Replace(",", ".") & ","
      sqlSTRING &= " SCONTO8=" & Math.Round(Sconto8, 6).ToString.Replace(",", ".") & ","
      sqlSTRING &= " SCONTO9=" & Math.Round(Sconto9, 6).ToString.Replace(",", ".") & ","
      sqlSTRING &= " SCONTONC=" & Math.Round(ScontoNC, 6).ToString.Replace(",", ".") & ","
      sqlSTRING &= " CODICEIVA=?,"
      sqlSTRING &= " DATACONSEGNARICHIESTA='" & DataConsegna & "',"
      sqlSTRING &= " PESO=" & Math.Round(Peso, 6).ToString.Replace(",", ".") & ","
      sqlSTRING &= " CAPOZONA=?,"
      sqlSTRING &= " PROVVIGIONECAPOZONA=" & Math.Round(ProvvigioneCapozona, 6).ToString.Replace(",", ".") & ","
      sqlSTRING &= " AGENTE=?,"
      sqlSTRING &= " PROVVIGIONEAGENTE=" & Math.Round(ProvvigioneAgente, 6).ToString.Replace(",", ".") & ","
      sqlSTRING &= " NEGOZIO=?,"
      sqlSTRING &= " PROVVIGIONENEGOZIO=" & Math.Round(ProvvigioneNegozio, 6).ToString.Replace(",", ".") & ","
      ' RiferimentiCliente is the text value written directly into the SQL text instead of as a
      ' parameter; it passes through Utility.ValidateString in NoSQLi mode first.
      sqlSTRING &= " RIFERIMENTICLIENTE='" & Utility.ValidateString(RiferimentiCliente & "", TelnoVan.TelnoVan.MatchType.NoSQLi) & "',"
      sqlSTRING &= " DATARIFERIMENTICLIENTE=" & DataRiferimentiCliente & ","
      sqlSTRING &= " OMAGGIO=" & CInt(Utility.Convert_BooleanToInt(Omaggio)) & ","
      sqlSTRING &= " PROMOZIONE=" & CInt(Promozione) & ","
      sqlSTRING &= " UMVEN=?,"
      sqlSTRING &= " QTAVEN=" & Math.Round(QuantitaVendita, 6).ToString.Replace(",", ".") & ","
      sqlSTRING &= " COMMESSA=?,"
      sqlSTRING &= " PRZVEN=" & Math.Round(PrezzoVendita, 6).ToString.Replace(",", ".")

      sqlSTRING &= " WHERE CHIAVE=" & ChiaveRiga

      ' ODBC binds ? placeholders by position, not by name: the AddWithValue calls below must stay
      ' in the same order as the ? marks in sqlSTRING (PWUTENTE, PWPROGRAMMA, MAGAZZINO, UM,
      ' CODICEARTICOLO, DESCRIZIONEARTICOLO, CODICEIVA, CAPOZONA, AGENTE, NEGOZIO, UMVEN,
      ' COMMESSA). A new parameterised column needs its parameter added at the matching position.
      Dim myOrder As New OdbcCommand(sqlSTRING, DBdata, DBdataTran)
      ' The & "" turns Nothing into an empty string, so each text parameter gets a string value.
      myOrder.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
      myOrder.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
      myOrder.Parameters.AddWithValue("@MAGAZZINO", Magazzino & "")
      myOrder.Parameters.AddWithValue("@UM", UM & "")
      myOrder.Parameters.AddWithValue("@CODICEARTICOLO", Utility.ValidateString(CodiceProdotto & "", TelnoVan.TelnoVan.MatchType.NoCheck))
      myOrder.Parameters.AddWithValue("@DESCRIZIONEARTICOLO", Utility.ValidateString(DescProdotto & "", TelnoVan.TelnoVan.MatchType.NoCheck))
      myOrder.Parameters.AddWithValue("@CODICEIVA", CodiceIva & "")
      myOrder.Parameters.AddWithValue("@CAPOZONA", Utility.ValidateString(Capozona & "", TelnoVan.TelnoVan.MatchType.NoCheck))
      myOrder.Parameters.AddWithValue("@AGENTE", Utility.ValidateString(Agente & "", TelnoVan.TelnoVan.MatchType.NoCheck))
      myOrder.Parameters.AddWithValue("@NEGOZIO", Utility.ValidateString(Negozio & "", TelnoVan.TelnoVan.MatchType.NoCheck))
      myOrder.Parameters.AddWithValue("@UMVEN", Utility.ValidateString(UMVendita & "", TelnoVan.TelnoVan.MatchType.NoCheck))
      myOrder.Parameters.AddWithValue("@COMMESSA", Utility.ValidateString(Commessa & "", TelnoVan.TelnoVan.MatchType.NoCheck))

      ' Zero affected records means the key was not found, which is treated as a failure like any
      ' other.
      If myOrder.ExecuteNonQuery <> 1 Then Throw New Exception("er_ModificaRigaDDTVenditaInTransito_Dati")


      Return True
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)

      Return False
    End Try
  End Function

  ''' <summary>
  ''' Opens its own connection, without a transaction, and returns the discounted price of the row
  ''' with the given key. On an error it logs and falls through the Finally, so the caller gets 0,
  ''' the default Decimal value.
  ''' </summary>
  Public Function CalcolaPrezzoScontatoRigaDDTInTransito(ByVal ChiaveRigaDDTInTransito As Integer) As Decimal
    Dim DBdata As New OdbcConnection
    Try
      DBdata.ConnectionString = Login.DBAziendaString
      DBdata.Open()

      Dim Output As Decimal
      Output = CalcolaPrezzoScontatoRigaDDTInTransito(DBdata, Nothing, ChiaveRigaDDTInTransito)

      DBdata.Close()

      Return Output
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
    Finally
      If DBdata.State <> 0 Then
        DBdata.Close()
      End If
    End Try
  End Function
  ''' <summary>
  ''' Reads the row without a transaction and, unlike the overload taking a transaction, does not
  ''' check Chiave; whatever row RecuperaRigaDDTVendita_InTransito returns is priced.
  ''' </summary>
  Public Function CalcolaPrezzoScontatoRigaDDTInTransito(ByRef DBdata As OdbcConnection, ByVal ChiaveRigaDDTInTransito As Integer) As Decimal
    Try
      Dim Riga As RigaDDTInTransito
      Riga = RecuperaRigaDDTVendita_InTransito(DBdata, Nothing, ChiaveRigaDDTInTransito, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
      Return CalcolaPrezzoScontatoRigaDDTInTransito(Riga)
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
    End Try

    ' Return Nothing in a Decimal function yields 0.
    Return Nothing
  End Function
  ''' <summary>
  ''' Same calculation within the caller's transaction; a row not found (Chiave &lt;= 0) is logged
  ''' and gives 0.
  ''' </summary>
  Public Function CalcolaPrezzoScontatoRigaDDTInTransito(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRigaDDTInTransito As Integer) As Decimal
    Try
      Dim Riga As RigaDDTInTransito
      Riga = RecuperaRigaDDTVendita_InTransito(DBdata, DBdataTran, ChiaveRigaDDTInTransito, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
      If Riga.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaDDTVendita_InTransito")

      Return CalcolaPrezzoScontatoRigaDDTInTransito(Riga)
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
    End Try

    Return Nothing
  End Function
  ''' <summary>
  ''' Applies Sconto1 to Sconto9 in cascade, each as a percentage of the price left after the
  ''' previous ones, not of the list price. Example: Prezzo 100, Sconto1 10, Sconto2 5 gives 100 -
  ''' 10 = 90, then 90 - 4.5 = 85.5. A gift row (Omaggio True) returns 0; zero discounts are
  ''' skipped.
  ''' </summary>
  Public Function CalcolaPrezzoScontatoRigaDDTInTransito(ByVal RigaDDTInTransito As FunzioniDDTVendita.RigaDDTInTransito) As Decimal
    Try
      Dim PrezzoScontato As Decimal
      PrezzoScontato = 0

      If RigaDDTInTransito.Omaggio = False Then
        PrezzoScontato = RigaDDTInTransito.Prezzo

        ' With a zero price every step would still give 0, so the discounts are not evaluated.
        If PrezzoScontato <> 0 Then
          ' Sconto 1
          If RigaDDTInTransito.Sconto1 <> 0 Then
            PrezzoScontato = PrezzoScontato - (PrezzoScontato * RigaDDTInTransito.Sconto1 / 100)
          End If
          ' Sconto 2
          If RigaDDTInTransito.Sconto2 <> 0 Then
            PrezzoScontato = PrezzoScontato - (PrezzoScontato * RigaDDTInTransito.Sconto2 / 100)
          End If
          ' Sconto 3
          If RigaDDTInTransito.Sconto3 <> 0 Then
            PrezzoScontato = PrezzoScontato - (PrezzoScontato * RigaDDTInTransito.Sconto3 / 100)
          End If
          ' Sconto 4
          If RigaDDTInTransito.Sconto4 <> 0 Then
            PrezzoScontato = PrezzoScontato - (PrezzoScontato * RigaDDTInTransito.Sconto4 / 100)
          End If
          ' Sconto 5
          If RigaDDTInTransito.Sconto5 <> 0 Then
            PrezzoScontato = PrezzoScontato - (PrezzoScontato * RigaDDTInTransito.Sconto5 / 100)
          End If
          ' Sconto 6
          If RigaDDTInTransito.Sconto6 <> 0 Then
            PrezzoScontato = PrezzoScontato - (PrezzoScontato * RigaDDTInTransito.Sconto6 / 100)
          End If
          ' Sconto 7
          If RigaDDTInTransito.Sconto7 <> 0 Then
            PrezzoScontato = PrezzoScontato - (PrezzoScontato * RigaDDTInTransito.Sconto7 / 100)
          End If
          ' Sconto 8
          If RigaDDTInTransito.Sconto8 <> 0 Then
            PrezzoScontato = PrezzoScontato - (PrezzoScontato * RigaDDTInTransito.Sconto8 / 100)
          End If
          ' Sconto 9
          If RigaDDTInTransito.Sconto9 <> 0 Then
            PrezzoScontato = PrezzoScontato - (PrezzoScontato * RigaDDTInTransito.Sconto9 / 100)
          End If
        End If
      End If

      Return PrezzoScontato
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)

      Return Nothing
    End Try
  End Function

  ''' <summary>
  ''' Runs the transactional AggiornaColliRigaDDTVenditaInTransito overload for one row inside its
  ''' own connection and transaction, committing on success and rolling back, logging and returning
  ''' False otherwise.
  ''' </summary>
  Public Function AggiornaColliRigaDDTVenditaInTransito(ByVal ChiaveRigaInTransito As Integer) As Boolean
    Dim DBdata As New OdbcConnection
    Dim DBdataTRAN As OdbcTransaction = Nothing
    Try
      DBdata.ConnectionString = Login.DBAziendaString
      DBdata.Open()
      DBdataTRAN = DBdata.BeginTransaction

      ' As in the other wrappers, a False from the inner overload is turned into an exception so
      ' the Catch rolls back.
      If AggiornaColliRigaDDTVenditaInTransito(DBdata, DBdataTRAN, ChiaveRigaInTransito) = False Then Throw New Exception("er_AggiornaColliRigaDDTVenditaInTransito")

      DBdataTRAN.Commit()
      DBdata.Close()

      Return True
    Catch ex As Exception
      If Not DBdataTRAN Is Nothing Then
        DBdataTRAN.Rollback()
      End If
      Utility.LogRecord(ex, Login.Utente)

      Return False
    Finally
      If DBdata.State <> 0 Then
        DBdata.Close()
      End If
    End Try
  End Function

#End Region
#End Region
End Class
