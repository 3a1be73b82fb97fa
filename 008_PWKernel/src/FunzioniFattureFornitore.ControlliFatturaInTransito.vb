' Validates and converts the in-transit rows of a supplier invoice: it reads notes attached to
' those rows, checks that rows exist, checks that the DDTs behind them are complete and dated no
' later than the invoice, checks order dates, and finally turns the rows into invoice records.
' Most operations come as overload pairs or triples. The outer overload opens a connection from
' Login.DBAziendaString, delegates to the overload that takes an open connection, and closes the
' connection in Finally even after an error. Each check reloads the in-transit rows through
' RecuperaRigheFatturaFornitoreInTransito for the invoice number and supplier. Errors are logged
' with Utility.LogRecord and turned into Nothing, False or -1 rather than rethrown.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan


Partial Public Class FunzioniFattureFornitore


  ''' <summary>
  ''' Returns the notes of one in-transit row from dt_fatfor_tran_note, filtered by the row key, in
  ''' TextBox form and with the RIPORTASUFATTURA column requested too; an error gives Nothing.
  ''' </summary>
  Public Function PrelevaNoteRigaInTransito(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRiga As Integer) As ArrayList

    Try

      '     ritorna le note della riga in transito legate allo stesso articolo

      Dim fObj As New FunzioniCommenti(Login)
      Dim WhereCollection As New Specialized.StringCollection
      ' The key is an Integer, so concatenation yields a filter such as CHIAVERIGA=42 that needs
      ' no quoting.
      WhereCollection.Add("CHIAVERIGA=" & ChiaveRiga)
      Dim SelectCollection As New Specialized.StringCollection
      SelectCollection.Add("RIPORTASUFATTURA")
      Return fObj.PrelevaNote(DBdata, DBdataTran, "dt_fatfor_tran_note", FunzioniCommenti.ModalitaRestituzioneNota.TextBox, WhereCollection, SelectCollection, True, "", "")

    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    End Try

  End Function

  ''' <summary>
  ''' Overload that owns its connection: it opens one on the company database, reads the note with
  ''' no transaction and closes the connection; Html is the default return mode.
  ''' </summary>
  Public Function RecuperaNotaRigaInTransito(ByVal ChiaveNota As Integer, Optional ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html) As FunzioniCommenti.Nota

    Dim DBdata As New OdbcConnection
    Try


      '      ricava le informazioni della nota

      Dim DBdataTran As OdbcTransaction = Nothing
      DBdata.ConnectionString = Login.DBAziendaString
      DBdata.Open()
      ' Delegates to the overload taking a transaction, passing Nothing so the read runs outside
      ' any transaction.
      Dim Ritorno As FunzioniCommenti.Nota = RecuperaNotaRigaInTransito(DBdata, DBdataTran, ChiaveNota, ModalitaRestituzione)
      DBdata.Close()

      Return Ritorno


    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    Finally
      ' Also reached after an exception, so a connection opened before the failure is not left
      ' open.
      If DBdata.State <> ConnectionState.Closed Then
        DBdata.Close()
      End If
    End Try

  End Function

  ''' <summary>
  ''' Overload for callers that already hold an open connection but no transaction.
  ''' </summary>
  Public Function RecuperaNotaRigaInTransito(ByRef DBdata As OdbcConnection, ByVal ChiaveNota As Integer, Optional ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html) As FunzioniCommenti.Nota

    Try

      '      ricava le informazioni della nota

      Dim DBdataTran As OdbcTransaction = Nothing
      Return RecuperaNotaRigaInTransito(DBdata, DBdataTran, ChiaveNota, ModalitaRestituzione)

    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    End Try

  End Function

  ''' <summary>
  ''' Core lookup that the other two overloads end in: it fetches a single note by its own key
  ''' CHIAVE, whereas PrelevaNoteRigaInTransito filters by the row key and returns a list.
  ''' </summary>
  Public Function RecuperaNotaRigaInTransito(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveNota As Integer, Optional ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html) As FunzioniCommenti.Nota

    Try

      Dim fObj As New FunzioniCommenti(Login)
      Dim WhereCollection As New Specialized.StringCollection
      WhereCollection.Add("CHIAVE=" & ChiaveNota)
      Dim SelectCollection As New Specialized.StringCollection
      SelectCollection.Add("RIPORTASUFATTURA")
      Return fObj.PrelevaNota(DBdata, DBdataTran, "dt_fatfor_tran_note", ModalitaRestituzione, WhereCollection, SelectCollection, True, Nothing)

    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    End Try

  End Function

  ''' <summary>
  ''' Opens its own connection and reports whether the invoice has at least one in-transit row; any
  ''' failure, including failing to open the connection, reports False.
  ''' </summary>
  Public Function CotrollaPresenzaRigheInTransito(ByVal NumeroFattura As String, ByVal CodiceFornitore As String) As Boolean

    Dim DBdata As New OdbcConnection
    Try


      '     controlla che ci sia almeno una riga in transito
      '     per la fattura richiesta

      DBdata.ConnectionString = Login.DBAziendaString
      DBdata.Open()
      Dim Ritorno As Boolean = CotrollaPresenzaRigheInTransito(DBdata, NumeroFattura, CodiceFornitore)
      DBdata.Close()

      Return Ritorno


    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return False
    Finally
      If DBdata.State <> ConnectionState.Closed Then
        DBdata.Close()
      End If
    End Try

  End Function

  ''' <summary>
  ''' True only when the in-transit row lookup returns a non-empty list; an empty list or any
  ''' exception, including one raised by the lookup, gives False, so a caller cannot tell a failure
  ''' from an invoice with no rows.
  ''' </summary>
  Public Function CotrollaPresenzaRigheInTransito(ByRef DBdata As OdbcConnection, ByVal NumeroFattura As String, ByVal CodiceFornitore As String) As Boolean

    Try

      '     controlla che ci sia almeno una riga in transito
      '     per la fattura richiesta

      If RecuperaRigheFatturaFornitoreInTransito(DBdata, NumeroFattura, CodiceFornitore, False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox, "", "", "", "").Count > 0 Then

        Return True

      End If

      Return False

    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return False
    End Try

  End Function

  ''' <summary>
  ''' Connection-owning wrapper for the full-DDT check; a failure to connect also returns False,
  ''' which reads as not complete.
  ''' </summary>
  Public Function ControllaEvasioneInteraDDTInFattura(ByVal NumeroFattura As String, ByVal CodiceFornitore As String) As Boolean

    Dim DBdata As New OdbcConnection
    Try


      DBdata.ConnectionString = Login.DBAziendaString
      DBdata.Open()
      Dim Ritorno As Boolean = ControllaEvasioneInteraDDTInFattura(DBdata, NumeroFattura, CodiceFornitore)
      DBdata.Close()

      Return Ritorno


    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return False
    Finally
      If DBdata.State <> ConnectionState.Closed Then
        DBdata.Close()
      End If
    End Try

  End Function

  ''' <summary>
  ''' Checks that every DDT referenced by the invoice's in-transit rows is invoiced in full, meaning
  ''' each row of that DDT appears among the in-transit rows.
  ''' </summary>
  Public Function ControllaEvasioneInteraDDTInFattura(ByRef DBdata As OdbcConnection, ByVal NumeroFattura As String, ByVal CodiceFornitore As String) As Boolean

    Try

      Dim fDDT As New FunzioniDDTFornitore(Login)

      '     controlla che, almeno per le sole righe in transito provenienti da DDT, ci siano tutte le righe del DDT

      Dim RigheDaFatturareDDT As ArrayList = RecuperaRigheFatturaFornitoreInTransito(DBdata, NumeroFattura, CodiceFornitore, False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox, "", "", "", "")

      ' Two lists of distinct values: the DDT keys to inspect and the DDT row keys already brought
      ' into the invoice.
      Dim ListaDDT As New ArrayList
      Dim ListaRigheDDT As New ArrayList

      For Each RigaIntransito As FunzioniFattureFornitore.RigaFatturaInTransito In RigheDaFatturareDDT
        If Not ListaDDT.Contains(RigaIntransito.ChiaveDDT) Then
          ListaDDT.Add(RigaIntransito.ChiaveDDT)
        End If
        If Not ListaRigheDDT.Contains(RigaIntransito.ChiaveRigaDDT) Then
          ListaRigheDDT.Add(RigaIntransito.ChiaveRigaDDT)
        End If
      Next

      ' For each referenced DDT it reloads all of that DDT's rows and fails on the first one not
      ' in transit. Example: the in-transit rows point to DDT 7 rows 11 and 12, but DDT 7 has rows
      ' 11, 12 and 13, so row 13 is missing and the result is False.
      For Each ChiaveDDT As Integer In ListaDDT

        Dim RigheDDT As ArrayList = fDDT.RecuperaRigheDDTFornitore(DBdata, ChiaveDDT, False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox, True, "", "", "", "")

        For Each RigaDDT As FunzioniDDTFornitore.RigaDDT In RigheDDT

          If Not ListaRigheDDT.Contains(RigaDDT.Chiave) Then
            Return False
          End If

        Next

      Next

      ' Also reached when there are no in-transit rows, because the loops then do nothing and the
      ' invoice counts as complete.
      Return True


    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return False
    End Try

  End Function

  ''' <summary>
  ''' Wrapper that opens a connection for the DDT date check; a connection failure is reported as
  ''' False.
  ''' </summary>
  Public Function ControllaDataDDTFatturaInTransito(ByVal NumeroFattura As String, ByVal CodiceFornitore As String, ByVal DataFattura As Integer) As Boolean

    Dim DBdata As New OdbcConnection
    Try


      '     controlla che le date dei ddt siano sempre antecedenti alla data fattura

      DBdata.ConnectionString = Login.DBAziendaString
      DBdata.Open()
      Dim Ritorno As Boolean = ControllaDataDDTFatturaInTransito(DBdata, NumeroFattura, CodiceFornitore, DataFattura)
      DBdata.Close()

      Return Ritorno


    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return False
    Finally
      If DBdata.State <> ConnectionState.Closed Then
        DBdata.Close()
      End If
    End Try

  End Function

  ''' <summary>
  ''' Returns False as soon as one referenced DDT has a date greater than DataFattura; dates are
  ''' compared as plain integers, so equal dates pass.
  ''' </summary>
  Public Function ControllaDataDDTFatturaInTransito(ByRef DBdata As OdbcConnection, ByVal NumeroFattura As String, ByVal CodiceFornitore As String, ByVal DataFattura As Integer) As Boolean

    Try

      Dim fDDT As New FunzioniDDTFornitore(Login)

      Dim RigheDaFatturareDDT As ArrayList = RecuperaRigheFatturaFornitoreInTransito(DBdata, NumeroFattura, CodiceFornitore, False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox, "", "", "", "")

      Dim ListaDDT As New ArrayList

      ' Each DDT key is kept once, so its header is read a single time even when many rows come
      ' from it.
      For Each RigaIntransito As FunzioniFattureFornitore.RigaFatturaInTransito In RigheDaFatturareDDT
        If Not ListaDDT.Contains(RigaIntransito.ChiaveDDT) Then
          ListaDDT.Add(RigaIntransito.ChiaveDDT)
        End If
      Next

      For Each ChiaveDDT As Integer In ListaDDT
        ' Example: a DataDDT of 20 against a DataFattura of 15 gives 20 > 15, so the check fails
        ' at once without looking at the remaining DDTs.
        If fDDT.RecuperaTestataDDTFornitore(ChiaveDDT).DataDDT > DataFattura Then
          Return False
        End If
      Next

      Return True


    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return False
    End Try

  End Function

  ''' <summary>
  ''' Connection-owning wrapper for the order date check, with the same False-on-failure behavior.
  ''' </summary>
  Public Function ControllaDataOrdiniFatturaInTransito(ByVal NumeroFattura As String, ByVal CodiceFornitore As String, ByVal DataFattura As Integer) As Boolean

    Dim DBdata As New OdbcConnection
    Try


      '     controlla che le date degli ordini siano sempre antecedenti alla data fattura

      DBdata.ConnectionString = Login.DBAziendaString
      DBdata.Open()
      Dim Ritorno As Boolean = ControllaDataOrdiniFatturaInTransito(DBdata, NumeroFattura, CodiceFornitore, DataFattura)
      DBdata.Close()

      Return Ritorno


    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return False
    Finally
      If DBdata.State <> ConnectionState.Closed Then
        DBdata.Close()
      End If
    End Try

  End Function

  ''' <summary>
  ''' Checks that no purchase order behind the in-transit rows is dated after the invoice; rows that
  ''' came from a DDT are left to the DDT date check.
  ''' </summary>
  Public Function ControllaDataOrdiniFatturaInTransito(ByRef DBdata As OdbcConnection, ByVal NumeroFattura As String, ByVal CodiceFornitore As String, ByVal DataFattura As Integer) As Boolean

    Try

      Dim fDDT As New FunzioniDDTFornitore(Login)
      Dim fOA As New FunzioniOrdiniAcquisto(Login)
      Dim fAna As New FunzioniAnagrafiche(Login)

      Dim RigheDaFatturareDDT As ArrayList = RecuperaRigheFatturaFornitoreInTransito(DBdata, NumeroFattura, CodiceFornitore, False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox, "", "", "", "")

      Dim ListaOrdini As New ArrayList

      ' Rows with ChiaveDDT = 0 are the ones not coming from a DDT; only their order keys are
      ' collected, each once.
      For Each RigaIntransito As FunzioniFattureFornitore.RigaFatturaInTransito In RigheDaFatturareDDT
        '     considera solo le righe in transito NON provenienti da DDT
        If Not ListaOrdini.Contains(RigaIntransito.ChiaveOrdine) AndAlso RigaIntransito.ChiaveDDT = 0 Then
          ListaOrdini.Add(RigaIntransito.ChiaveOrdine)
        End If
      Next

      For Each ChiaveOrdine As Integer In ListaOrdini
        ' Reads each order header on the shared connection and fails on the first DataOrdine
        ' greater than DataFattura, for example 30 against 25; equal dates pass.
        If fOA.RecuperaTestataOrdineAcquisto(DBdata, ChiaveOrdine).DataOrdine > DataFattura Then
          Return False
        End If
      Next

      ' When all in-transit rows come from DDTs the list stays empty and the check passes.
      Return True


    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return False
    End Try

  End Function

  ''' <summary>
  ''' Transactional entry point that turns the in-transit rows into supplier invoice header and row
  ''' records; it returns the inner overload's result when that result is positive, and -1 on any
  ''' failure.
  ''' </summary>
  Public Function TrasformaRigheFatturaInTransito(ByVal OldNumero As String, ByVal NumeroFattura As String, ByVal DataFattura As Integer, ByVal Protocollo As String, ByVal TipoElemento As String, ByVal CodiceElemento As String, ByVal Valuta As String, ByVal Cambio As Double, ByVal DataRegistrazione As Integer, ByVal ModalitaPagamento As String, ByVal Prefattura As Boolean, ByVal Causale As String, ByVal BolloVirtuale As Boolean, ByVal Cig As String, ByVal Cup As String, ByVal BancaAppPag As String, ByVal BancaForn As String, ByVal CodCausCont As String, ByVal BancaAppForz As Boolean, ByVal ListaParametriFatFor As Generic.Dictionary(Of String, String), ByVal FattDaRice As Boolean, ByVal Riferimenti As String, ByVal DataFattDaRice As Integer) As Integer

    '<param name="ListaParametriFatFor"> Collezione delle liste dei parametri fattur fornitore generiche 
    Dim DBAzienda As New OdbcConnection
    ' Declared before Try so the Catch can tell whether a transaction was started and roll it back
    ' only in that case.
    Dim DBAziendaTran As OdbcTransaction = Nothing
    Dim DBdata As New OdbcConnection
    Try

      '     trasforma le righe della fattura in records di testata/righe fatture fornitore

      DBAzienda.ConnectionString = Login.DBAziendaString
      DBAzienda.Open()
      ' All transactional work goes through DBAzienda and this transaction; DBdata is a second
      ' connection on the same database, opened without a transaction and passed alongside.
      DBAziendaTran = DBAzienda.BeginTransaction()
      DBdata.ConnectionString = Login.DBAziendaString
      DBdata.Open()

      Dim Ritorno As Integer = TrasformaRigheFatturaInTransito(DBAzienda, DBAziendaTran, DBdata, OldNumero, NumeroFattura, DataFattura, Protocollo, TipoElemento, CodiceElemento, Valuta, Cambio, DataRegistrazione, ModalitaPagamento, Prefattura, Causale, BolloVirtuale, Cig, Cup, BancaAppPag, BancaForn, CodCausCont, BancaAppForz, ListaParametriFatFor, FattDaRice, Riferimenti, DataFattDaRice)

      ' A zero or negative result is turned into an exception, so the same Catch rolls back the
      ' work, logs it and returns -1 instead of committing a partial transformation.
      If Ritorno <= 0 Then
        Throw New Exception("er_TrasformaRigheFatturaInTransito")
      End If

      ' The commit happens only after the result has been checked, and before the connections are
      ' closed.
      DBAziendaTran.Commit()
      DBAzienda.Close()
      DBdata.Close()

      Return Ritorno


    Catch ex As Exception
      If Not DBAziendaTran Is Nothing Then
        ' Rollback is skipped when the failure came before BeginTransaction, for example when the
        ' connection could not be opened.
        DBAziendaTran.Rollback()
      End If
      Utility.LogRecord(ex, Login.Utente)
      Return -1
    Finally
      ' Both connections are closed here whichever path was taken.
      If DBAzienda.State <> ConnectionState.Closed Then
        DBAzienda.Close()
      End If
      If DBdata.State <> ConnectionState.Closed Then
        DBdata.Close()
      End If
    End Try

  End Function

End Class
