' Manages the notes attached to pro-forma invoice rows (dt_fatpro_rows_note), swaps the display
' order of rows (dt_fatpro_rows) and reads attachments (dt_fatpro_all). Most operations come as
' layered overloads: a version without a connection opens one from Login.DBAziendaString, and for
' writes also opens a transaction, then calls the version that takes a connection and transaction
' and does the real work. Inner versions catch every exception, log it with Utility.LogRecord and
' return False or Nothing. Outer write wrappers turn a False result into an exception, so that
' their Catch rolls back, and commit only on success. Note storage goes through a FunzioniCommenti
' instance created per call from Login. Setting RIPORTASUFATTURA or deleting a note can also
' update the invoice header in the same transaction.
Option Strict Off
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Partial Public Class FunzioniFattureProforma


    'Tutte le note di una riga fattura
    Public Function RecuperaNoteRigaFatturaProforma(ByRef DBdata As OdbcConnection, _
                                                    ByVal ChiaveRiga As Integer, _
                                                    ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota) As ArrayList
        ' Delegates with Nothing as the transaction, so the notes are read on the caller's
        ' connection outside any transaction. A failure in the callee already comes back as
        ' Nothing, so this Catch only covers the call itself.
        Try
            Return RecuperaNoteRigaFatturaProforma(DBdata, Nothing, ChiaveRiga, ModalitaRestituzione)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Reads every note of one invoice row, filtered by CHIAVERIGA, and returns the ArrayList built
    ''' by FunzioniCommenti.PrelevaNote in the requested rendering mode. On any error it logs the
    ''' exception and returns Nothing, so callers must test for Nothing rather than for an empty
    ''' list.
    ''' </summary>
    Public Function RecuperaNoteRigaFatturaProforma(ByRef DBdata As OdbcConnection, _
                                                    ByRef DBdataTran As OdbcTransaction, _
                                                    ByVal ChiaveRiga As Integer, _
                                                    ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota) As ArrayList
        Try
            Dim OggettoRitorno As New ArrayList
            Dim LibCommenti As New FunzioniCommenti(Login)

            Dim ConditionFields As New Collections.Specialized.StringCollection
            ' The filter is plain text with the integer key concatenated into it. For example,
            ' ChiaveRiga 42 gives the condition CHIAVERIGA=42.
            ConditionFields.Add("CHIAVERIGA=" & ChiaveRiga)

            ' These columns are asked back with each note, so every returned note carries its row
            ' key, its invoice key and its RIPORTASUFATTURA value along with the text.
            Dim ReturningFields As New Collections.Specialized.StringCollection
            ReturningFields.Add("CHIAVERIGA")
            ReturningFields.Add("CHIAVEFATTURA")
            ReturningFields.Add("RIPORTASUFATTURA")

            ' The final argument orders the result by TIPONOTA, then by CHIAVE, so notes of the
            ' same type come out in key order.
            OggettoRitorno = LibCommenti.PrelevaNote(DBdata, DBdataTran, "dt_fatpro_rows_note", ModalitaRestituzione, _
                                                     ConditionFields, ReturningFields, True, "", "TIPONOTA,CHIAVE")


            Return OggettoRitorno
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    'Una singola nota di una riga fattura
    Public Function RecuperaNotaRigaFatturaProforma(ByVal ChiaveNota As Integer, _
                                                    Optional ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html) As FunzioniCommenti.Nota
        ' Opens a private connection for a single read. No transaction is started because nothing
        ' is written.
        Dim CNTD As New OdbcConnection
        Try
            CNTD.ConnectionString = Login.DBAziendaString
            CNTD.Open()
            ' The result is assigned to the function name, so it stays Nothing if Open fails
            ' before this line.
            RecuperaNotaRigaFatturaProforma = RecuperaNotaRigaFatturaProforma(CNTD, Nothing, ChiaveNota, ModalitaRestituzione)
            CNTD.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaNotaRigaFatturaProforma = Nothing
        Finally
            ' Closes the connection on every path, including when Open or the read threw.
            If CNTD.State <> ConnectionState.Closed Then
                CNTD.Close()
            End If
        End Try
    End Function
    'Una singola nota di una riga fattura
    Public Function RecuperaNotaRigaFatturaProforma(ByRef DBdata As OdbcConnection, _
                                                    ByVal ChiaveNota As Integer, _
                                                    Optional ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html) As FunzioniCommenti.Nota
        ' Same lookup on the caller's connection, with Nothing passed as the transaction.
        Try
            Return RecuperaNotaRigaFatturaProforma(DBdata, Nothing, ChiaveNota, ModalitaRestituzione)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    'Una singola nota di una riga fattura
    Public Function RecuperaNotaRigaFatturaProforma(ByRef DBdata As OdbcConnection, _
                                                   ByRef DBdataTran As OdbcTransaction, _
                                                   ByVal ChiaveNota As Integer, _
                                                   Optional ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html) As FunzioniCommenti.Nota
        ' Reads one note by its primary key CHIAVE through FunzioniCommenti.PrelevaNota. Callers
        ' in this class treat a result whose Chiave is not positive as "note not found".
        Try
            Dim LibCommenti As New FunzioniCommenti(Login)

            Dim ConditionFields As New Collections.Specialized.StringCollection
            ConditionFields.Add("CHIAVE=" & ChiaveNota)

            ' CHIAVEFATTURA must stay in this list. The modify and delete paths read it back
            ' through CampiCodice("CHIAVEFATTURA") to reach the invoice header.
            Dim ReturningFields As New Collections.Specialized.StringCollection
            ReturningFields.Add("CHIAVERIGA")
            ReturningFields.Add("CHIAVEFATTURA")
            ReturningFields.Add("RIPORTASUFATTURA")


            Dim ArrayNote As FunzioniCommenti.Nota = LibCommenti.PrelevaNota(DBdata, DBdataTran, "dt_fatpro_rows_note", ModalitaRestituzione, _
                                                                          ConditionFields, ReturningFields, True, Nothing)

            Return ArrayNote
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    'Inserimento nota riga fattura proforma
    Public Function InserisciNotaRigaFatturaProforma(ByVal ChiaveRiga As Integer, _
                                                     ByVal ChiaveFattura As Integer, _
                                                     ByVal Nota As String, _
                                                     ByVal TipoNota As FunzioniCommenti.TipoNota, _
                                                     ByVal RiportaSuFattura As Boolean) As Boolean
        ' Opens a connection and transaction so the note insert and the header flag change are
        ' committed or rolled back together.
        Dim CNTD As New OdbcConnection
        Dim DBTran As OdbcTransaction = Nothing
        Try
            CNTD.ConnectionString = Login.DBAziendaString
            CNTD.Open()
            DBTran = CNTD.BeginTransaction()
            Dim RitornoNota As Boolean = InserisciNotaRigaFatturaProforma(CNTD, DBTran, ChiaveRiga, ChiaveFattura, Nota, TipoNota, RiportaSuFattura)
            ' A False from the inner insert becomes an exception, so Commit is reached only on
            ' full success and the Catch rolls everything back otherwise.
            If Not RitornoNota Then
                Throw New Exception("er_InserisciNotaRigaFatturaProforma")
            Else
                DBTran.Commit()
            End If
            CNTD.Close()
            Return True
        Catch ex As Exception
            ' DBTran is still Nothing only if Open or BeginTransaction failed, and in that case
            ' there is nothing to roll back.
            If DBTran IsNot Nothing Then DBTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If CNTD.State <> ConnectionState.Closed Then
                CNTD.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Inserts one note row for the given invoice row and invoice, then resets the header flag if
    ''' the note is to be reported. It runs inside the caller's transaction and never commits or
    ''' rolls back itself. On failure it returns False and leaves the rollback to the caller. Unlike
    ''' the wrapper, RiportaSuFattura defaults to True here.
    ''' </summary>
    Public Function InserisciNotaRigaFatturaProforma(ByRef DBdata As OdbcConnection, _
                                                     ByRef DBdataTran As OdbcTransaction, _
                                                     ByVal ChiaveRiga As Integer, _
                                                     ByVal ChiaveFattura As Integer, _
                                                     ByVal Nota As String, _
                                                     ByVal TipoNota As FunzioniCommenti.TipoNota, _
                                                     Optional ByVal RiportaSuFattura As Boolean = True) As Boolean
        Try
            Dim LibCommenti As New FunzioniCommenti(Login)
            Dim Campi As New Hashtable
            Campi.Add("CHIAVERIGA", ChiaveRiga)
            Campi.Add("CHIAVEFATTURA", ChiaveFattura)
            ' The note type is stored as an integer obtained from the enum value.
            Campi.Add("TIPONOTA", Integer.Parse(TipoNota))
            ' The Boolean is stored as lowercase text, "true" or "false", the same form the modify
            ' path writes.
            Campi.Add("RIPORTASUFATTURA", RiportaSuFattura.ToString.ToLower)
            Dim Esito As Integer = LibCommenti.InserisciNuovoCommento(DBdata, DBdataTran, _
                                                                      "dt_fatpro_rows_note", _
                                                                      Campi, Nota, True, "", False, "", False)
            ' Only a positive result from InserisciNuovoCommento counts as success. Zero or a
            ' negative value aborts before the header is touched.
            If Esito <= 0 Then Throw New Exception("er_InserisciNuovoCommento")


            ' The header is updated only for notes that report on the invoice.
            ' SettaFlagStampatoTestataFatturaProforma is called with False for this note's
            ' invoice, and a failure there aborts the whole insert.
            If RiportaSuFattura Then
                If Not SettaFlagStampatoTestataFatturaProforma(DBdata, DBdataTran, ChiaveFattura, False) Then
                    Throw New Exception("er_SettaFlagStampatoTestataFatturaProforma_" & ChiaveFattura)
                End If
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    'Modifica nota riga fattura proforma
    Public Function ModificaNotaRigaFatturaProforma(ByVal ChiaveNota As Integer, _
                                                    ByVal Nota As String, _
                                                    ByVal RiportaSuFattura As Boolean) As Boolean
        Dim CNTD As New OdbcConnection
        Dim DBTran As OdbcTransaction = Nothing
        Try
            CNTD.ConnectionString = Login.DBAziendaString
            CNTD.Open()
            ' Same pattern as the insert wrapper: one transaction covers both the note update and
            ' any header update.
            DBTran = CNTD.BeginTransaction()
            Dim RitornoNota As Boolean = ModificaNotaRigaFatturaProforma(CNTD, DBTran, ChiaveNota, Nota, RiportaSuFattura)
            If Not RitornoNota Then
                Throw New Exception("er_ModificaNotaRigaFatturaProforma")
            Else
                DBTran.Commit()
            End If
            CNTD.Close()
            Return True
        Catch ex As Exception
            If DBTran IsNot Nothing Then DBTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If CNTD.State <> ConnectionState.Closed Then
                CNTD.Close()
            End If
        End Try
    End Function
    'Modifica nota riga fattura proforma
    Public Function ModificaNotaRigaFatturaProforma(ByRef DBdata As OdbcConnection, _
                                                    ByRef DBdataTran As OdbcTransaction, _
                                                    ByVal ChiaveNota As Integer, _
                                                    ByVal Nota As String, _
                                                    ByVal RiportaSuFattura As Boolean) As Boolean
        Try
            Dim LibCommenti As New FunzioniCommenti(Login)
            ' Loads the note first, inside the same transaction, for two reasons: to confirm it
            ' exists and to learn its invoice key, since the caller passes only the note key.
            Dim RecuperoNota As FunzioniCommenti.Nota = RecuperaNotaRigaFatturaProforma(DBdata, DBdataTran, _
                                                                              ChiaveNota, FunzioniCommenti.ModalitaRestituzioneNota.Html)
            ' A missing note shows up as a non-positive Chiave and stops the update before
            ' anything is written.
            If RecuperoNota.Chiave <= 0 Then
                Throw New Exception("er_RecuperaNotaRigaFatturaProforma")
            End If
            Dim AltriCampi As New Collections.Specialized.StringCollection
            ' The flag is written as a quoted lowercase literal. For example, True gives
            ' RIPORTASUFATTURA='true', which matches the text stored on insert.
            AltriCampi.Add("RIPORTASUFATTURA='" & RiportaSuFattura.ToString.ToLower & "'")
            Dim Esito As Boolean = LibCommenti.ModificaCommento(DBdata, DBdataTran, "dt_fatpro_rows_note", ChiaveNota, _
                                                                Nota, AltriCampi, False, True)
            If Not Esito Then
                Throw New Exception("er_ModificaCommento")
            End If

            ' Turning the flag off leaves the header alone. Turning it on resets the header flag,
            ' using the CHIAVEFATTURA read before the update.
            If RiportaSuFattura Then
                If Not SettaFlagStampatoTestataFatturaProforma(DBdata, DBdataTran, RecuperoNota.CampiCodice("CHIAVEFATTURA"), False) Then
                    Throw New Exception("er_SettaFlagStampatoTestataFatturaProforma_" & RecuperoNota.CampiCodice("CHIAVEFATTURA"))
                End If
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    'Elimina Nota Fattura
    Public Function EliminaNotaRigaFatturaProforma(ByVal ChiaveNota As Integer, _
                                                   ByVal ifAggiornaTestataFatturaProforma As Boolean) As Boolean
        Dim CNTD As New OdbcConnection
        Dim DBTran As OdbcTransaction = Nothing
        Try
            CNTD.ConnectionString = Login.DBAziendaString
            CNTD.Open()
            ' A single transaction covers the note deletion and the optional header update.
            DBTran = CNTD.BeginTransaction()
            Dim RitornoNota As Boolean = EliminaNotaRigaFatturaProforma(CNTD, DBTran, ChiaveNota, ifAggiornaTestataFatturaProforma)
            If Not RitornoNota Then
                Throw New Exception("er_EliminaNotaRigaFatturaProforma")
            Else
                DBTran.Commit()
            End If
            CNTD.Close()
            Return True
        Catch ex As Exception
            If DBTran IsNot Nothing Then DBTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If CNTD.State <> ConnectionState.Closed Then
                CNTD.Close()
            End If
        End Try
    End Function
    Public Function EliminaNotaRigaFatturaProforma(ByRef DBdata As OdbcConnection, _
                                                   ByRef DBdataTran As OdbcTransaction, _
                                                   ByVal ChiaveNota As Integer, _
                                                   ByVal ifAggiornaTestataFatturaProforma As Boolean) As Boolean
        Try
            'recupero prima la nota
            Dim LibCommenti As New FunzioniCommenti(Login)
            ' The note is read before deleting it, because its invoice key cannot be recovered
            ' once the row is gone. The Nota overload below needs that key for the header update.
            Dim RecuperoNota As FunzioniCommenti.Nota = RecuperaNotaRigaFatturaProforma(DBdata, DBdataTran, ChiaveNota, FunzioniCommenti.ModalitaRestituzioneNota.Html)
            If RecuperoNota.Chiave <= 0 Then
                Throw New Exception("er_RecuperaNotaRigaFatturaProforma")
            End If
            'elimino nota
            Dim RitornoNota As Boolean = EliminaNotaRigaFatturaProforma(DBdata, DBdataTran, RecuperoNota, ifAggiornaTestataFatturaProforma)
            If Not RitornoNota Then
                Throw New Exception("er_EliminaNotaRigaFatturaProforma")
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Deletes the note row matching NotaOrigine.Chiave. When asked, it also updates the invoice
    ''' header in the same transaction. NotaOrigine must carry CHIAVEFATTURA in CampiCodice, as the
    ''' notes returned by RecuperaNotaRigaFatturaProforma do.
    ''' </summary>
    Public Function EliminaNotaRigaFatturaProforma(ByRef DBdata As OdbcConnection, _
                                                   ByRef DBdataTran As OdbcTransaction, _
                                                   ByVal NotaOrigine As FunzioniCommenti.Nota, _
                                                   ByVal ifAggiornaTestataFatturaProforma As Boolean) As Boolean
        Try
            'elimino nota
            Dim LibCommenti As New FunzioniCommenti(Login)
            Dim AltriCampi As New Collections.Specialized.StringCollection
            AltriCampi.Add("CHIAVE=" & NotaOrigine.Chiave)
            ' A False from EliminaCommento aborts before the header is updated, so the caller's
            ' rollback leaves the note and the header unchanged.
            Dim RitornoNota As Boolean = LibCommenti.EliminaCommento(DBdata, DBdataTran, "dt_fatpro_rows_note", AltriCampi)
            If Not RitornoNota Then
                Throw New Exception("er_EliminaCommento")
            End If
            If ifAggiornaTestataFatturaProforma Then   'Devo segnalare sulla testata della fattura proforma che c'è bisogno di lanciare nuovamente il credito
                ' Calls AggiornaTestataFatturaProforma with the deleted note's invoice key and the
                ' arguments True and False. It runs after the delete, so a header failure also
                ' undoes the delete when the caller rolls back.
                Dim RitornoTestata As Boolean = AggiornaTestataFatturaProforma(DBdata, DBdataTran, NotaOrigine.CampiCodice("CHIAVEFATTURA"), True, False)
                If Not RitornoTestata Then
                    Throw New Exception("er_AggiornaTestataFatturaProforma")
                End If
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Moves a row one place up inside its own transaction. The function has no declared return
    ''' type, so under Option Strict Off it returns an Object. The inner result is stored in a
    ''' Boolean before it is tested.
    ''' </summary>
    Public Function OrdinaRigheSpostaInAltoProforma(ByVal ChiaveRiga As Integer)
        Dim CNTD As New OdbcConnection
        Dim DBTran As OdbcTransaction = Nothing
        Try
            CNTD.ConnectionString = Login.DBAziendaString
            CNTD.Open()
            DBTran = CNTD.BeginTransaction()
            Dim RitornoUnaRiga As Boolean = OrdinaRigheSpostaInAltoProforma(CNTD, DBTran, ChiaveRiga)
            ' Commit runs only when the inner call returned True; otherwise the Catch rolls back.
            If Not RitornoUnaRiga Then Throw New Exception("er_OrdinaRigheSpostaInAltoProforma")
            DBTran.Commit()
            CNTD.Close()
            Return RitornoUnaRiga
        Catch ex As Exception
            If DBTran IsNot Nothing Then DBTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If CNTD.State <> ConnectionState.Closed Then
                CNTD.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Swaps the ORDINAMENTO of the given row with the nearest row above it in the same invoice.
    ''' Both values are read before either update, and both updates go through the caller's
    ''' transaction so the swap is all or nothing.
    ''' </summary>
    Public Function OrdinaRigheSpostaInAltoProforma(ByRef DBdata As OdbcConnection, _
                                                    ByRef DBdataTran As OdbcTransaction, _
                                                    ByVal ChiaveRiga As Integer)
        Try
            'Prelevo la riga passata e prendo il suo ordinamento
            Dim Riga As RigaFatturaProforma = RecuperaRigaFatturaProforma(DBdata, DBdataTran, ChiaveRiga, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
            If Riga.Chiave <= 0 Then
                Throw New Exception("er_RecuperaRigaFatturaProforma")
            Else
                Dim OrdinamentoRigaPassata As Integer = Riga.Ordinamento
                'Prelevo la riga di sopra
                Dim ChiaveRigaSopra As Integer = 0
                ' Sorting descending among smaller values makes ExecuteScalar return the key of
                ' the row just above. For example, with orderings 10, 20 and 30 and the passed row
                ' at 30, the query returns the key of the row at 20.
                Dim SQLChiaveRigaSopra As String = "SELECT CHIAVE FROM dt_fatpro_rows WHERE CHIAVEFATTURA=" & Riga.ChiaveFattura & " AND ORDINAMENTO<" & Riga.Ordinamento & " ORDER BY ORDINAMENTO DESC "
                Dim CMDChiaveRigaSopra As New OdbcCommand(SQLChiaveRigaSopra, DBdata, DBdataTran)
                Dim LetturaChiaveRigaSopra As Object = CMDChiaveRigaSopra.ExecuteScalar
                ' When the row is already first, no row comes back and the key stays 0. The lookup
                ' that follows then runs with key 0, and the move fails unless that lookup returns
                ' a positive Chiave.
                If LetturaChiaveRigaSopra IsNot Nothing AndAlso LetturaChiaveRigaSopra IsNot DBNull.Value Then ChiaveRigaSopra = Integer.Parse(LetturaChiaveRigaSopra)
                Dim RigaSopraOrigine As RigaFatturaProforma = RecuperaRigaFatturaProforma(DBdata, DBdataTran, ChiaveRigaSopra, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
                If RigaSopraOrigine.Chiave <= 0 Then
                    Throw New Exception("er_RecuperaRigaFatturaProforma")
                Else
                    Dim OrdinamentoRigaSopra As Integer = RigaSopraOrigine.Ordinamento
                    'Effettuo lo switch di ordinamento: in pratica assegno l'ordinamento della riga sottostante a quella sopra
                    Dim RitornoUnaRiga As Integer = 0
                    Dim AltriCampi As New Collections.Specialized.StringCollection
                    AltriCampi.Add("CHIAVE=" & Riga.Chiave)
                    ' The passed row first takes the upper row's ordering, then the upper row
                    ' takes the passed row's saved ordering. For example, 30 and 20 become 20 and
                    ' 30. A SetFlag result below 1 aborts the swap.
                    RitornoUnaRiga = Utility.SetFlag(DBdata, DBdataTran, "dt_fatpro_rows", OrdinamentoRigaSopra, "ORDINAMENTO", AltriCampi)
                    If RitornoUnaRiga < 1 Then Throw New Exception("er_OrdinaRigheSpostaInBasso")
                    AltriCampi = New Collections.Specialized.StringCollection
                    AltriCampi.Add("CHIAVE=" & RigaSopraOrigine.Chiave)
                    RitornoUnaRiga = Utility.SetFlag(DBdata, DBdataTran, "dt_fatpro_rows", OrdinamentoRigaPassata, "ORDINAMENTO", AltriCampi)
                    If RitornoUnaRiga < 1 Then Throw New Exception("er_OrdinaRigheSpostaInBasso")
                End If
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    Public Function OrdinaRigheSpostaInBassoProforma(ByVal ChiaveRiga As Integer)
        Dim CNTD As New OdbcConnection
        Dim DBTran As OdbcTransaction = Nothing
        Try
            CNTD.ConnectionString = Login.DBAziendaString
            CNTD.Open()
            DBTran = CNTD.BeginTransaction()
            ' The Object returned by the inner function is converted to Boolean here. Commit
            ' depends only on that value.
            Dim RitornoUnaRiga As Boolean = OrdinaRigheSpostaInBassoProforma(CNTD, DBTran, ChiaveRiga)
            ' Commit runs only when the inner call returned True; otherwise the Catch rolls back.
            If Not RitornoUnaRiga Then Throw New Exception("er_OrdinaRigheSpostaInBassoProforma")
            DBTran.Commit()
            CNTD.Close()
            Return RitornoUnaRiga
        Catch ex As Exception
            If DBTran IsNot Nothing Then DBTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If CNTD.State <> ConnectionState.Closed Then
                CNTD.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Mirror of the move-up swap: it exchanges ORDINAMENTO with the nearest row below in the same
    ''' invoice, inside the caller's transaction.
    ''' </summary>
    Public Function OrdinaRigheSpostaInBassoProforma(ByRef DBdata As OdbcConnection, _
                                                     ByRef DBdataTran As OdbcTransaction, _
                                                     ByVal ChiaveRiga As Integer)
        Try
            'Prelevo la riga passata e prendo il suo ordinamento
            Dim Riga As RigaFatturaProforma = RecuperaRigaFatturaProforma(DBdata, DBdataTran, ChiaveRiga, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
            If Riga.Chiave <= 0 Then
                Throw New Exception("er_RecuperaRigaFatturaProforma")
            Else
                Dim OrdinamentoRigaPassata As Integer = Riga.Ordinamento
                'Prelevo la riga di sotto
                Dim ChiaveRigaSotto As Integer = 0
                ' Sorting ascending among larger values returns the row just below. For example,
                ' with orderings 10, 20 and 30 and the passed row at 20, the query returns the key
                ' of the row at 30.
                Dim SQLChiaveRigaSotto As String = "SELECT CHIAVE FROM dt_fatpro_rows WHERE CHIAVEFATTURA=" & Riga.ChiaveFattura & " AND ORDINAMENTO>" & Riga.Ordinamento & " ORDER BY ORDINAMENTO "
                Dim CMDChiaveRigaSotto As New OdbcCommand(SQLChiaveRigaSotto, DBdata, DBdataTran)
                Dim LetturaChiaveRigaSotto As Object = CMDChiaveRigaSotto.ExecuteScalar
                ' On the last row no key is found, so the lookup runs with 0. The move then fails
                ' unless that lookup returns a positive Chiave.
                If LetturaChiaveRigaSotto IsNot Nothing AndAlso LetturaChiaveRigaSotto IsNot DBNull.Value Then ChiaveRigaSotto = Integer.Parse(LetturaChiaveRigaSotto)
                Dim RigaSottoOrigine As RigaFatturaProforma = RecuperaRigaFatturaProforma(DBdata, DBdataTran, ChiaveRigaSotto, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
                If RigaSottoOrigine.Chiave <= 0 Then
                    Throw New Exception("er_RecuperaRigaFatturaProforma")
                Else
                    Dim OrdinamentoRigaSotto As Integer = RigaSottoOrigine.Ordinamento
                    'Effettuo lo switch di ordinamento: in pratica assegno l'ordinamento della riga sottostante a quella sopra
                    Dim RitornoUnaRiga As Integer = 0
                    Dim AltriCampi As New Collections.Specialized.StringCollection
                    AltriCampi.Add("CHIAVE=" & Riga.Chiave)
                    ' The passed row takes the lower row's ordering, then the lower row takes the
                    ' saved one. For example, 20 and 30 become 30 and 20.
                    RitornoUnaRiga = Utility.SetFlag(DBdata, DBdataTran, "dt_fatpro_rows", OrdinamentoRigaSotto, "ORDINAMENTO", AltriCampi)
                    If RitornoUnaRiga < 1 Then Throw New Exception("er_OrdinaRigheSpostaInBasso")
                    AltriCampi = New Collections.Specialized.StringCollection
                    AltriCampi.Add("CHIAVE=" & RigaSottoOrigine.Chiave)
                    RitornoUnaRiga = Utility.SetFlag(DBdata, DBdataTran, "dt_fatpro_rows", OrdinamentoRigaPassata, "ORDINAMENTO", AltriCampi)
                    If RitornoUnaRiga < 1 Then Throw New Exception("er_OrdinaRigheSpostaInBasso")
                End If
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Copies CHIAVE, CHIAVEFATTURA, CODICEDOCUMENTO, DESCRIZIONE and TIPODOCUMENTO from the
    ''' reader's current row, using implicit conversions allowed by Option Strict Off. A value that
    ''' cannot convert to its field is logged and makes the method return Nothing.
    ''' </summary>
    Private Function RiempiStrutturaAllegatoFatturaProforma(ByRef DBRead As OdbcDataReader) As AllegatoFatturaProforma
        Try
            Dim Ritorno As New AllegatoFatturaProforma
            Ritorno.Chiave = DBRead("CHIAVE")
            Ritorno.ChiaveFattura = DBRead("CHIAVEFATTURA")
            Ritorno.CodiceDocumento = DBRead("CODICEDOCUMENTO")
            Ritorno.Descrizione = DBRead("DESCRIZIONE")
            Ritorno.TipoDocumento = DBRead("TIPODOCUMENTO")
            Return Ritorno
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    Public Function RecuperaAllegatoProforma(ByVal Chiave As Integer) As AllegatoFatturaProforma
        Dim CNTD As New OdbcConnection
        Try
            CNTD.ConnectionString = Login.DBAziendaString
            CNTD.Open()
            ' Opens a private connection and passes Nothing as the transaction. The result stays
            ' Nothing if the connection fails.
            RecuperaAllegatoProforma = RecuperaAllegatoProforma(CNTD, Nothing, Chiave)
            CNTD.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaAllegatoProforma = Nothing
        Finally
            If CNTD.State <> ConnectionState.Closed Then
                CNTD.Close()
            End If
        End Try
    End Function
    Public Function RecuperaAllegatoProforma(ByRef DBdata As OdbcConnection, ByVal Chiave As Integer) As AllegatoFatturaProforma
        Try
            ' Reuses the caller's connection without a transaction.
            Return RecuperaAllegatoProforma(DBdata, Nothing, Chiave)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Reads one attachment by key. If no row matches, it returns a freshly built
    ''' AllegatoFatturaProforma with default field values rather than Nothing.
    ''' </summary>
    Public Function RecuperaAllegatoProforma(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer) As AllegatoFatturaProforma
        Try
            Dim Ritorno As New AllegatoFatturaProforma
            Dim SQLRead As String = "SELECT * FROM dt_fatpro_all WHERE CHIAVE=" & Chiave
            Dim CMDReadAll As OdbcCommand = Nothing
            ' The transaction is attached to the command only when one is supplied. ADO.NET
            ' requires commands on a connection with a pending transaction to carry that
            ' transaction.
            If DBdataTran Is Nothing Then
                CMDReadAll = New OdbcCommand(SQLRead, DBdata)
            Else
                CMDReadAll = New OdbcCommand(SQLRead, DBdata, DBdataTran)
            End If
            Dim AllRead As OdbcDataReader = CMDReadAll.ExecuteReader
            ' Each row read overwrites Ritorno, so if several rows matched, the last one read is
            ' returned. If filling a row failed, Ritorno becomes Nothing.
            While AllRead.Read
                Ritorno = RiempiStrutturaAllegatoFatturaProforma(AllRead)
            End While
            AllRead.Close()
            Return Ritorno
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Lists the attachments of one invoice, optionally limited to one document type. It opens its
    ''' own connection and closes it on every path.
    ''' </summary>
    Public Function RecuperaAllegatiProforma(ByVal ChiaveFattura As Integer, Optional TipoDocumento As String = Nothing) As ArrayList
        Dim CNTD As New OdbcConnection
        Try
            CNTD.ConnectionString = Login.DBAziendaString
            CNTD.Open()
            RecuperaAllegatiProforma = RecuperaAllegatiProforma(CNTD, ChiaveFattura, TipoDocumento)
            CNTD.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaAllegatiProforma = Nothing
        Finally
            If CNTD.State <> ConnectionState.Closed Then
                CNTD.Close()
            End If
        End Try
    End Function
    Public Function RecuperaAllegatiProforma(ByRef DBdata As OdbcConnection, ByVal ChiaveFattura As Integer, Optional TipoDocumento As String = Nothing) As ArrayList
        Try
            ' Passes Nothing as the transaction, so the list is read outside any transaction on
            ' the caller's connection.
            Return RecuperaAllegatiProforma(DBdata, Nothing, ChiaveFattura, TipoDocumento)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

End Class
