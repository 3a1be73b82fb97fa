Imports System.Data.Odbc
Imports System.Collections.Specialized


Partial Public Class FunzioniDDTVendita

#Region "Note documento"

#Region "Note legate ai documenti."

    ''' <summary>
    ''' Elimina una nota legata al ddt a partire dalla chiave su tabella note dt_ddtven_tran_note.
    ''' </summary>
    ''' <param name="ChiaveNota">Chiave della nota.</param>
    ''' <param name="IfAggiornaTestataDDTVendita">true Se si deve aggiornare l'ultimo aggiornamento della testata.</param>
    ''' <param name="aggFlagStampato">true Se si deve riportare il flag stampato a false sulla testata ddt</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function EliminaNotaRigaDDT(ByVal ChiaveNota As Integer, ByVal IfAggiornaTestataDDTVendita As Boolean, ByVal aggFlagStampato As Boolean) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            ' The inner call reports failure only through its result, so it is turned into an
            ' exception here to reach the rollback path.
            If Not (EliminaNotaRigaDDT(DBData, DBDataTran, ChiaveNota, IfAggiornaTestataDDTVendita, aggFlagStampato)) Then
                Throw New Exception("er_EliminaNotaRigaDDT")
            End If

            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            ' DBDataTran is still Nothing if Open or BeginTransaction failed, and then there is
            ' nothing to roll back.
            If Not (DBDataTran Is Nothing) Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        Finally
            ' Runs on every path, so the connection is closed even when the rollback itself
            ' throws.
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Elimina una nota legata al ddt a partire dalla chiave su tabella note dt_ddtven_tran_note.
    ''' </summary>
    ''' <param name="DBData"></param>
    ''' <param name="DBDataTran"></param>
    ''' <param name="ChiaveNota">Chiave della nota.</param>
    ''' <param name="IfAggiornaTestataDDTVendita">true Se si deve aggiornare l'ultimo aggiornamento della testata.</param>
    ''' <param name="aggFlagStampato">true Se si deve riportare il flag stampato a false sulla testata ddt</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function EliminaNotaRigaDDT(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, _
                                    ByVal ChiaveNota As Integer, ByVal IfAggiornaTestataDDTVendita As Boolean, ByVal aggFlagStampato As Boolean) As Boolean
        ' The inner overloads log and return False instead of throwing, leaving the caller's
        ' transaction open for the caller to roll back.
        Try
            Dim FunzioniCommenti As New FunzioniCommenti(Login)
            Dim Nota As PWKernel.FunzioniCommenti.Nota
            ' The note is read first to obtain the CHIAVEDDT needed to update the header. A Chiave
            ' of 0 or less means no note was found, and the deletion stops.
            Nota = RecuperaNotaRigaDDT(DBData, DBDataTran, ChiaveNota, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.Html)
            If Nota.Chiave <= 0 Then
                Throw New Exception("er_RecuperaNotaRigaDDT")
            End If

            If Not (EliminaNotaRigaDDT(DBData, DBDataTran, Nota, IfAggiornaTestataDDTVendita, aggFlagStampato)) Then
                Throw New Exception("er_EliminaNotaRigaDDT")
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Elimina una nota legata al ddt.
    ''' </summary>
    ''' <param name="DBData"></param>
    ''' <param name="DBDataTran"></param>
    ''' <param name="NotaOrigine">Nota con indicato chiave e chiave ddt da considerare.</param>
    ''' <param name="IfAggiornaTestataDDTVendita">true Se si deve aggiornare l'ultimo aggiornamento della testata.</param>
    ''' <param name="aggFlagStampato">true Se si deve riportare il flag stampato a false sulla testata ddt</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function EliminaNotaRigaDDT(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, _
                                     ByVal NotaOrigine As PWKernel.FunzioniCommenti.Nota, ByVal IfAggiornaTestataDDTVendita As Boolean, ByVal aggFlagStampato As Boolean) As Boolean
        Try
            Dim FunzioniCommenti As New FunzioniCommenti(Login)
            '--------- ELIMINA LA NOTA DA DDT
            'Prepara la collection dei campi chiave della tabella
            Dim strCampiChiave As New StringCollection
            ' The condition is a literal fragment: key 42 gives "CHIAVE=42".
            strCampiChiave.Add("CHIAVE" & "=" & NotaOrigine.Chiave)
            ' Deletes from dt_ddtven_rows_note, matching only the note's CHIAVE.
            If Not (FunzioniCommenti.EliminaCommento(DBData, DBDataTran, "dt_ddtven_rows_note", strCampiChiave)) Then
                Throw New Exception("er_EliminaCommento")
            End If

            If (IfAggiornaTestataDDTVendita) Then
                'Aggiorna l'ultimo aggiornamento della testata.
                If Not (AggiornaTestataDDTVendita(DBData, DBDataTran, CInt(NotaOrigine.CampiCodice("CHIAVEDDT")), False, aggFlagStampato)) Then Throw New Exception("er_AggiornaTestataDDTVendita")
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Preleva la collection di note legate al singolo ddt in Transito (vuole la chiave della riga).
    ''' </summary>
    ''' <param name="ChiaveRiga">Chiave della riga ddt in transito da considerare.</param>
    ''' <param name="ModalitaRestituzione">Indica come restituire la nota.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ''' <history>
    ''' 02/05/2014 cambiate tutte le chiamate ai metodi prelevandoli da FunzioniDDTVendita e non più transito.
    ''' </history>
    Public Function PrelevaNoteRigaInTransito(ByVal ChiaveRiga As Integer, ByVal ModalitaRestituzione As PWKernel.FunzioniCommenti.ModalitaRestituzioneNota) As ArrayList
        ' Reads run without a transaction: DBDataTran stays Nothing, so the command is built on
        ' the connection alone.
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim Result As ArrayList
            Dim DBDataTran As OdbcTransaction = Nothing
            Result = PrelevaNoteRigaInTransito(DBData, DBDataTran, ChiaveRiga, ModalitaRestituzione)

            DBData.Close()
            Return Result
        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Preleva la collection di note legate al singolo ddt in Transito (vuole la chiave della riga).
    ''' </summary>
    ''' <param name="DBData"></param>
    ''' <param name="ChiaveRiga">Chiave della riga documento.</param>
    ''' <param name="ModalitaRestituzione">Indica come restituire la nota.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ''' <history>
    ''' 02/05/2014 cambiate tutte le chiamate ai metodi prelevandoli da FunzioniDDTVendita e non più transito.
    ''' </history>
    Public Function PrelevaNoteRigaInTransito(ByRef DBData As OdbcConnection, ByVal ChiaveRiga As Integer, ByVal ModalitaRestituzione As PWKernel.FunzioniCommenti.ModalitaRestituzioneNota) As ArrayList
        Try
            Return PrelevaNoteRigaInTransito(DBData, Nothing, ChiaveRiga, ModalitaRestituzione)
        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Preleva la collection di note legate al singolo ddt in Transito (vuole la chiave della riga).
    ''' </summary>
    ''' <param name="DBData"></param>
    ''' <param name="DBDataTran"></param>
    ''' <param name="ChiaveRiga">Chiave della riga ddt in transito da considerare.</param>
    ''' <param name="ModalitaRestituzione">Indica come restituire la nota.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ''' <history>
    ''' 02/05/2014 cambiate tutte le chiamate ai metodi prelevandoli da FunzioniDDTVendita e non più transito.
    ''' </history>
    Public Function PrelevaNoteRigaInTransito(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal ChiaveRiga As Integer, ByVal ModalitaRestituzione As PWKernel.FunzioniCommenti.ModalitaRestituzioneNota) As ArrayList
        Try
            Dim FunzioniCommenti As New FunzioniCommenti(Login)

            '---------- RECUPERA LA NOTA DA DDT
            'Prepara la collection dei campi chiave
            Dim strCampiChiave As New StringCollection
            ' Every note of the row is selected through CHIAVERIGA, not through a note key.
            strCampiChiave.Add("CHIAVERIGA" & "=" & ChiaveRiga)

            'Prepara la collection dei campi da recuperare
            Dim strCampiDaRecuperare As New StringCollection
            strCampiDaRecuperare.Add("TIPONOTA")
            strCampiDaRecuperare.Add("RIPORTASUDDT")
            strCampiDaRecuperare.Add("RIPORTASUFATTURA")

            'Recupera la nota
            Return FunzioniCommenti.PrelevaNote _
                (DBData, DBDataTran, "dt_ddtven_tran_note", ModalitaRestituzione, _
                 strCampiChiave, strCampiDaRecuperare, True, "", "TIPONOTA,CHIAVE")
        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Legge la singola nota legata alla riga ddt in transito.
    ''' </summary>
    ''' <param name="ChiaveNota">Chiave della nota.</param>
    ''' <param name="ModalitaRestituzione">Indica come restituire la nota.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ''' <history>
    ''' 02/05/2014 cambiate tutte le chiamate ai metodi prelevandoli da FunzioniDDTVendita e non più transito.
    ''' </history>
    Public Function RecuperaNotaRigaInTransito(ByVal ChiaveNota As Integer, ByVal ModalitaRestituzione As PWKernel.FunzioniCommenti.ModalitaRestituzioneNota) As PWKernel.FunzioniCommenti.Nota
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim Result As PWKernel.FunzioniCommenti.Nota
            Dim DBDataTran As OdbcTransaction = Nothing
            Result = RecuperaNotaRigaInTransito(DBData, DBDataTran, ChiaveNota, ModalitaRestituzione)

            DBData.Close()
            Return Result
        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Legge la singola nota legata alla riga ddt in transito.
    ''' </summary>
    ''' <param name="ChiaveNota">Chiave della nota.</param>
    ''' <param name="ModalitaRestituzione">Indica come restituire la nota.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ''' <history>
    ''' 17/01/2013 Implementati sovraccarichi
    ''' 02/05/2014 cambiate tutte le chiamate ai metodi prelevandoli da FunzioniDDTVendita e non più transito.
    ''' </history>
    Public Function RecuperaNotaRigaInTransito(ByRef DBData As OdbcConnection, ByVal ChiaveNota As Integer, ByVal ModalitaRestituzione As PWKernel.FunzioniCommenti.ModalitaRestituzioneNota) As PWKernel.FunzioniCommenti.Nota
        Try
            Return RecuperaNotaRigaInTransito(DBData, Nothing, ChiaveNota, ModalitaRestituzione)
        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Legge la singola nota legata alla riga ddt in transito.
    ''' </summary>
    ''' <param name="DBData"></param>
    ''' <param name="DBDataTran"></param>
    ''' <param name="ChiaveNota">Chiave della nota.</param>
    ''' <param name="ModalitaRestituzione">Indica come restituire la nota.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ''' <history>
    ''' 02/05/2014 cambiate tutte le chiamate ai metodi prelevandoli da FunzioniDDTVendita e non più transito.
    ''' </history>
    Public Function RecuperaNotaRigaInTransito(ByRef DBData As OdbcConnection, _
            ByRef DBDataTran As OdbcTransaction, ByVal ChiaveNota As Integer, ByVal ModalitaRestituzione As PWKernel.FunzioniCommenti.ModalitaRestituzioneNota) As PWKernel.FunzioniCommenti.Nota
        Try
            Dim FunzioniCommenti As New FunzioniCommenti(Login)

            '---------- RECUPERA LA NOTA DA DDT
            'Prepara la collection dei campi chiave
            Dim strCampiChiave As New StringCollection
            ' Matches one note by its own CHIAVE, unlike PrelevaNoteRigaInTransito, which matches
            ' every note of a row.
            strCampiChiave.Add("CHIAVE" & "=" & ChiaveNota)

            'Prepara la collection dei campi da recuperare
            Dim strCampiDaRecuperare As New StringCollection

            strCampiDaRecuperare.Add("TIPONOTA")
            strCampiDaRecuperare.Add("RIPORTASUDDT")
            strCampiDaRecuperare.Add("RIPORTASUFATTURA")

            'Recupera la nota
            Return FunzioniCommenti.PrelevaNota _
                (DBData, DBDataTran, "dt_ddtven_tran_note", ModalitaRestituzione, _
              strCampiChiave, strCampiDaRecuperare, True, Nothing)

        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Inserisce una nota legata alla riga ddt in transito. Notare non testata ma riga.
    ''' </summary>
    ''' <param name="ChiaveRiga">Chiave della riga ddt.</param>
    ''' <param name="Nota">Testo della nota.</param>
    ''' <param name="TipoNota">Indica il tipo della nota.</param>
    ''' <param name="RiportaSuDDT">Indica se riportare la nota su ddt come riga descrizione parlante.</param> 
    ''' <param name="RiportaSuFattura">Indica se riportare la nota su fattura come riga descrizione parlante.</param> 
    ''' <returns></returns>
    ''' <remarks></remarks>
    ''' <history>
    ''' 14/02/2012 Modifica campo RiportaSuDDT e RiportaSuFattura come char anziche' numeric
    ''' 02/05/2014 cambiate tutte le chiamate ai metodi prelevandoli da FunzioniDDTVendita e non più transito.
    ''' </history>
    Public Function InserisciNotaRigaInTransito _
            (ByVal ChiaveRiga As Integer, ByVal Nota As String, _
            ByVal TipoNota As PWKernel.FunzioniCommenti.TipoNota, _
            ByVal RiportaSuDDT As Boolean, ByVal RiportaSuFattura As Boolean) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            If Not (InserisciNotaRigaInTransito(DBData, DBDataTran, ChiaveRiga, Nota, TipoNota, RiportaSuDDT, RiportaSuFattura)) Then
                Throw New Exception("er_InserisciNotaRigaInTransito")
            End If

            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            If Not (DBDataTran Is Nothing) Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Inserisce una nota legata alla riga ddt in transito. Notare non testata ma riga.
    ''' </summary>
    ''' <param name="DBData"></param>
    ''' <param name="DBDataTran"></param>
    ''' <param name="ChiaveRiga">Chiave della riga ddt.</param>
    ''' <param name="Nota">Testo della nota.</param>
    ''' <param name="TipoNota">Indica il tipo della nota.</param>
    ''' <param name="RiportaSuDDT">Indica se riportare la nota su ddt come riga descrizione parlante.</param> 
    ''' <param name="RiportaSuFattura">Indica se riportare la nota su fattura come riga descrizione parlante.</param> 
    ''' <returns></returns>
    ''' <remarks></remarks>
    ''' <history>
    ''' 14/02/2012 Modifica campo RiportaSuDDT e RiportaSuFattura come char anziche' numeric
    ''' 02/05/2014 cambiate tutte le chiamate ai metodi prelevandoli da FunzioniDDTVendita e non più transito.
    ''' </history>
    Public Function InserisciNotaRigaInTransito _
            (ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal ChiaveRiga As Integer, ByVal Nota As String, _
            ByVal TipoNota As PWKernel.FunzioniCommenti.TipoNota, _
            ByVal RiportaSuDDT As Boolean, ByVal RiportaSuFattura As Boolean) As Boolean
        Try
            Dim FunzioniCommenti As New FunzioniCommenti(Login)

            'Prepara la collection dei campi da inserire
            Dim hashCampiIngresso As New Hashtable
            hashCampiIngresso.Add("CHIAVERIGA", ChiaveRiga)
            ' The enum is stored as its integer value. The round trip through a string keeps that
            ' value: a member worth 2 becomes "2" and then 2 again.
            hashCampiIngresso.Add("TIPONOTA", Integer.Parse(CStr(CInt(TipoNota))))
            ' The flags are stored as lowercase text, "true" or "false", because the columns hold
            ' characters. ModificaNotaRigaDDTInTransito writes the same form, so the two methods
            ' must stay in step.
            hashCampiIngresso.Add("RIPORTASUDDT", RiportaSuDDT.ToString.ToLower)
            hashCampiIngresso.Add("RIPORTASUFATTURA", RiportaSuFattura.ToString.ToLower)

            ' A result of zero or less is treated as a failed insert.
            If FunzioniCommenti.InserisciNuovoCommento( _
                DBData, DBDataTran, "dt_ddtven_tran_note", _
                hashCampiIngresso, Nota, True, "", False, "", False) <= 0 Then
                Throw New Exception("er_InserisciNuovoCommento")
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Modifica una nota legata alla riga ddt in transito. Notare non testata ma riga.
    ''' </summary>
    ''' <param name="ChiaveNota">Chiave della nota.</param>
    ''' <param name="Nota">Testo della nota.</param>
    ''' <param name="RiportaSuDDT">Indica se riportare la nota su ddt come riga descrizione parlante.</param> 
    ''' <param name="RiportaSuFattura">Indica se riportare la nota su fattura come riga descrizione parlante.</param> 
    ''' <returns></returns>
    ''' <remarks></remarks>
    ''' <history>
    ''' 14/02/2012 Modifica campo RiportaSuDDT e RiportaSuFattura come char anziche' numeric
    ''' 02/05/2014 cambiate tutte le chiamate ai metodi prelevandoli da FunzioniDDTVendita e non più transito.
    ''' </history>
    Public Function ModificaNotaRigaDDTInTransito _
            (ByVal ChiaveNota As Integer, ByVal Nota As String, _
             ByVal RiportaSuDDT As Boolean, ByVal RiportaSuFattura As Boolean) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            If Not (ModificaNotaRigaDDTInTransito(DBData, DBDataTran, ChiaveNota, Nota, RiportaSuDDT, RiportaSuFattura)) Then
                Throw New Exception("er_ModificaNotaRigaDDT")
            End If

            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            If Not (DBDataTran Is Nothing) Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Modifica una nota legata alla riga ddt in transito. Notare non testata ma riga.
    ''' </summary>
    ''' <param name="DBData"></param>
    ''' <param name="DBDataTran"></param>
    ''' <param name="ChiaveNota">Chiave della nota.</param>
    ''' <param name="Nota">Testo della nota.</param>
    ''' <param name="RiportaSuDDT">Indica se riportare la nota su ddt come riga descrizione parlante.</param> 
    ''' <param name="RiportaSuFattura">Indica se riportare la nota su fattura come riga descrizione parlante.</param> 
    ''' <returns></returns>
    ''' <remarks></remarks>
    ''' <history>
    ''' 14/02/2012 Modifica campo RiportaSuDDT e RiportaSuFattura come char anziche' numeric
    ''' 02/05/2014 cambiate tutte le chiamate ai metodi prelevandoli da FunzioniDDTVendita e non più transito.
    ''' </history>
    Public Function ModificaNotaRigaDDTInTransito _
            (ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal ChiaveNota As Integer, ByVal Nota As String, _
             ByVal RiportaSuDDT As Boolean, ByVal RiportaSuFattura As Boolean) As Boolean
        Try
            Dim FunzioniCommenti As New FunzioniCommenti(Login)

            'Prepara la collection dei campi da modificare
            Dim Campi As New StringCollection
            ' Each entry is a ready-made assignment with quoted text, for example
            ' RIPORTASUDDT='false'.
            Campi.Add("RIPORTASUDDT" & "=" & "'" & RiportaSuDDT.ToString.ToLower & "'")
            Campi.Add("RIPORTASUFATTURA" & "=" & "'" & RiportaSuFattura.ToString.ToLower & "'")

            ' The note key is passed to ModificaCommento as text.
            If Not (FunzioniCommenti.ModificaCommento(DBData, DBDataTran, "dt_ddtven_tran_note", CStr(ChiaveNota), Nota, Campi, False, True)) Then
                Throw New Exception("er_ModificaCommento")
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Elimina una nota legata al ddt in transito.
    ''' </summary>
    ''' <param name="ChiaveNota">Chiave della nota.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ''' <history>
    ''' 02/05/2014 cambiate tutte le chiamate ai metodi prelevandoli da FunzioniDDTVendita e non più transito.
    ''' </history>
    Public Function EliminaNotaRigaDDTInTransito _
            (ByVal ChiaveNota As Integer) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            If Not (EliminaNotaRigaDDTInTransito(DBData, DBDataTran, ChiaveNota)) Then
                Throw New Exception("er_EliminaNotaRigaDDT")
            End If

            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            If Not (DBDataTran Is Nothing) Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Elimina una nota legata al ddt in transito.
    ''' </summary>
    ''' <param name="DBData"></param>
    ''' <param name="DBDataTran"></param>
    ''' <param name="ChiaveNota">Chiave della nota.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ''' <history>
    ''' 02/05/2014 cambiate tutte le chiamate ai metodi prelevandoli da FunzioniDDTVendita e non più transito.
    ''' </history>
    Public Function EliminaNotaRigaDDTInTransito _
            (ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, _
             ByVal ChiaveNota As Integer) As Boolean
        Try
            Dim FunzioniCommenti As New FunzioniCommenti(Login)

            '--------- ELIMINA LA NOTA DA DDT

            'Prepara la collection dei campi chiave della tabella
            Dim strCampiChiave As New StringCollection
            ' Only the note row is deleted. Unlike EliminaNotaRigaDDT, the delivery note header is
            ' never updated here.
            strCampiChiave.Add("CHIAVE" & "=" & ChiaveNota)

            If Not (FunzioniCommenti.EliminaCommento _
                (DBData, DBDataTran, "dt_ddtven_tran_note", strCampiChiave)) Then
                Throw New Exception("er_EliminaCommento")
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        End Try
    End Function

#End Region

#End Region

#Region "Allegati documento"

#Region "Allegato legato al documento."

    'Struttura allegato.
    Public Structure AllegatoDDT
        Public Chiave As Integer
        Public ChiaveDDT As Integer
        Public CodiceDocumento As Integer
        Public Descrizione As String
        Public TipoDocumento As String
    End Structure


    ''' <summary>
    ''' Compila la struttura dati restituendo il singolo allegato.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ''' <history>
    ''' 21/01/2013 implementati sovraccarichi.
    ''' </history>
    Private Function RiempiStrutturaAllegatoDDT(ByRef DBRead As OdbcDataReader) As AllegatoDDT
        ' A missing column or a NULL value makes CInt or CStr throw. The error is logged and
        ' Nothing is returned, which for a structure is a default AllegatoDDT with Chiave 0 and
        ' its strings set to Nothing.
        Try
            Dim TestataSelezionato As AllegatoDDT

            TestataSelezionato = New AllegatoDDT
            With TestataSelezionato
                .Chiave = CInt(DBRead("CHIAVE"))
                .ChiaveDDT = CInt(DBRead("CHIAVEDDT"))
                .CodiceDocumento = CInt(DBRead("CODICEDOCUMENTO"))
                .Descrizione = CStr(DBRead("DESCRIZIONE"))
                .TipoDocumento = CStr(DBRead("TIPODOCUMENTO"))
            End With
            Return TestataSelezionato

        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Recupera l'allegato legato a un ddt.
    ''' </summary>
    ''' <param name="Chiave"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ''' <history>
    ''' 21/01/2013 Implementato sovraccarico.
    ''' </history>
    Public Function RecuperaAllegato(ByVal Chiave As Integer) As AllegatoDDT
        Dim DBData As New OdbcConnection

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim Result As AllegatoDDT
            Dim DBDataTran As OdbcTransaction = Nothing
            Result = RecuperaAllegato(DBData, DBDataTran, Chiave)
            DBData.Close()
            Return Result
        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Recupera l'allegato legato a un ddt.
    ''' </summary>
    ''' <param name="DBData"></param>
    ''' <param name="Chiave"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ''' <history>
    ''' 21/01/2013 Implementato sovraccarichi.
    ''' </history>
    Public Function RecuperaAllegato(ByRef DBData As OdbcConnection, ByVal Chiave As Integer) As AllegatoDDT
        Try
            Return RecuperaAllegato(DBData, Nothing, Chiave)
        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Recupera l'allegato legato a un ddt.
    ''' </summary>
    ''' <param name="DBData"></param>
    ''' <param name="DBDataTran"></param>
    ''' <param name="Chiave"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ''' <history>
    ''' 21/01/2013 Implementato sovraccarichi.
    ''' </history>
    Public Function RecuperaAllegato(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, _
                                     ByVal Chiave As Integer) As AllegatoDDT
        Try
            Dim Result As AllegatoDDT
            Dim DBCommand As OdbcCommand
            Dim DBRead As OdbcDataReader
            Dim Statement As String
            ' Nothing assigned to a structure gives its default value. A key with no row therefore
            ' returns an AllegatoDDT with Chiave 0 instead of a null reference, so callers test
            ' Chiave.
            Result = Nothing
            ' Only CHIAVE is matched here. Unlike RecuperaAllegati, no DITTA condition is applied.
            Statement = "SELECT * " & _
                        "FROM dt_ddtven_all " & _
                        "WHERE CHIAVE=" & Chiave
            ' While a transaction is open on the connection, ADO.NET requires every command on it
            ' to carry that transaction or execution fails. The branch without a transaction
            ' serves the read wrappers, which never begin one.
            If (DBDataTran Is Nothing) Then
                DBCommand = New OdbcCommand(Statement, DBData)
            Else
                DBCommand = New OdbcCommand(Statement, DBData, DBDataTran)
            End If
            DBRead = DBCommand.ExecuteReader()

            ' If several rows match, the last one read is returned.
            While DBRead.Read
                Result = RiempiStrutturaAllegatoDDT(DBRead)
            End While

            DBRead.Close()
            Return Result
        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function

#End Region

#Region "Allegati legati al documento."

    ''' <summary>
    ''' Recupera gli allegati legati a un ddt.
    ''' </summary>
    ''' <param name="ChiaveDDT"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RecuperaAllegati _
            (ByVal ChiaveDDT As Integer, Optional ByVal TipoDocumento As String = Nothing) As ArrayList
        Dim DBData As New OdbcConnection

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim Result As ArrayList
            Dim DBDataTran As OdbcTransaction = Nothing
            Result = RecuperaAllegati(DBData, DBDataTran, ChiaveDDT, TipoDocumento)
            DBData.Close()
            Return Result
        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Recupera gli allegati legati a un ddt.
    ''' </summary>
    ''' <param name="DBData"></param>
    ''' <param name="ChiaveDDT"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RecuperaAllegati _
        (ByRef DBData As OdbcConnection, ByVal ChiaveDDT As Integer, Optional ByVal TipoDocumento As String = Nothing) As ArrayList
        Try
            Return RecuperaAllegati(DBData, Nothing, ChiaveDDT, TipoDocumento)
        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Recupera gli allegati legati a un ddt.
    ''' </summary>
    ''' <param name="DBData"></param>
    ''' <param name="DBDataTran"></param>
    ''' <param name="ChiaveDDT"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RecuperaAllegati(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, _
         ByVal ChiaveDDT As Integer, Optional ByVal TipoDocumento As String = Nothing) As ArrayList
        Try
            Dim Result As ArrayList
            Dim DBCommand As OdbcCommand
            Dim DBRead As OdbcDataReader
            Dim Statement As String

            Result = New ArrayList
            Statement = "SELECT * " & _
                        "FROM dt_ddtven_all " & _
                        "WHERE DITTA=? " & _
                        "AND CHIAVEDDT=" & ChiaveDDT

            ' Prefixing "" turns a Nothing argument into an empty string, so Trim cannot fail. A
            ' blank or whitespace-only type means no type filter is applied.
            If ("" & TipoDocumento).Trim <> "" Then
                Statement &= " AND TIPODOCUMENTO=?"
            End If

            If (DBDataTran Is Nothing) Then
                DBCommand = New OdbcCommand(Statement, DBData)
            Else
                DBCommand = New OdbcCommand(Statement, DBData, DBDataTran)
            End If
            ' ODBC binds "?" markers by position, not by name. DITTA must therefore be added
            ' before TIPODOCUMENTO, in the same order as the markers in the statement. The two
            ' blank checks on TipoDocumento must also agree, so that the marker and its parameter
            ' are always added together.
            DBCommand.Parameters.AddWithValue("DITTA", Me.Login.Azienda)
            If ("" & TipoDocumento).Trim <> "" Then
                DBCommand.Parameters.AddWithValue("TIPODOCUMENTO", TipoDocumento)
            End If
            DBRead = DBCommand.ExecuteReader()

            While DBRead.Read
                ' A row that fails to map is still added to the list, as a default structure with
                ' Chiave 0.
                Result.Add(RiempiStrutturaAllegatoDDT(DBRead))
            End While

            DBRead.Close()
            ' When no rows match, the list is empty. Nothing is returned only when an error was
            ' caught.
            Return Result
        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Inserisce un allegato al ddt.
    ''' </summary>
    ''' <param name="ChiaveDDT"></param>
    ''' <param name="DescrizioneAllegato"></param>
    ''' <param name="NumeroDocumento"></param>
    ''' <param name="DataDocumento"></param>
    ''' <param name="TipoDocumento"></param>
    ''' <param name="OriginalUploadedFile"></param>
    ''' <param name="FileTemporaneo"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function InserisciAllegato(ByVal ChiaveDDT As Integer, ByVal DescrizioneAllegato As String, ByVal NumeroDocumento As String, ByVal DataDocumento As Integer, ByVal TipoDocumento As String, ByVal OriginalUploadedFile As String, ByVal FileTemporaneo As String) As Boolean

        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Dim DBArchivio As New OdbcConnection
        Dim DBArchivioTran As OdbcTransaction = Nothing

        Try
            'Apre e inizializza le transazioni
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            DBArchivio.ConnectionString = Login.DBArchivioString
            DBArchivio.Open()
            DBArchivioTran = DBArchivio.BeginTransaction

            If Not (InserisciAllegato(DBData, DBDataTran, DBArchivio, DBArchivioTran, ChiaveDDT, DescrizioneAllegato, NumeroDocumento, DataDocumento, TipoDocumento, OriginalUploadedFile, FileTemporaneo)) Then
                Throw New Exception("er_InserisciAllegato")
            End If

            ' The two transactions are separate and are committed one after the other, company
            ' data first and then the archive. Neither is committed unless every step of the inner
            ' overload succeeded.
            DBDataTran.Commit()
            DBDataTran = Nothing
            DBArchivioTran.Commit()
            DBData.Close()
            DBArchivio.Close()
            Return True
        Catch ex As Exception
            ' Each transaction is rolled back only if it was begun, because a failure in Open or
            ' BeginTransaction leaves its variable Nothing.
            If Not (DBDataTran Is Nothing) Then DBDataTran.Rollback()
            If Not (DBArchivioTran Is Nothing) Then DBArchivioTran.Rollback()
            Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
            If DBArchivio.State <> ConnectionState.Closed Then DBArchivio.Close()
        End Try
    End Function

    ''' <summary>
    ''' Works on connections and transactions owned by the caller and never commits or rolls back.
    ''' When this returns False, the caller must roll back both, as the wrapper above does.
    ''' </summary>
    Public Function InserisciAllegato(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, _
                                      ByRef DBArchivio As OdbcConnection, ByRef DBArchivioTran As OdbcTransaction, _
                                      ByVal ChiaveDDT As Integer, ByVal DescrizioneAllegato As String, ByVal NumeroDocumento As String, ByVal DataDocumento As Integer, ByVal TipoDocumento As String, ByVal OriginalUploadedFile As String, ByVal FileTemporaneo As String) As Boolean
        Try
            Dim Ddt As FunzioniDDTVendita.TestataDDTVendita
            Dim FunzioniDocumentale As FunzioniDocumentale
            Dim ChiaveDocDoc As Integer
            Dim Estensione As String
            Dim NomeFile As String
            Dim PercorsoTemp As String


            '-------Recupero dati ddt originale-------------------------------------------------------
            Ddt = RecuperaTestataDDTVendita(DBData, DBDataTran, ChiaveDDT)
            If (Ddt.Chiave <= 0) Then
                Throw New Exception("er_TestataDDT")
            End If

            '-------Salvataggio fisico del file on HD-------------------------------------------------
            FunzioniDocumentale = New FunzioniDocumentale(Me.Login)
            ' The extension runs from the last dot to the end, dot included: "C:\docs\bolla.pdf"
            ' gives ".pdf", which SalvaFile receives as "pdf" once the dot is removed. If the name
            ' has no dot after the last backslash, the extension is empty.
            Estensione = If(("" & OriginalUploadedFile).LastIndexOf(".") > ("" & OriginalUploadedFile).LastIndexOf("\"), ("" & OriginalUploadedFile).Substring(("" & OriginalUploadedFile).LastIndexOf("."), ("" & OriginalUploadedFile).Length - ("" & OriginalUploadedFile).LastIndexOf(".")), "")
            ' The file name is everything after the last backslash: "C:\docs\bolla.pdf" gives
            ' "bolla.pdf". With no backslash, LastIndexOf returns -1, so the start index is 0 and
            ' the whole string is kept.
            NomeFile = ("" & OriginalUploadedFile).ToString.Substring(("" & OriginalUploadedFile).LastIndexOf("\") + 1)
            ' FileTemporaneo arrives encrypted and is decrypted here to get the path of the
            ' uploaded temporary file.
            PercorsoTemp = Utility.DecryptData(FileTemporaneo)
            ' The archive record is linked to the delivery note through "DDTVENDITA" and the note
            ' key as text. Both connections and transactions take part in the save. A returned key
            ' of 0 means the save failed.
            ChiaveDocDoc = FunzioniDocumentale.SalvaFile(DBData, DBDataTran, DBArchivio, DBArchivioTran, NomeFile, PercorsoTemp, 0, DescrizioneAllegato, "" & TipoDocumento, NumeroDocumento, "DDTVENDITA", CStr(ChiaveDDT), Login.Utente, 0, Estensione.Replace(".", ""), DataDocumento, FunzioniDocumentale.TipoPercorso.PWArchivio, 0, Ddt.IntestatarioOriginale, 0)
            If (ChiaveDocDoc = 0) Then
                Throw New Exception("er_SalvaFile")
            End If

            '-------SETTA I FILTRI RICERCA/RESTRIZIONE DEL FILE---------------------------------

            If (FunzioniDocumentale.SettaFiltriRicercaDocumento(DBData, DBDataTran, ChiaveDocDoc, Ddt.IntestatarioOriginale, "", 0, "", Ddt.ClienteFatturazione, Ddt.IntestatarioOriginale, "", "", "", "", "", "", "", 0, "", 0D, Nothing)) = False Then
                Throw New Exception("er_SettaFiltriRicercaDocumento")
            End If

            '-------AGGIUNGE IL RIFERIMENTO ALL'ELEMENTO LEGATO-----------------------------------
            If (InserisciRigaAllegato(DBData, DBDataTran, ChiaveDDT, ChiaveDocDoc, DescrizioneAllegato, TipoDocumento) <= 0) Then
                Throw New Exception("er_inserisciallegato")
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        End Try
    End Function

#End Region

#End Region

End Class
