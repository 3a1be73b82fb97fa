' Manages the notes attached to sales-offer rows in dt_offven_rows_note. It also sets and unlocks
' the offer-number counter and loads offer attachments from dt_offven_all. Most operations come in
' pairs: a public overload opens its own ODBC connection from Login.DBAziendaString, begins a
' transaction and calls the overload that takes a connection and transaction. It then commits, or
' rolls back when the inner call returns False. The inner overloads do the work through
' FunzioniCommenti or FunzioniPegasoWeb, so they can be chained inside a caller's transaction.
' Every method logs exceptions with Utility.LogRecord and reports failure as False or Nothing
' instead of rethrowing.
Imports TelnoVan.TelnoVan
Imports PWPasswordManager

Partial Public Class FunzioniOfferteVendita

#Region "Note di testata della riga offerta"

 ''' <summary>
 ''' Loads every note of one offer row by filtering on CHIAVERIGA, with the note text in the format
 ''' given by ModalitaRestituzione. It uses the caller's connection and transaction, so it sees rows
 ''' written earlier in that transaction.
 ''' </summary>
 Public Function RecuperaNoteRigaOfferta(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveRiga As Integer, ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota) As ArrayList
  Try
   Dim listNote As New ArrayList
   Dim Commenti As New FunzioniCommenti(Login)
   ' ChiaveRiga is an Integer, so the filter text can only hold a number, for example
   ' "CHIAVERIGA=42".
   Dim Filtri As New Collections.Specialized.StringCollection
   Filtri.Add("CHIAVERIGA=" & ChiaveRiga)
   ' These are the same column names that InserisciNotaRigaOfferta writes, so a note read back
   ' carries every flag set at insert. Keep the two lists aligned when adding a column.
   Dim Campi As New Collections.Specialized.StringCollection
   Campi.Add("CHIAVERIGA")
   Campi.Add("CHIAVEOFFERTA")
   Campi.Add("TIPONOTA")
   Campi.Add("RIPORTASUOFFERTA")
   Campi.Add("RIPORTASUORDINE")
   Campi.Add("RIPORTASUALLESTIMENTO")
   Campi.Add("RIPORTASUDDT")
   Campi.Add("RIPORTASUFATTURA")
   Campi.Add("RIPORTASUORDINEPRODUZIONE")
   listNote = Commenti.PrelevaNote(DBdata, DBdataTran, "dt_offven_rows_note", ModalitaRestituzione, Filtri, Campi, True, "", "TIPONOTA,CHIAVE")
   Return listNote
  Catch ex As Exception
   ' Any failure, including one raised inside PrelevaNote, is logged and turned into Nothing, so
   ' callers must test for Nothing rather than catch an exception.
   Utility.LogRecord(ex, Login.Utente)
   Return Nothing
  End Try
 End Function

 ''' <summary>
 ''' Opens a short-lived connection with no transaction for a one-off read of a single note by its
 ''' key. Html is the default format.
 ''' </summary>
 Public Function RecuperaNotaRigaOfferta(ByVal ChiaveNota As Integer, Optional ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html) As FunzioniCommenti.Nota
  Dim DBData As New Odbc.OdbcConnection
  Try
   DBData.ConnectionString = Login.DBAziendaString
   DBData.Open()
   Dim Nota As FunzioniCommenti.Nota
   Nota = RecuperaNotaRigaOfferta(DBData, Nothing, ChiaveNota, ModalitaRestituzione)
   DBData.Close()
   Return Nota
  Catch ex As Exception
   Utility.LogRecord(ex, Login.Utente)
   Return Nothing
  Finally
   ' Closing in Finally covers the exception path, where the Close inside Try was never reached.
   If DBData.State <> ConnectionState.Closed Then DBData.Close()
  End Try
 End Function

 ''' <summary>
 ''' Reuses a connection the caller already opened, without a transaction.
 ''' </summary>
 Public Function RecuperaNotaRigaOfferta(ByRef DBdata As Odbc.OdbcConnection, ByVal ChiaveNota As Integer, Optional ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html) As FunzioniCommenti.Nota
  Try
   Return RecuperaNotaRigaOfferta(DBdata, Nothing, ChiaveNota, ModalitaRestituzione)
  Catch ex As Exception
   Utility.LogRecord(ex, Login.Utente)
   Return Nothing
  End Try
 End Function

 ''' <summary>
 ''' Reads one note by its own key (CHIAVE, not CHIAVERIGA), using the same column list as the row
 ''' query. The modify and delete paths call this first to check that the note exists and to learn
 ''' its CHIAVEOFFERTA.
 ''' </summary>
 Public Function RecuperaNotaRigaOfferta(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveNota As Integer, Optional ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html) As FunzioniCommenti.Nota
  Try
   Dim Commenti As New FunzioniCommenti(Login)
   Dim Filtri As New Collections.Specialized.StringCollection
   Filtri.Add("CHIAVE=" & ChiaveNota)
   Dim Campi As New Collections.Specialized.StringCollection
   Campi.Add("CHIAVERIGA")
   Campi.Add("CHIAVEOFFERTA")
   Campi.Add("TIPONOTA")
   Campi.Add("RIPORTASUOFFERTA")
   Campi.Add("RIPORTASUORDINE")
   Campi.Add("RIPORTASUALLESTIMENTO")
   Campi.Add("RIPORTASUDDT")
   Campi.Add("RIPORTASUFATTURA")
   Campi.Add("RIPORTASUORDINEPRODUZIONE")
   Dim NotaStruct As FunzioniCommenti.Nota
   NotaStruct = Commenti.PrelevaNota(DBdata, DBdataTran, "dt_offven_rows_note", ModalitaRestituzione, Filtri, Campi, True, Nothing)
   Return NotaStruct
  Catch ex As Exception
   Utility.LogRecord(ex, Login.Utente)
   Return Nothing
  End Try
 End Function

 ''' <summary>
 ''' Standalone insert in which the note and the optional header refresh run in one transaction, so
 ''' a failed header update also rolls back the new note.
 ''' </summary>
 Public Function InserisciNotaRigaOfferta(ByVal ChiaveRiga As Integer, ByVal ChiaveOfferta As Integer, ByVal Nota As String, ByVal TipoNota As FunzioniCommenti.TipoNota, _
                                          ByVal RiportaNotaSuOfferta As Boolean, ByVal RiportaNotaSuOrdine As Boolean, ByVal RiportaNotaSuAllestimento As Boolean, ByVal RiportaNotaSuDDT As Boolean, ByVal RiportaNotaSuFattura As Boolean, ByVal RiportaNotaSuOdp As Boolean, ByVal IfAggiornaTestataOffertaVendita As Boolean) As Boolean
  Dim DBdata As New Odbc.OdbcConnection
  Dim DBDataTran As Odbc.OdbcTransaction = Nothing
  Try
   DBdata.ConnectionString = Login.DBAziendaString
   DBdata.Open()
   DBDataTran = DBdata.BeginTransaction
   ' The inner overload reports failure as False rather than throwing. Turning that into an
   ' exception sends control to the Catch, where the rollback happens.
   If InserisciNotaRigaOfferta(DBdata, DBDataTran, ChiaveRiga, ChiaveOfferta, Nota, TipoNota, RiportaNotaSuOfferta, RiportaNotaSuOrdine, RiportaNotaSuAllestimento, RiportaNotaSuDDT, RiportaNotaSuFattura, RiportaNotaSuOdp, IfAggiornaTestataOffertaVendita) = False Then Throw New Exception("er_InserisciNotaRigaOfferta")
   DBDataTran.Commit()
   DBdata.Close()
   Return True
  Catch ex As Exception
   If DBDataTran Is Nothing = False Then DBDataTran.Rollback()
   Utility.LogRecord(ex, Login.Utente)
   Return False
  Finally
   If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
  End Try
 End Function

 ''' <summary>
 ''' Inserts within the caller's transaction. When this returns False the note may already be
 ''' written, so rolling back is the caller's job.
 ''' </summary>
 Public Function InserisciNotaRigaOfferta(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveRiga As Integer, ByVal ChiaveOfferta As Integer, ByVal Nota As String, ByVal TipoNota As FunzioniCommenti.TipoNota, _
                                          ByVal RiportaNotaSuOfferta As Boolean, ByVal RiportaNotaSuOrdine As Boolean, ByVal RiportaNotaSuAllestimento As Boolean, ByVal RiportaNotaSuDDT As Boolean, ByVal RiportaNotaSuFattura As Boolean, ByVal RiportaNotaSuOdp As Boolean, ByVal IfAggiornaTestataOffertaVendita As Boolean) As Boolean
  Try
   Dim Commenti As New FunzioniCommenti(Login)
   Dim Campi As New Hashtable
   Campi.Add("CHIAVERIGA", ChiaveRiga)
   Campi.Add("CHIAVEOFFERTA", ChiaveOfferta)
   ' The note type is stored as its integer value.
   Campi.Add("TIPONOTA", Integer.Parse(TipoNota))
   ' Flags are stored as lowercase text: True becomes "True" and then "true".
   Campi.Add("RIPORTASUOFFERTA", RiportaNotaSuOfferta.ToString.ToLower)
   Campi.Add("RIPORTASUORDINE", RiportaNotaSuOrdine.ToString.ToLower)
   Campi.Add("RIPORTASUALLESTIMENTO", RiportaNotaSuAllestimento.ToString.ToLower)
   Campi.Add("RIPORTASUDDT", RiportaNotaSuDDT.ToString.ToLower)
   Campi.Add("RIPORTASUFATTURA", RiportaNotaSuFattura.ToString.ToLower)
   Campi.Add("RIPORTASUORDINEPRODUZIONE", RiportaNotaSuOdp.ToString.ToLower)
   ' A result of zero or less from InserisciNuovoCommento counts as a failed insert.
   If Commenti.InserisciNuovoCommento(DBdata, DBdataTran, "dt_offven_rows_note", Campi, Nota, True, "", False, "", False) <= 0 Then Throw New Exception("er_InserisciNuovoCommento")
   ' The header refresh runs only when requested. It runs after the note is written and in the
   ' same transaction, so it sees the new note.
   If IfAggiornaTestataOffertaVendita Then If AggiornaTestataOffertaVendita(DBdata, DBdataTran, ChiaveOfferta) = False Then Throw New Exception("er_AggiornaTestataOffertaVendita")
   Return True
  Catch ex As Exception
   Utility.LogRecord(ex, Login.Utente)
   Return False
  End Try
 End Function

 ''' <summary>
 ''' Standalone modify in its own transaction, with the same commit and rollback shape as the insert
 ''' wrapper. The note type and the owning row are not parameters, so they cannot change here.
 ''' </summary>
 Public Function ModificaNotaRigaOfferta(ByVal ChiaveNota As Integer, ByVal Nota As String, ByVal RiportaNotaSuOfferta As Boolean, ByVal RiportaNotaSuOrdine As Boolean, ByVal RiportaNotaSuAllestimento As Boolean, ByVal RiportaNotaSuDDT As Boolean, ByVal RiportaNotaSuFattura As Boolean, ByVal RiportaNotaSuProduzione As Boolean, ByVal IfAggiornaTestataOffertaVendita As Boolean) As Boolean
  Dim DBdata As New Odbc.OdbcConnection
  Dim DBDataTran As Odbc.OdbcTransaction = Nothing
  Try
   DBdata.ConnectionString = Login.DBAziendaString
   DBdata.Open()
   DBDataTran = DBdata.BeginTransaction
   If ModificaNotaRigaOfferta(DBdata, DBDataTran, ChiaveNota, Nota, RiportaNotaSuOfferta, RiportaNotaSuOrdine, RiportaNotaSuAllestimento, RiportaNotaSuDDT, RiportaNotaSuFattura, RiportaNotaSuProduzione, IfAggiornaTestataOffertaVendita) = False Then Throw New Exception("er_ModificaNotaRigaOfferta")
   DBDataTran.Commit()
   DBdata.Close()
   Return True
  Catch ex As Exception
   If DBDataTran Is Nothing = False Then DBDataTran.Rollback()
   Utility.LogRecord(ex, Login.Utente)
   Return False
  Finally
   If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
  End Try
 End Function

 Public Function ModificaNotaRigaOfferta(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveNota As Integer, ByVal Nota As String, ByVal RiportaNotaSuOfferta As Boolean, ByVal RiportaNotaSuOrdine As Boolean, ByVal RiportaNotaSuAllestimento As Boolean, ByVal RiportaNotaSuDDT As Boolean, ByVal RiportaNotaSuFattura As Boolean, ByVal RiportaNotaSuProduzione As Boolean, ByVal IfAggiornaTestataOffertaVendita As Boolean) As Boolean
  Try
   Dim Commenti As New FunzioniCommenti(Login)
   ' The existing note is read first because the parameters carry no offer key; the CHIAVEOFFERTA
   ' used for the header refresh comes from this read.
   Dim NotaOrigine As FunzioniCommenti.Nota = RecuperaNotaRigaOfferta(DBdata, DBdataTran, ChiaveNota, FunzioniCommenti.ModalitaRestituzioneNota.Html)
   ' A key of zero or less means no note was found, so the update is not attempted.
   If NotaOrigine.Chiave <= 0 Then Throw New Exception("er_RecuperaNotaRigaOfferta")
   Dim Campi As New Collections.Specialized.StringCollection
   ' Unlike the insert, these are ready-made assignment fragments with quoted values; for example,
   ' False gives RIPORTASUOFFERTA='false'.
   Campi.Add("RIPORTASUOFFERTA='" & RiportaNotaSuOfferta.ToString.ToLower & "'")
   Campi.Add("RIPORTASUORDINE='" & RiportaNotaSuOrdine.ToString.ToLower & "'")
   Campi.Add("RIPORTASUALLESTIMENTO='" & RiportaNotaSuAllestimento.ToString.ToLower & "'")
   Campi.Add("RIPORTASUDDT='" & RiportaNotaSuDDT.ToString.ToLower & "'")
   Campi.Add("RIPORTASUFATTURA='" & RiportaNotaSuFattura.ToString.ToLower & "'")
   Campi.Add("RIPORTASUORDINEPRODUZIONE='" & RiportaNotaSuProduzione.ToString.ToLower & "'")
   If Commenti.ModificaCommento(DBdata, DBdataTran, "dt_offven_rows_note", ChiaveNota, Nota, Campi, False, True) = False Then Throw New Exception("er_ModificaCommento")
   ' The offer key comes from the note's stored code fields as they were read before the update.
   If IfAggiornaTestataOffertaVendita Then If AggiornaTestataOffertaVendita(DBdata, DBdataTran, NotaOrigine.CampiCodice("CHIAVEOFFERTA")) = False Then Throw New Exception("er_AggiornaTestataOffertaVendita")
   Return True
  Catch ex As Exception
   Utility.LogRecord(ex, Login.Utente)
   Return False
  End Try
 End Function

 ''' <summary>
 ''' Standalone delete of one note by its key, in its own transaction.
 ''' </summary>
 Public Function EliminaNotaRigaOfferta(ByVal ChiaveNota As Integer, ByVal IfAggiornaTestataOffertaVendita As Boolean) As Boolean
  Dim DBdata As New Odbc.OdbcConnection
  Dim DBDataTran As Odbc.OdbcTransaction = Nothing
  Try
   DBdata.ConnectionString = Login.DBAziendaString
   DBdata.Open()
   DBDataTran = DBdata.BeginTransaction
   If EliminaNotaRigaOfferta(DBdata, DBDataTran, ChiaveNota, IfAggiornaTestataOffertaVendita) = False Then Throw New Exception("er_EliminaNotaRigaOfferta")
   DBDataTran.Commit()
   DBdata.Close()
   Return True
  Catch ex As Exception
   If DBDataTran Is Nothing = False Then DBDataTran.Rollback()
   Utility.LogRecord(ex, Login.Utente)
   Return False
  Finally
   If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
  End Try
 End Function

 Public Function EliminaNotaRigaOfferta(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveNota As Integer, ByVal IfAggiornaTestataOffertaVendita As Boolean) As Boolean
  Try
   Dim Commenti As New FunzioniCommenti(Login)
   ' Reading first confirms the note exists and supplies the offer key that the overload below
   ' needs for the header refresh.
   Dim NotaOrigine As FunzioniCommenti.Nota = RecuperaNotaRigaOfferta(DBdata, DBdataTran, ChiaveNota, FunzioniCommenti.ModalitaRestituzioneNota.Html)
   If NotaOrigine.Chiave <= 0 Then Throw New Exception("er_RecuperaNotaRigaOfferta")
   If EliminaNotaRigaOfferta(DBdata, DBdataTran, NotaOrigine, IfAggiornaTestataOffertaVendita) = False Then Throw New Exception("er_EliminaNotaRigaOfferta")
   Return True
  Catch ex As Exception
   Utility.LogRecord(ex, Login.Utente)
   Return False
  End Try
 End Function

 ''' <summary>
 ''' Deletes a note the caller has already loaded, which avoids a second read. Only its Chiave and
 ''' its CHIAVEOFFERTA code field are used.
 ''' </summary>
 Public Function EliminaNotaRigaOfferta(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal NotaOrigine As FunzioniCommenti.Nota, ByVal IfAggiornaTestataOffertaVendita As Boolean) As Boolean
  Try
   Dim Commenti As New FunzioniCommenti(Login)
   Dim Filtri As New Collections.Specialized.StringCollection
   Filtri.Add("CHIAVE=" & NotaOrigine.Chiave)
   If Commenti.EliminaCommento(DBdata, DBdataTran, "dt_offven_rows_note", Filtri) = False Then Throw New Exception("er_EliminaCommento")
   ' Refreshing after the delete lets the header reflect the notes that remain.
   If IfAggiornaTestataOffertaVendita Then If AggiornaTestataOffertaVendita(DBdata, DBdataTran, NotaOrigine.CampiCodice("CHIAVEOFFERTA")) = False Then Throw New Exception("er_AggiornaTestataOffertaVendita")
   Return True
  Catch ex As Exception
   Utility.LogRecord(ex, Login.Utente)
   Return False
  End Try
 End Function

 ''' <summary>
 ''' Deletes several notes of one row in its own transaction. TipoNote is a comma-separated list of
 ''' note-type numbers, or empty to delete notes of all types.
 ''' </summary>
 Public Function EliminaNoteRigaOfferta(ByVal ChiaveRiga As Integer, ByVal TipoNote As String) As Boolean
  Dim DBdata As New Odbc.OdbcConnection
  Dim DBDataTran As Odbc.OdbcTransaction = Nothing
  Try
   DBdata.ConnectionString = Login.DBAziendaString
   DBdata.Open()
   DBDataTran = DBdata.BeginTransaction
   If EliminaNoteRigaOfferta(DBdata, DBDataTran, ChiaveRiga, TipoNote) = False Then Throw New Exception("er_EliminaNoteRigaOfferta_" & ChiaveRiga)
   DBDataTran.Commit()
   DBdata.Close()
   Return True
  Catch ex As Exception
   If DBDataTran Is Nothing = False Then DBDataTran.Rollback()
   Utility.LogRecord(ex, Login.Utente)
   Return False
  Finally
   If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
  End Try
 End Function

 ''' <summary>
 ''' Unlike the single-note delete, this never refreshes the offer header.
 ''' </summary>
 Public Function EliminaNoteRigaOfferta(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveRiga As Integer, ByVal TipoNote As String) As Boolean
  Try
   Dim Commenti As New FunzioniCommenti(Login)
   Dim Filtri As New Collections.Specialized.StringCollection
   Filtri.Add("CHIAVERIGA=" & ChiaveRiga)
   ' When TipoNote is Nothing, empty or blank, no type filter is added, so every note of the row
   ' is removed.
   If (TipoNote Is Nothing = False AndAlso TipoNote.Trim <> "") Then
    Dim ListaTipi As New List(Of String)
    ' For example, " 1, 3" splits into " 1" and " 3", which trim and parse to 1 and 3, giving
    ' "TIPONOTA IN (1,3)".
    For Each Tipo As String In TipoNote.Split(","c)
     Dim ValoreTipo As Integer
     ' Any token that is not an integer aborts the method before anything is deleted. This
     ' includes the empty token produced by "1,,3".
     If Integer.TryParse(Tipo.Trim, ValoreTipo) = False Then Throw New Exception("er_EliminaNoteRigaOfferta_" & ChiaveRiga)
     ' Each value is rebuilt from the parsed integer, so only digits reach the filter text.
     ListaTipi.Add(ValoreTipo.ToString)
    Next
    Filtri.Add("TIPONOTA IN (" & String.Join(",", ListaTipi) & ")")
   End If
   If Commenti.EliminaCommento(DBdata, DBdataTran, "dt_offven_rows_note", Filtri) = False Then Throw New Exception("er_EliminaNoteRigaOfferta_" & ChiaveRiga)
   Return True
  Catch ex As Exception
   Utility.LogRecord(ex, Login.Utente)
   Return False
  End Try
 End Function

#End Region

#Region "Contatore numero offerta vendita"

 ''' <summary>
 ''' Standalone wrapper that sets the offer-number counter for AnnoContatore inside its own
 ''' transaction.
 ''' </summary>
 Public Function SettaContatoreNumeroOffertaVendita(ByVal NumeroOffertaVendita As String, ByVal AnnoContatore As Integer, ByVal listConfNumDoc As ArrayList) As Boolean
  Dim DBdata As New Odbc.OdbcConnection
  Dim DBDataTran As Odbc.OdbcTransaction = Nothing
  Try
   DBdata.ConnectionString = Login.DBAziendaString
   DBdata.Open()
   DBDataTran = DBdata.BeginTransaction
   If SettaContatoreNumeroOffertaVendita(DBdata, DBDataTran, NumeroOffertaVendita, AnnoContatore, listConfNumDoc) = False Then Throw New Exception("er_SettaContatoreNumeroOffertaVendita")
   DBDataTran.Commit()
   DBdata.Close()
   Return True
  Catch ex As Exception
   If DBDataTran Is Nothing = False Then DBDataTran.Rollback()
   Utility.LogRecord(ex, Login.Utente)
   Return False
  Finally
   If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
  End Try
 End Function

 ''' <summary>
 ''' Delegates to FunzioniPegasoWeb.SettaContatoreNumeroDoc with the same connection, transaction
 ''' and configuration list, so the counter change commits or rolls back together with the caller's
 ''' work.
 ''' </summary>
 Public Function SettaContatoreNumeroOffertaVendita(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal NumeroOffertaVendita As String, ByVal AnnoContatore As Integer, ByVal listConfNumDoc As ArrayList) As Boolean
  Try
   Dim FunzPW As New FunzioniPegasoWeb(Login)
   If FunzPW.SettaContatoreNumeroDoc(DBdata, DBdataTran, NumeroOffertaVendita, AnnoContatore, listConfNumDoc) = False Then Throw New Exception("er_SettaContatoreNumeroDoc")
   Return True
  Catch ex As Exception
   Utility.LogRecord(ex, Login.Utente)
   Return False
  End Try
 End Function

#End Region

#Region "Sblocco Numero Offerta automatico"
 ''' <summary>
 ''' Wrapper that unlocks the counter. Unlike the other wrappers, it does not throw on a False
 ''' result; it rolls back and returns that result directly. The SessionID default is the literal
 ''' text "SessionID".
 ''' </summary>
 Public Function SbloccaContatore(ByVal SbloccaInteroLogin As Boolean, Optional ByVal SessionID As String = "SessionID") As Boolean
  Dim DBData As New Odbc.OdbcConnection
  Dim DBTran As Odbc.OdbcTransaction = Nothing
  Try
   DBData.ConnectionString = Login.DBAziendaString
   DBData.Open()
   DBTran = DBData.BeginTransaction
   Dim Successo As Boolean = SbloccaContatore(DBData, DBTran, SbloccaInteroLogin, SessionID)
   If Successo Then
    DBTran.Commit()
   Else
    DBTran.Rollback()
   End If
   DBData.Close()
   Return Successo
  Catch ex As Exception
   ' Reached only when opening the connection, beginning the transaction, committing or the inner
   ' call throws. The transaction exists only once BeginTransaction has succeeded.
   If DBTran Is Nothing = False Then DBTran.Rollback()
   Utility.LogRecord(ex, Login.Utente)
   Return False
  Finally
   If DBData.State <> ConnectionState.Closed Then DBData.Close()
  End Try
 End Function
 Public Function SbloccaContatore(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal SbloccaInteroLogin As Boolean, Optional ByVal SessionID As String = "SessionID") As Boolean
  Try
   Dim FunzPW As New FunzioniPegasoWeb(Login)
   ' FunzioniPegasoWeb.SbloccaContatore receives the flag and the session id but not the
   ' connection or transaction passed in here. Only its Boolean result is checked.
   If FunzPW.SbloccaContatore(SbloccaInteroLogin, SessionID, "") = False Then Throw New Exception("er_SbloccaContatore")
   Return True
  Catch ex As Exception
   Utility.LogRecord(ex, Login.Utente)
   Return False
  End Try
 End Function

#End Region

#Region "Struttura allegati offerta"

 ''' <summary>
 ''' Copies the current reader row into an AllegatoOfferta, so the reader must already be positioned
 ''' on a row. A column that is missing or cannot convert to its field is logged, and Nothing is
 ''' returned.
 ''' </summary>
 Private Function RiempiStrutturaAllegatoOfferta(ByRef DBRead As Odbc.OdbcDataReader) As AllegatoOfferta
  Try
   Dim Allegato As New AllegatoOfferta
   Allegato.Chiave = DBRead("CHIAVE")
   Allegato.ChiaveOfferta = DBRead("CHIAVEOFFERTA")
   Allegato.CodiceDocumento = DBRead("CODICEDOCUMENTO")
   Allegato.Descrizione = DBRead("DESCRIZIONE")
   Allegato.TipoDocumento = DBRead("TIPODOCUMENTO")
   Return Allegato
  Catch ex As Exception
   Utility.LogRecord(ex, Login.Utente)
   Return Nothing
  End Try
 End Function

 ''' <summary>
 ''' Standalone read of one attachment by key, over a connection without a transaction.
 ''' </summary>
 Public Function RecuperaAllegato(ByVal Chiave As Integer) As AllegatoOfferta
  Dim DbData As New Odbc.OdbcConnection
  Try
   DbData.ConnectionString = Login.DBAziendaString
   DbData.Open()
   Dim FormulaMargine As AllegatoOfferta
   FormulaMargine = RecuperaAllegato(DbData, Nothing, Chiave)
   DbData.Close()
   Return FormulaMargine
  Catch ex As Exception
   Utility.LogRecord(ex, Login.Utente)
   Return Nothing
  Finally
   If DbData.State <> ConnectionState.Closed Then DbData.Close()
  End Try
 End Function
 Public Function RecuperaAllegato(ByRef DBdata As Odbc.OdbcConnection, ByVal Chiave As Integer) As AllegatoOfferta
  Try
   Return RecuperaAllegato(DBdata, Nothing, Chiave)
  Catch ex As Exception
   Utility.LogRecord(ex, Login.Utente)
   Return Nothing
  End Try
 End Function
 ''' <summary>
 ''' Loads one attachment by CHIAVE. When no row matches, the result is the empty AllegatoOfferta
 ''' created at the start, not Nothing; Nothing means an error occurred.
 ''' </summary>
 Public Function RecuperaAllegato(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Chiave As Integer) As AllegatoOfferta
  Try
   Dim Allegato As New AllegatoOfferta
   ' The key is an Integer, so the query text holds only a number.
   Dim Sql As String = "SELECT * FROM dt_offven_all WHERE CHIAVE=" & Chiave
   Dim DbRicerca As Odbc.OdbcCommand = Nothing
   ' The command is bound to the transaction when one is given. ADO.NET rejects a command whose
   ' connection has a pending transaction unless the command is enlisted in it.
   If DBdataTran Is Nothing Then
    DbRicerca = New Odbc.OdbcCommand(Sql, DBdata)
   Else
    DbRicerca = New Odbc.OdbcCommand(Sql, DBdata, DBdataTran)
   End If
   Dim DbRead As Odbc.OdbcDataReader = DbRicerca.ExecuteReader
   ' If several rows match, each overwrites the previous one and the last row read wins.
   While DbRead.Read
    Allegato = RiempiStrutturaAllegatoOfferta(DbRead)
   End While
   DbRead.Close()
   Return Allegato
  Catch ex As Exception
   Utility.LogRecord(ex, Login.Utente)
   Return Nothing
  End Try
 End Function

 ''' <summary>
 ''' Standalone read of all attachments of an offer. When TipoDocumento is given, it is passed
 ''' through to narrow the list.
 ''' </summary>
 Public Function RecuperaAllegati(ByVal ChiaveOfferta As Integer, Optional ByVal TipoDocumento As String = Nothing) As ArrayList
  Dim DbData As New Odbc.OdbcConnection
  Try
   DbData.ConnectionString = Login.DBAziendaString
   DbData.Open()
   Dim listAllegati As ArrayList
   listAllegati = RecuperaAllegati(DbData, ChiaveOfferta, TipoDocumento)
   DbData.Close()
   Return listAllegati
  Catch ex As Exception
   Utility.LogRecord(ex, Login.Utente)
   Return Nothing
  Finally
   If DbData.State <> ConnectionState.Closed Then DbData.Close()
  End Try
 End Function
 ''' <summary>
 ''' Passes Nothing as the transaction to the full overload.
 ''' </summary>
 Public Function RecuperaAllegati(ByRef DBdata As Odbc.OdbcConnection, ByVal ChiaveOfferta As Integer, Optional ByVal TipoDocumento As String = Nothing) As ArrayList
  Try
   Return RecuperaAllegati(DBdata, Nothing, ChiaveOfferta, TipoDocumento)
  Catch ex As Exception
   Utility.LogRecord(ex, Login.Utente)
   Return Nothing
  End Try
 End Function
#End Region

End Class
