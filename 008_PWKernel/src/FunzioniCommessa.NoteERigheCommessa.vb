' Reads, inserts, edits and deletes the notes attached to a job in table dt_commes_note, and reads
' job rows into RigaCommessa objects. Most operations come in pairs. A public method opens its own
' ODBC connection from Login.DBAziendaString and, for writes, a transaction. An overload does the
' work on a connection and transaction supplied by the caller, and never commits or closes them.
' Inner overloads catch their own errors, log them with the current user and report failure as
' False or Nothing; the outer methods turn False into an exception so their rollback path runs.
' Note work goes through a FunzioniCommenti instance built from Login, while row reads fill a
' DataTable and map each DataRow through RiempiStrutturaRigaCommessa.
Imports System.Data.Odbc

Partial Public Class FunzioniCommessa

#Region "Funzioni per LE NOTE della COMMESSA"

    ''' <summary>
    ''' Fetches one note by its numeric key inside the caller's connection and transaction.
    ''' COMMESSA, NOTA, UTENTECREAZIONE and DATACREAZIONE are requested as extra fields, and the
    ''' text form of the note follows ModalitaRestituzione, which is Html by default.
    ''' </summary>
    Function RecuperaNotaCommessa(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveNota As Integer, _
                                  Optional ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html) As FunzioniCommenti.Nota
        Try
            Dim CE As New FunzioniCommenti(Login)
            Dim Campi As New Collections.Specialized.StringCollection

            ' ChiaveNota is an Integer, so the filter is numeric and unquoted: key 42 gives
            ' "CHIAVE=42".
            Campi.Add(("CHIAVE=" & ChiaveNota))

            Dim CampiAdd As New Collections.Specialized.StringCollection
            CampiAdd.Add("COMMESSA")
            CampiAdd.Add("NOTA")
            CampiAdd.Add("UTENTECREAZIONE")
            CampiAdd.Add("DATACREAZIONE")

            Return CE.PrelevaNota(DBdata, DBdataTran, "dt_commes_note", ModalitaRestituzione, Campi, CampiAdd, True, Nothing)
        Catch ex As Exception
            ' Returning Nothing lets the edit and delete paths treat a failed read the same way as
            ' a missing note, since both check the returned key before going on.
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Esegue l'inserimento di una nota collegata ad una commessa 
    ''' nella tabella dt_commes_note.
    ''' </summary>
    ''' <param name="ChiaveCommessa">Specifica la chiave dell'ordine a cui collegare la nota.</param>
    Function InserisciNoteCommessa(ByVal ChiaveCommessa As String, ByVal Nota As String) As Boolean
        ' Owns the whole unit of work: the connection and transaction are created here, and the
        ' note is committed only when the inner overload returns True.
        Dim DBData As New OdbcConnection
        ' DBDataTran starts as Nothing so the Catch can tell whether BeginTransaction was reached
        ' before trying a rollback.
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            ' *** Settaggio della stringa di connessione al database
            DBData.ConnectionString = Login.DBAziendaString
            ' ** Avvio della connessione al database
            DBData.Open()
            ' *** Avvio della transazione
            DBDataTran = DBData.BeginTransaction()

            ' The inner overload logs and returns False instead of throwing, so the failure is
            ' raised again here to reach the rollback in Catch.
            If Not InserisciNoteCommessa(DBData, DBDataTran, ChiaveCommessa, Nota) Then
                Throw New Exception("er_InserisciNotaCommessa")
            End If

            ' Commit must come before Close; closing a connection with a pending transaction
            ' discards the insert.
            DBDataTran.Commit()
            DBData.Close()

            Return True

        Catch ex As Exception
            ' DBDataTran is still Nothing if Open or BeginTransaction failed, in which case there
            ' is nothing to roll back.
            If DBDataTran IsNot Nothing Then
                DBDataTran.Rollback()
            End If

            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' Closes the connection on every failure path; on success it was already closed above,
            ' and the state check skips a second Close.
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Esegue l'inserimento di una nota collegata ad una commessa 
    ''' nella tabella dt_commes_note.
    ''' </summary>
    ''' <param name="ChiaveCommessa">Specifica la chiave dell'ordine a cui collegare la nota.</param>
    Function InserisciNoteCommessa(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal ChiaveCommessa As String, ByVal Nota As String) As Boolean
        ' Works inside the caller's transaction and never commits, so the caller decides whether
        ' the insert survives.
        Try
            Dim CE As New FunzioniCommenti(Login)
            Dim Valori As New Hashtable

            ' COMMESSA links the note to the job, while the author and creation time come from the
            ' current login and the clock, not from the caller.
            Valori.Add("COMMESSA", ChiaveCommessa)
            Valori.Add("UTENTECREAZIONE", Login.Utente)
            ' The timestamp is written as text in the yyyy-MM-dd HH:mm:ss pattern with the
            ' invariant culture, so its format does not depend on the server's regional settings.
            Valori.Add("DATACREAZIONE", Date.Now.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture))

            ' InserisciNuovoCommento returns the key of the new record; a value of zero or less is
            ' taken as failure and rethrown to reach the Catch.
            Dim ChiaveInserita As Integer = CE.InserisciNuovoCommento(DBData, DBDataTran, "dt_commes_note", Valori, Nota, True, "", False, "", False)
            If ChiaveInserita <= 0 Then
                Throw New Exception("er_InserisciNuovoCommento")
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Esegue la modifica di una nota esistente a partire dalla chiave
    ''' tramite la tabella dt_commes_note.
    ''' </summary>
    ''' <param name="ChiaveNota">Specifica la chiave del commento da modificare.</param>
    Function ModificaNoteCommessa(ByVal ChiaveNota As Integer, ByVal Nota As String) As Boolean
        ' Same pattern as the insert wrapper: open, begin, delegate, commit, and on any exception
        ' roll back, log and return False.
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            ' *** Settaggio della stringa di connessione al database
            DBData.ConnectionString = Login.DBAziendaString
            ' ** Avvio della connessione al database
            DBData.Open()
            ' *** Avvio della transazione
            DBDataTran = DBData.BeginTransaction()

            ' A False from the inner overload becomes an exception so the transaction is rolled
            ' back.
            If Not ModificaNoteCommessa(DBData, DBDataTran, ChiaveNota, Nota) Then
                Throw New Exception("er_ModificaCommessa")
            End If

            DBDataTran.Commit()
            DBData.Close()

            Return True

        Catch ex As Exception
            If DBDataTran IsNot Nothing Then
                DBDataTran.Rollback()
            End If

            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Esegue la modifica di una nota esistente a partire dalla chiave
    ''' tramite la tabella dt_commes_note.
    ''' </summary>
    ''' <param name="ChiaveNota">Specifica la chiave del commento da modificare.</param>
    Private Function ModificaNoteCommessa(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal ChiaveNota As Integer, ByVal Nota As String)
        ' Declared without an As clause, so the Boolean results are returned as Object, which the
        ' public overload's Not then evaluates.
        Try
            Dim CE As New FunzioniCommenti(Login)
            ' The note is read first only to confirm it exists within the same transaction; its
            ' content is not used further.
            Dim NotaPresente As FunzioniCommenti.Nota = RecuperaNotaCommessa(DBData, DBDataTran, ChiaveNota, FunzioniCommenti.ModalitaRestituzioneNota.Html)

            ' A key of zero or less means no matching note, so the update is not attempted and the
            ' method reports False.
            If NotaPresente.Chiave <= 0 Then throw new exception("er_RecuperaCommessa")

            ' No extra field values are changed; only the note text is handed to ModificaCommento.
            Dim Valori As Collections.Specialized.StringCollection = Nothing

            If Not (CE.ModificaCommento(DBData, DBDataTran, "dt_commes_note", ChiaveNota, Nota, Valori, False, True)) Then
                Throw New Exception("er_ModificaCommento")
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Elimina una nota collegata ad una commessa tramite la tabella dt_commes_note. 
    ''' Il metodo crea una nuova connessione e transazione, elimina la nota e,
    ''' se l'operazione va a buon fine, fa il commit della transazione.
    ''' </summary>
    ''' <param name="ChiaveNota">Specifica la chiave del commento da eliminare.</param>
    Function EliminaNotaCommessa(ByVal ChiaveNota As Integer) As Boolean
        ' Opens its own connection and transaction and delegates to the key-based overload,
        ' committing only if that overload reports success.
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            ' *** Settaggio della stringa di connessione al database
            DBData.ConnectionString = Login.DBAziendaString
            ' ** Avvio della connessione al database
            DBData.Open()
            ' *** Avvio della transazione
            DBDataTran = DBData.BeginTransaction()

            ' As in the other wrappers, a False result is turned into an exception so the Catch
            ' rolls the transaction back.
            If Not EliminaNotaCommessa(DBData, DBDataTran, ChiaveNota) Then
                Throw New Exception("er_EliminaNotaTCommessa")
            End If

            DBDataTran.Commit()
            DBData.Close()

            Return True

        Catch ex As Exception
            If DBDataTran IsNot Nothing Then
                DBDataTran.Rollback()
            End If

            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Elimina una nota collegata ad una commessa
    ''' tramite la tabella dt_commes_note con l'indicazione della chiave.
    ''' </summary>
    ''' <param name="ChiaveNota">Specifica la chiave del commento da eliminare.</param>
    Function EliminaNotaCommessa(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal ChiaveNota As Integer) As Boolean
        ' Resolves the key into a note object, then deletes through the overload that takes the
        ' object, all within the caller's transaction.
        Try
            Dim CE As New FunzioniCommenti(Login)
            Dim NotaPresente As FunzioniCommenti.Nota = RecuperaNotaCommessa(DBData, DBDataTran, ChiaveNota, FunzioniCommenti.ModalitaRestituzioneNota.Html)

            ' An unknown key, shown by a returned key of zero or less, stops here, so deleting a
            ' missing note reports False rather than succeeding silently.
            If NotaPresente.Chiave <= 0 Then Throw New Exception("er_RecuperaNotaCommmessa")

            If Not EliminaNotaCommessa(DBData, DBDataTran, NotaPresente) Then Throw New Exception("er_EliminaNotaCommessa")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Elimina una nota collegata ad una commessa
    ''' tramite la tabella dt_commes_note indicando l'oggetto nota.
    ''' </summary>
    ''' <param name="NotaOrigine">Specifica la nota da eliminare.</param>
    Function EliminaNotaCommessa(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal NotaOrigine As FunzioniCommenti.Nota) As Boolean
        ' Deletes by the key carried in the note object; its other fields are ignored.
        Try
            Dim CE As New FunzioniCommenti(Login)
            Dim Campi As New Collections.Specialized.StringCollection()
            ' Here the key is written in quotes, so key 42 gives CHIAVE='42', unlike the unquoted
            ' numeric filter used when the note is read.
            Campi.Add("CHIAVE='" & NotaOrigine.Chiave & "'")

            If Not CE.EliminaCommento(DBData, DBDataTran, "dt_commes_note", Campi) Then Throw New Exception("er_eliminanota")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region

#Region "Funzioni Riga Commessa"

    ''' <summary>
    ''' Maps the row the enumerator currently points at into a new RigaCommessa. The caller must
    ''' already have called MoveNext and got True, because Current is read without checks. Columns
    ''' are assigned through implicit conversion, so a value that does not fit its property type
    ''' throws; any exception is logged and the method returns Nothing rather than a partly filled
    ''' object.
    ''' </summary>
    Private Function RiempiStrutturaRigaCommessa(ByVal RigheDati As IEnumerator(Of System.Data.DataRow)) As RigaCommessa
        Try
            Dim RigaCommessaCorrente As New RigaCommessa()
            RigaCommessaCorrente.PWData = RigheDati.Current("PWDATA")
            RigaCommessaCorrente.PWUtente = RigheDati.Current("PWUTENTE")
            RigaCommessaCorrente.PWProgramma = RigheDati.Current("PWPROGRAMMA")

            RigaCommessaCorrente.Chiave = RigheDati.Current("CHIAVE")
            RigaCommessaCorrente.CodiceCommessa = RigheDati.Current("CODICECOMMESSA")
            RigaCommessaCorrente.CodiceProdotto = RigheDati.Current("CODICEPRODOTTO")
            RigaCommessaCorrente.Quantita = RigheDati.Current("QUANTITA")
            RigaCommessaCorrente.DescrizioneProdotto = RigheDati.Current("DESCRIZIONEPRODOTTO")
            RigaCommessaCorrente.UnitaMisura = RigheDati.Current("UM")
            RigaCommessaCorrente.Materiale = RigheDati.Current("MATERIALE")
            RigaCommessaCorrente.Marca = RigheDati.Current("MARCA")
            RigaCommessaCorrente.Dimensioni = RigheDati.Current("DIMENSIONI")
            RigaCommessaCorrente.CodiceCommerciale = RigheDati.Current("CODICECOMMERCIALE")
            ' The three flag columns default to False and are parsed only when not empty text;
            ' Boolean.Parse accepts True or False in any letter case, and other text such as 1
            ' throws, sending the whole row to the Catch.
            RigaCommessaCorrente.PresenzaFigli = False
            If RigheDati.Current("PRESENZAFIGLI") <> "" Then RigaCommessaCorrente.PresenzaFigli = Boolean.Parse(RigheDati.Current("PRESENZAFIGLI"))
            RigaCommessaCorrente.Obsoleto = False
            If RigheDati.Current("OBSOLETO") <> "" Then RigaCommessaCorrente.Obsoleto = Boolean.Parse(RigheDati.Current("OBSOLETO"))
            RigaCommessaCorrente.NecessariaEliminazione = False
            If RigheDati.Current("NECESSITAELIMINAZIONE") <> "" Then RigaCommessaCorrente.NecessariaEliminazione = Boolean.Parse(RigheDati.Current("NECESSITAELIMINAZIONE"))
            RigaCommessaCorrente.Stampato = RigheDati.Current("STAMPATO")
            RigaCommessaCorrente.FigliStampati = RigheDati.Current("FIGLISTAMPATI")
            RigaCommessaCorrente.Livello = RigheDati.Current("LIVELLO")
            RigaCommessaCorrente.CodiceCompleto = RigheDati.Current("CODICECOMPLETO")
            RigaCommessaCorrente.QuantitaInCommessa = RigheDati.Current("QUANTITAINCOMMESSA")
            RigaCommessaCorrente.QuantitaInOrdineAcquisto = RigheDati.Current("QUANTITAINORDINEACQUISTO")
            RigaCommessaCorrente.QuantitaInOrdineContoLavoro = RigheDati.Current("QUANTITAINORDINECONTOLAVORO")
            RigaCommessaCorrente.QuantitaInAllestimento = RigheDati.Current("QUANTITAINALLESTIMENTO")
            RigaCommessaCorrente.QuantitaInLavorazione = RigheDati.Current("QUANTITAINLAVORAZIONE")
            RigaCommessaCorrente.QuantitaImpegnataPerContoLavoro = RigheDati.Current("QUANTITAIMPEGNATAPERCONTOLAVORO")
            RigaCommessaCorrente.QuantitaImpegnataPerProduzione = RigheDati.Current("QUANTITAIMPEGNATAPERPRODUZIONE")
            RigaCommessaCorrente.QuantitaInOrdineAcquistoInTransito = RigheDati.Current("QUANTITAINORDINEACQUISTOINTRANSITO")
            RigaCommessaCorrente.QuantitaInOrdineContoLavoroInTransito = RigheDati.Current("QUANTITAINORDINECONTOLAVOROINTRANSITO")
            RigaCommessaCorrente.QuantitaUtilizzata = RigheDati.Current("QUANTITAUTILIZZATA")
            RigaCommessaCorrente.DataConsegna = RigheDati.Current("DATACONSEGNA")

            RigaCommessaCorrente.ChiaveOrdine = RigheDati.Current("CHIAVEORDINE")
            ' TIPOORDINE is turned into text, trimmed and upper-cased before matching, so " c "
            ' maps to OrdineContoLavoro.
            Select Case (RigheDati.Current("TIPOORDINE") & "").ToString.Trim.ToUpper
                Case "A"
                    RigaCommessaCorrente.TipoOrdine = TelnoVan.TelnoVan.TipoOrdine.OrdineAcquisto

                Case "C"
                    RigaCommessaCorrente.TipoOrdine = TelnoVan.TelnoVan.TipoOrdine.OrdineContoLavoro

                Case "P"
                    RigaCommessaCorrente.TipoOrdine = TelnoVan.TelnoVan.TipoOrdine.Produzione

                ' Any code other than A, C or P, including empty text, maps to Indefinito instead
                ' of failing.
                Case Else
                    RigaCommessaCorrente.TipoOrdine = TelnoVan.TelnoVan.TipoOrdine.Indefinito
            End Select

            RigaCommessaCorrente.NumeroOrdine = RigheDati.Current("NUMEROORDINE")
            RigaCommessaCorrente.DataOrdine = RigheDati.Current("DATAORDINE")
            RigaCommessaCorrente.CodiceFornitore = RigheDati.Current("CODICEFORNITORE")
            RigaCommessaCorrente.DescrizioneFornitore = RigheDati.Current("DESCRIZIONEFORNITORE")
            RigaCommessaCorrente.CostoAcquisti = RigheDati.Current("COSTOACQUISTI")
            RigaCommessaCorrente.CostoContoLavoro = RigheDati.Current("COSTOCONTOLAVORO")
            RigaCommessaCorrente.CostoProduzione = RigheDati.Current("COSTOPRODUZIONE")
            RigaCommessaCorrente.CostoMateriale = RigheDati.Current("COSTOMATERIALE")
            RigaCommessaCorrente.TotaleCostoProprio = RigheDati.Current("TOTALECOSTOPROPRIO")
            RigaCommessaCorrente.CostoDerivatoAcquisti = RigheDati.Current("COSTODERIVATOACQUISTI")
            RigaCommessaCorrente.CostoDerivatoContoLavoro = RigheDati.Current("COSTODERIVATOCONTOLAVORO")
            RigaCommessaCorrente.CostoDerivatoProduzione = RigheDati.Current("COSTODERIVATOPRODUZIONE")
            RigaCommessaCorrente.CostoDerivatoMateriale = RigheDati.Current("COSTODERIVATOMATERIALE")
            RigaCommessaCorrente.TotaleCostoDerivato = RigheDati.Current("TOTALECOSTODERIVATO")

            ' The to-be-confirmed costs come from the columns with the shortened DACONF suffix.
            RigaCommessaCorrente.CostoAcquistiDaConfermare = RigheDati.Current("COSTOACQUISTIDACONF")
            RigaCommessaCorrente.CostoContoLavoroDaConfermare = RigheDati.Current("COSTOCONTOLAVORODACONF")
            RigaCommessaCorrente.TotaleCostoProprioDaConfermare = RigheDati.Current("TOTALECOSTOPROPRIODACONF")
            RigaCommessaCorrente.CostoDerivatoAcquistiDaConfermare = RigheDati.Current("COSTODERIVATOACQUISTIDACONF")
            RigaCommessaCorrente.CostoDerivatoContoLavoroDaConfermare = RigheDati.Current("COSTODERIVATOCONTOLAVORODACONF")
            RigaCommessaCorrente.TotaleCostoDerivatoDaConfermare = RigheDati.Current("TOTALECOSTODERIVATODACONF")

            Return RigaCommessaCorrente
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Read-only, so the connection is opened without a transaction and closed right after the core
    ''' overload returns.
    ''' </summary>
    Function RecuperaRigaCommessa(ByVal ChiaveRiga As Integer) As RigaCommessa
        Dim DBData As New OdbcConnection

        Try
            ' *** Settaggio della stringa di connessione al database
            DBData.ConnectionString = Login.DBAziendaString
            ' ** Avvio della connessione al database
            DBData.Open()
            ' Passing Nothing makes the core overload build its command without a transaction.
            Dim DBDataTran As OdbcTransaction = Nothing
            Dim Ritorno As RigaCommessa = RecuperaRigaCommessa(DBData, DBDataTran, ChiaveRiga)
            ' *** Chiusura della connessione
            DBData.Close()

            Return Ritorno

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Convenience overload for a caller that has an open connection but no transaction.
    ''' </summary>
    Function RecuperaRigaCommessa(ByRef DBdata As OdbcConnection, ByVal ChiaveRiga As Integer) As RigaCommessa
        Try
            Return RecuperaRigaCommessa(DBdata, Nothing, ChiaveRiga)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns a new empty RigaCommessa when no row has the key, and Nothing only on error, so
    ''' callers can tell "not found" from failure.
    ''' </summary>
    Function RecuperaRigaCommessa(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRiga As Integer) As RigaCommessa
        Try
            Dim RigaCommessaCorrente As New RigaCommessa()

            ' ChiaveRiga is an Integer, so it is placed in the SQL unquoted.
            Dim Selezione As String = "SELECT * FROM dt_commes_rows WHERE CHIAVE=" & ChiaveRiga
            Dim DBComm As OdbcCommand = Nothing

            ' The command is enlisted in the transaction only when one is given, since a command
            ' on a connection with a pending local transaction must carry it.
            If DBdataTran Is Nothing Then
                DBComm = New OdbcCommand(Selezione, DBdata)
            Else
                DBComm = New OdbcCommand(Selezione, DBdata, DBdataTran)
            End If

            Dim DBDad As OdbcDataAdapter = New OdbcDataAdapter(DBComm)
            Dim DTDati As DataTable = New DataTable
            DBDad.Fill(DTDati)

            Dim RigheDati As IEnumerator(Of DataRow) = DTDati.Rows.GetEnumerator()
            ' Each row overwrites the previous result, so if several rows matched, the last one
            ' read is returned.
            Do While RigheDati.MoveNext()
                RigaCommessaCorrente = RiempiStrutturaRigaCommessa(RigheDati)
            Loop

            Return RigaCommessaCorrente
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens a connection without a transaction, reads every row of the job and closes it; returns
    ''' Nothing on error.
    ''' </summary>
    Function RecuperaRigheCommessa(ByVal CodiceCommessa As String, Optional ByVal CostiPuntuali As Boolean = False) As ArrayList
        Dim DBData As New OdbcConnection

        Try
            ' *** Settaggio della stringa di connessione al database
            DBData.ConnectionString = Login.DBAziendaString
            ' ** Avvio della connessione al database
            DBData.Open()
            Dim DBDataTran As OdbcTransaction = Nothing
            Dim Ritorno As ArrayList = RecuperaRigheCommessa(DBData, DBDataTran, CodiceCommessa, CostiPuntuali)
            ' *** Chiusura della connessione
            DBData.Close()

            Return Ritorno

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Convenience overload for a caller with an open connection and no transaction; CostiPuntuali
    ''' is passed through unchanged.
    ''' </summary>
    Function RecuperaRigheCommessa(ByRef DBdata As OdbcConnection, ByVal CodiceCommessa As String, Optional ByVal CostiPuntuali As Boolean = False) As ArrayList
        Try
            Return RecuperaRigheCommessa(DBdata, Nothing, CodiceCommessa, CostiPuntuali)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns an ArrayList of RigaCommessa ordered by CODICEPRODOTTO: empty if the job has no
    ''' rows, Nothing on error.
    ''' </summary>
    Function RecuperaRigheCommessa(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceCommessa As String, Optional ByVal CostiPuntuali As Boolean = False) As ArrayList
        Try
            Dim Ritorno As New ArrayList

            ' The source table is chosen by TabellaRighe from CostiPuntuali. The job code is
            ' passed through Utility.ValidateString for SQL before being placed between quotes,
            ' and & "" turns a Nothing code into empty text.
            Dim Selezione As String = "SELECT * FROM " & TabellaRighe(CostiPuntuali) & " WHERE CODICECOMMESSA='" & Utility.ValidateString(CodiceCommessa & "", TelnoVan.TelnoVan.MatchType.Sql) & "' ORDER BY CODICEPRODOTTO"
            Dim DBComm As OdbcCommand = Nothing

            If DBdataTran Is Nothing Then
                DBComm = New OdbcCommand(Selezione, DBdata)
            Else
                DBComm = New OdbcCommand(Selezione, DBdata, DBdataTran)
            End If

            Dim DBDad As OdbcDataAdapter = New OdbcDataAdapter(DBComm)
            Dim DTDati As DataTable = New DataTable
            DBDad.Fill(DTDati)

            Dim RigheDati As IEnumerator(Of DataRow) = DTDati.Rows.GetEnumerator()
            Do While RigheDati.MoveNext()
                ' RiempiStrutturaRigaCommessa returns Nothing for a row it cannot map, and that
                ' Nothing is added as is, so the list can hold Nothing entries.
                Ritorno.Add(RiempiStrutturaRigaCommessa(RigheDati))
            Loop

            Return Ritorno

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Inserts one job row in its own transaction by handing every argument, in the same order, to
    ''' the overload that takes a connection and transaction.
    ''' </summary>
    Function InserisciRigaCommessa(ByVal CodiceCommessa As String, _
                              ByVal CodiceProdotto As String, _
                              ByVal Quantita As Decimal, _
                              ByVal DescrizioneProdotto As String, _
                              ByVal UnitaMisura As String, _
                              ByVal Materiale As String, _
                              ByVal Marca As String, _
                              ByVal Dimensioni As String, _
                              ByVal CodiceCommerciale As String, _
                              ByVal PresenzaFigli As Boolean, _
                              ByVal Livello As Integer, _
                              ByVal CodiceCompleto As String, _
                              ByVal QuantitaInCommessa As Double, _
                              ByVal QuantitaInOrdineAcquisto As Double, _
                              ByVal QuantitaInOrdineContoLavoro As Double, _
                              ByVal QuantitaInAllestimento As Double, _
                              ByVal QuantitaInLavorazione As Double, _
                              ByVal QuantitaImpegnataPerContoLavoro As Double, _
                              ByVal QuantitaImpegnataPerProduzione As Double, _
                              ByVal QuantitaInOrdineAcquistoInTransito As Double, _
                              ByVal QuantitaInOrdineContoLavoroInTransito As Double, _
                              ByVal QuantitaUtilizzata As Double, _
                              ByVal DataConsegna As Integer, _
                              ByVal ChiaveOrdine As Integer, _
                              ByVal TipoOrdine As TelnoVan.TelnoVan.TipoOrdine, _
                              ByVal NumeroOrdine As String, _
                              ByVal DataOrdine As Integer, _
                              ByVal CodiceFornitore As String, _
                              ByVal DescrizioneFornitore As String, _
                              ByVal CostoAcquisti As Double, _
                              ByVal CostoContoLavoro As Double, _
                              ByVal CostoProduzione As Double, _
                              ByVal CostoMateriale As Double, _
                              ByVal TotaleCostoProprio As Double, _
                              ByVal CostoDerivatoAcquisti As Double, _
                              ByVal CostoDerivatoContoLavoro As Double, _
                              ByVal CostoDerivatoProduzione As Double, _
                              ByVal CostoDerivatoMateriale As Double, _
                              ByVal TotaleCostoDerivato As Double _
                              ) As Boolean

        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            ' *** Settaggio della stringa di connessione al database
            DBData.ConnectionString = Login.DBAziendaString
            ' ** Avvio della connessione al database
            DBData.Open()
            ' *** Avvio della transazione
            DBDataTran = DBData.BeginTransaction()

            ' The argument order must match the inner overload exactly. Many neighbouring
            ' parameters share a type (Double or String), so a swapped pair would still compile
            ' and store values in the wrong columns.
            If Not InserisciRigaCommessa(DBData, DBDataTran, CodiceCommessa, _
                      CodiceProdotto, Quantita, DescrizioneProdotto, UnitaMisura, Materiale, _
                      Marca, Dimensioni, CodiceCommerciale, PresenzaFigli, Livello, CodiceCompleto, QuantitaInCommessa, _
                      QuantitaInOrdineAcquisto, QuantitaInOrdineContoLavoro, _
                      QuantitaInAllestimento, QuantitaInLavorazione, _
                      QuantitaImpegnataPerContoLavoro, QuantitaImpegnataPerProduzione, _
                      QuantitaInOrdineAcquistoInTransito, QuantitaInOrdineContoLavoroInTransito, QuantitaUtilizzata, DataConsegna, ChiaveOrdine, TipoOrdine, NumeroOrdine, DataOrdine, CodiceFornitore, DescrizioneFornitore, _
                      CostoAcquisti, CostoContoLavoro, CostoProduzione, CostoMateriale, TotaleCostoProprio, _
                      CostoDerivatoAcquisti, CostoDerivatoContoLavoro, CostoDerivatoProduzione, CostoDerivatoMateriale, TotaleCostoDerivato) Then
                Throw New Exception("er_InserisciRigaCommessa")
            End If

            DBDataTran.Commit()
            DBData.Close()

            Return True

        Catch ex As Exception
            ' Here the error is logged before the rollback, the reverse of the other wrappers; the
            ' caller still receives False.
            Utility.LogRecord(ex, Login.Utente)

            If DBDataTran IsNot Nothing Then
                DBDataTran.Rollback()
            End If

            Return False
        Finally
            ' Closes only when the state is Open, whereas the other wrappers close whenever the
            ' state is not Closed.
            If DBData.State = ConnectionState.Open Then
                DBData.Close()
            End If
        End Try
    End Function

#End Region

End Class
