' Manages the reference records attached to sales delivery-note (DDT) rows in the
' dt_ddtven_rows_ref table. It can update one reference, work out and insert the reference for a
' row together with the notes carried over from it, and delete either every reference of a row or
' a single one; a lock-check entry point follows. Most operations come in three overloads. The
' first opens its own connection from Login.DBAziendaString and starts a transaction, the second
' takes an open connection and starts its own transaction, and the third takes both and does the
' real work without committing. The outer layers commit, roll back and close only what they
' themselves opened. Every method catches its exceptions, logs them through Utility.LogRecord and
' reports failure as False or as an empty Hashtable.
Imports System.Data.Odbc
Imports TelnoVan
Imports Ionic.Zip

Partial Public Class FunzioniDDTVendita

#Region "References"

    ''' <summary>
    ''' Modifica una referenza di una riga
    ''' </summary>
    Public Function ModificaReferenzaRiga(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveReferenza As Integer, ByVal Codice As String, _
                                          ByVal Descrizione As String, ByVal Etichette As String, ByVal DescrizioneAggiuntiva As String) As Boolean
        ' Works only inside the caller's transaction and never commits or rolls back; on failure
        ' it returns False and leaves the rollback to whoever owns DBdataTran.
        Try

            'Eseguo update
            Dim Sql As String = "UPDATE dt_ddtven_rows_ref SET"
            ' The timestamp comes from the database itself, while user and program are bound
            ' through the two ? placeholders below instead of being concatenated.
            Sql += " PWDATA=CURRENT_TIMESTAMP,"
            Sql += " PWUTENTE=?,"
            Sql += " PWPROGRAMMA=?,"
            ' Each text value goes through Utility.ValidateString with VALIDATE_STRICT before it
            ' is placed between single quotes in the statement.
            Sql += " CODEREFPROD='" & Utility.ValidateString(Codice, TelnoVan.TelnoVan.MatchType.VALIDATE_STRICT) & "',"
            Sql += " DESCREFPROD='" & Utility.ValidateString(Descrizione, TelnoVan.TelnoVan.MatchType.VALIDATE_STRICT) & "',"
            Sql += " ETICHETTE= '" & Utility.ValidateString(Etichette, TelnoVan.TelnoVan.MatchType.VALIDATE_STRICT) & "',"
            Sql += " DESCRIZIONEAGGIUNTIVA= '" & Utility.ValidateString(DescrizioneAggiuntiva, TelnoVan.TelnoVan.MatchType.VALIDATE_STRICT) & "'"
            ' ChiaveReferenza is an Integer and is concatenated directly as the row key; for
            ' example 42 produces "WHERE CHIAVE=42".
            Sql += " WHERE CHIAVE=" & ChiaveReferenza
            Dim cmd As New OdbcCommand(Sql, DBdata, DBdataTran)
            ' ODBC placeholders are positional, so these two parameters must be added in the same
            ' order as PWUTENTE and PWPROGRAMMA appear in the SQL; the names are only labels. A
            ' Nothing user or application name is sent as an empty string.
            cmd.Parameters.AddWithValue("@PWUTENTE", If(Login.Utente, ""))
            cmd.Parameters.AddWithValue("@PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))
            ' Exactly one row must change: a key that matches no row (result 0), or any other
            ' count, is turned into an exception, which is caught below and reported as False.
            If cmd.ExecuteNonQuery <> 1 Then Throw New Exception("er_ModificaReferenzeRiga_" & ChiaveReferenza)

            'Restituisco il risultato
            Return True

        Catch ex As Exception

            'Loggo l'errore
            Utility.LogRecord(ex, Login.Utente)
            ' The exception stops here, so callers can only see the failure through the False
            ' return and must roll back themselves.
            Return False

        End Try
    End Function

    'Calcola tutte le referenze per l'elemento e il prodotto scelti
    Public Function CalcolaReferenzeRiga(ByVal CodiceProdotto As String, _
                                         ByVal ChiaveDDT As Integer, _
                                         ByVal ChiaveRigaDDT As Integer, _
                                         ByVal CodiceElemento As String, _
                                         ByVal DataValidita As Integer, _
                                         ByVal ChiaveRigaOrdine As Integer) As Boolean
        ' Outermost overload: it owns both the connection and the transaction, so it alone
        ' commits, rolls back and closes them.
        Dim DBData As New OdbcConnection
        ' Starts as Nothing so the Catch block can tell when the failure came before the
        ' transaction existed (for example in Open) and skip the rollback.
        Dim DBDataTran As OdbcTransaction = Nothing

        ' Any False from the inner overload is turned into an exception so that a single Catch
        ' path handles both thrown and reported failures.
        Try

            'Recupero la connessione al database dati
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            'Inizio la transazione
            DBDataTran = DBData.BeginTransaction()

            'Eseguo
            If CalcolaReferenzeRiga(DBData, DBDataTran, CodiceProdotto, ChiaveDDT, ChiaveRigaDDT, CodiceElemento, _
                                    DataValidita, ChiaveRigaOrdine) = False Then Throw New Exception("er_CalcolaReferenzeRiga")

            'Processo i dati
            DBDataTran.Commit()
            ' Closing here after the commit is paired with the Finally check, which closes only if
            ' the state is not already Closed, so the connection is released on both success and
            ' failure.
            DBData.Close()

            'Restituisco il risultato
            Return True

        Catch ex As Exception

            'Annullo la transazione
            If DBDataTran IsNot Nothing Then
                ' Undoes every write made by the inner overloads, including a reference row that
                ' was already inserted before a later note insertion failed.
                DBDataTran.Rollback()
            End If

            'Loggo l'errore
            Utility.LogRecord(ex, Login.Utente)
            ' Callers only get False; the detail is in the logged exception.
            Return False

        Finally

            'Chiudo la connessione al database dati
            If DBData.State <> ConnectionState.Closed Then DBData.Close()

        End Try
    End Function
    'Calcola tutte le referenze per l'elemento e il prodotto scelti
    Public Function CalcolaReferenzeRiga(ByRef DBdata As OdbcConnection, _
                                         ByVal CodiceProdotto As String, _
                                         ByVal ChiaveDDT As Integer, _
                                         ByVal ChiaveRigaDDT As Integer, _
                                         ByVal CodiceElemento As String, _
                                         ByVal DataValidita As Integer, _
                                         ByVal ChiaveRigaOrdine As Integer) As Boolean
        ' Middle overload: the caller supplies the connection, which must already be open,
        ' otherwise BeginTransaction fails and False is returned. This method begins and ends its
        ' own transaction but never closes the connection.
        Dim DBDataTran As OdbcTransaction = Nothing

        ' A caller that already holds a transaction on DBdata should use the overload taking
        ' DBdataTran instead of this one.
        Try

            'Inizio la transazione
            DBDataTran = DBdata.BeginTransaction()

            'Eseguo
            If CalcolaReferenzeRiga(DBdata, DBDataTran, CodiceProdotto, ChiaveDDT, ChiaveRigaDDT, _
                                    CodiceElemento, DataValidita, ChiaveRigaOrdine) = False Then Throw New Exception("er_CalcolaReferenzeRiga")

            'Processo i dati
            DBDataTran.Commit()

            'Restituisco il risultato
            Return True

        Catch ex As Exception

            'Annullo la transazione
            If DBDataTran IsNot Nothing Then
                ' Rolls back everything the inner overload wrote; the caller's connection stays
                ' open.
                DBDataTran.Rollback()
            End If

            'Loggo l'errore
            Utility.LogRecord(ex, Login.Utente)
            Return False

        End Try
    End Function
    ''' <summary>
    ''' Resolves CodiceElemento into the element's master record, then hands it to the overload that
    ''' takes the resolved AnagraficaElementi; it joins the caller's transaction and does not
    ''' commit.
    ''' </summary>
    Public Function CalcolaReferenzeRiga(ByRef DBdata As OdbcConnection, _
                                         ByRef DBdataTran As OdbcTransaction, _
                                         ByVal CodiceProdotto As String, _
                                         ByVal ChiaveDDT As Integer, _
                                         ByVal ChiaveRigaDDT As Integer, _
                                         ByVal CodiceElemento As String, _
                                         ByVal DataValidita As Integer, _
                                         ByVal ChiaveRigaOrdine As Integer) As Boolean

        Try

            'Recupero i dati dell'elemento
            Dim objElementi As New PWKernel.FunzioniElementi(Login)
            ' Loads the element with address retrieval set to NonRecuperare and all five Boolean
            ' options False; here only Codice is checked, and the whole object is passed on to the
            ' product reference lookup.
            Dim objEntita As FunzioniElementi.AnagraficaElementi = objElementi.PrelevaAnagraficaElementi(DBdata, DBdataTran, CodiceElemento, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, False, False, False, False)
            ' An unknown element is detected by a blank Codice rather than by an error; Trim also
            ' turns Nothing into "", so a missing code counts as failure before anything is
            ' written.
            If Trim(objEntita.Codice) = "" Then Throw New Exception("er_objEnti_" & CodiceElemento)

            'Eseguo
            If CalcolaReferenzeRiga(DBdata, DBdataTran, CodiceProdotto, ChiaveDDT, ChiaveRigaDDT, objEntita, DataValidita, ChiaveRigaOrdine) = False Then Throw New Exception("er_calcRef_" & ChiaveRigaDDT)

            'Restituisco il risultato
            Return True

        Catch ex As Exception

            'Loggo l'errore
            Utility.LogRecord(ex, Login.Utente)
            ' The error is logged and reported as False, so the wrapper above rolls back.
            Return False

        End Try
    End Function
    ''' <summary>
    ''' Core overload. The reference written for the row comes from the linked sales order line when
    ''' that line has one; otherwise it comes from the product's customer references for objEntita
    ''' at DataValidita. In both cases notes are copied from the product's first reference. It runs
    ''' inside the caller's transaction and does not commit.
    ''' </summary>
    Public Function CalcolaReferenzeRiga(ByRef DBdata As OdbcConnection, _
                                         ByRef DBdataTran As OdbcTransaction, _
                                         ByVal CodiceProdotto As String, _
                                         ByVal ChiaveDDT As Integer, _
                                         ByVal ChiaveRigaDDT As Integer, _
                                         ByVal objEntita As FunzioniElementi.AnagraficaElementi, _
                                         ByVal DataValidita As Integer, _
                                         ByVal ChiaveRigaOrdine As Integer) As Boolean
        Try

            'Eseguo un controllo
            Dim objProdotti As FunzioniProdotti = New FunzioniProdotti(Login)
            ' Empty strings stand for "no reference taken from the order"; the test on
            ' CodiceReferenza below chooses the branch from them.
            Dim CodiceReferenza As String = ""
            Dim DescrizioneReferenza As String = ""
            Dim Etichette As String = ""
            Dim DescrizioneAggiuntiva As String = ""
            ' Only a positive order-line key is looked up; 0, a row not linked to an order, goes
            ' straight to the product-based branch.
            If ChiaveRigaOrdine > 0 Then
                Dim objFunzionidOV As New FunzioniOrdiniVendita(Login)

                Dim objReferenza As FunzioniOrdiniVendita.ReferenzaRiga = objFunzionidOV.RecuperaReferenzaRiga(DBdata, DBdataTran, ChiaveRigaOrdine)
                ' A Chiave of 0 or less means the order line has no reference, so the four values
                ' stay empty.
                If objReferenza.Chiave > 0 Then
                    CodiceReferenza = objReferenza.CodiceReferenza
                    DescrizioneReferenza = objReferenza.DescrizioneReferenza
                    Etichette = objReferenza.Etichette
                    DescrizioneAggiuntiva = objReferenza.DescrizioneAggiuntiva
                End If
            End If
            ' Example: ChiaveRigaOrdine = 57 whose reference has Chiave 9 and a non-empty code
            ' takes this branch; ChiaveRigaOrdine = 0, or an order reference with an empty code,
            ' goes to Else.
            If CodiceReferenza <> "" Then

                'Inserisco la referenza
                If InserisciReferenzaRiga(DBdata, DBdataTran, ChiaveDDT, ChiaveRigaDDT, _
                                          CodiceReferenza, DescrizioneReferenza, Etichette, DescrizioneAggiuntiva) = False Then Throw New Exception("Er_CalcolaReferenzeRiga_" & ChiaveRigaDDT)

                'Eseguo l'inserimento delle note riportate nelle offerte o trasferite da essi
                ' Queste note sono quelle che sono identificate nella tabella della referenza alla tiplogia
                ' di nota da inserire sui documenti di ctipologia DDT


                Dim Referenze As System.Collections.ArrayList = _
                        objProdotti.CalcolaReferenza(DBdata, DBdataTran, CodiceProdotto, objEntita, FunzioniProdotti.TipoReferenza.Cliente, DataValidita)
                ' In this branch the product references only supply the notes to copy, because the
                ' reference row was already written from the order data. An empty list copies no
                ' notes, and a Nothing list makes For Each throw, which ends in a False return.
                For Each Referenza As FunzioniProdotti.ReferenzaProdotto In Referenze

                    Dim ListaNote As System.Collections.ArrayList = objProdotti.RecuperaListaNoteReferenza(DBdata, DBdataTran, _
                            Referenza.Chiave)
                    ' A Nothing note list is treated as a lookup failure, while an empty list
                    ' simply copies nothing.
                    If ListaNote Is Nothing Then Throw New Exception("er_RecuperaListaNoteReferenza_" & Referenza.Chiave)

                    For Each objNota As FunzioniProdotti.NoteReferenzaProdotto In ListaNote
                        ' In this branch, reached only through an order line, a note is copied
                        ' only if it is flagged for sales DDTs and for neither sales offers nor
                        ' sales orders. For example, a note flagged for both DDTs and orders is
                        ' skipped. Of the two Boolean arguments, the first is True when the DDT
                        ' flag is Incondizionatamente and the second when the invoice flag is
                        ' anything but No.
                        If objNota.RiportaSuDDTVendita <> 0 AndAlso objNota.RiportaSuOffertaVendita = 0 AndAlso objNota.RiportaSuOrdineVendita = 0 Then

                            'Devo fare la copia, quindi verifico il tipo di destinazione della nota e procedo
                            If InserisciNotaRigaDDT(DBdata, DBdataTran, _
                                                    ChiaveRigaDDT, ChiaveDDT, _
                                                    objNota.Nota, objNota.TipoNota, _
                                                    objNota.RiportaSuDDTVendita = TelnoVan.TelnoVan.TipoRiportoNota.Incondizionatamente, _
                                                    objNota.RiportaSuFattureVendita <> TelnoVan.TelnoVan.TipoRiportoNota.No) = False Then

                                ' One failed note insertion aborts the whole calculation; the
                                ' owning transaction then also discards the reference row inserted
                                ' above.
                                Throw New Exception("er_InserisciNotaRigaDDT_" & objNota.Chiave)

                            End If

                        End If
                    Next objNota

                    ' Leaves the loop after its first pass, so only the first element of Referenze
                    ' is used.
                    Exit For    'Leggo solo la referenza principale

                Next
            Else

                'Eseguo l'inserimento delle note riportate
                Dim Referenze As System.Collections.ArrayList = _
                            objProdotti.CalcolaReferenza(DBdata, DBdataTran, CodiceProdotto, objEntita, FunzioniProdotti.TipoReferenza.Cliente, DataValidita)
                ' Here the product references drive both the reference row and its notes. With an
                ' empty list the row gets no reference at all, and the method still returns True.
                For Each Referenza As FunzioniProdotti.ReferenzaProdotto In Referenze

                    'Inserisco la referenza
                    If InserisciReferenzaRiga(DBdata, DBdataTran, ChiaveDDT, ChiaveRigaDDT, _
                                              Referenza.CodiceReferenzaProdotto, Referenza.DescrizioneReferenzaProdotto, Referenza.Etichette, Referenza.DescrizioneAggiuntiva) = False Then Throw New Exception("Er_CalcolaReferenzeRiga_" & ChiaveRigaDDT)

                    'Eseguo l'inserimento delle note riportate nelle offerte o trasferite da essi
                    ' Queste note sono quelle che sono identificate nella tabella della referenza alla tiplogia
                    ' di nota da inserire sui documenti di ctipologia DDT
                    Dim ListaNote As System.Collections.ArrayList = objProdotti.RecuperaListaNoteReferenza(DBdata, DBdataTran, _
                            Referenza.Chiave)
                    ' Same rule as in the order branch: Nothing is a failure, an empty list is
                    ' not.
                    If ListaNote Is Nothing Then Throw New Exception("er_RecuperaListaNoteReferenza_" & Referenza.Chiave)

                    For Each objNota As FunzioniProdotti.NoteReferenzaProdotto In ListaNote

                        'Devo fare la copia, quindi verifico il tipo di destinazione della nota e procedo
                        With objNota
                            ' Any non-zero RiportaSuDDTVendita passes; unlike the order branch,
                            ' the offer and order flags are not checked.
                            If .RiportaSuDDTVendita Then

                                'Devo fare la copia, quindi verifico il tipo di destinazione della nota e procedo
                                If InserisciNotaRigaDDT(DBdata, DBdataTran, _
                                                        ChiaveRigaDDT, ChiaveDDT, _
                                                        .Nota, .TipoNota, _
                                                        .RiportaSuDDTVendita = TelnoVan.TelnoVan.TipoRiportoNota.Incondizionatamente, _
                                                        .RiportaSuFattureVendita <> TelnoVan.TelnoVan.TipoRiportoNota.No) = False Then

                                    ' As above, the failure propagates and the owning transaction
                                    ' discards the reference row just inserted.
                                    Throw New Exception("er_InserisciNotaRigaDDT_" & .Chiave)

                                End If

                            End If
                        End With

                    Next objNota

                    ' Only the first reference is processed, so in either branch at most one
                    ' reference row is inserted per call.
                    Exit For    'Leggo solo la referenza principale

                Next
            End If

            'Restituisco il risultato
            Return True

        Catch ex As Exception

            'Loggo l'errore
            Utility.LogRecord(ex, Login.Utente)
            ' Both branches report errors as False; the inserts already made are left for the
            ' transaction owner to roll back.
            Return False

        End Try
    End Function

    'Elimina tutte le referenze associate ad una riga
    Public Function EliminaReferenzeRiga(ByVal ChiaveRigaDDT As Integer) As Boolean
        ' Same ownership pattern as CalcolaReferenzeRiga: this overload opens, commits or rolls
        ' back, and closes everything itself.
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        ' Nothing is written before the transaction starts, so a failure in Open needs no
        ' rollback.
        Try

            'Recupero la connessione al database dati
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            'Inizio la transazione
            DBDataTran = DBData.BeginTransaction()

            'Eseguo
            If EliminaReferenzeRiga(DBData, DBDataTran, ChiaveRigaDDT) = False Then Throw New Exception("er_EliminaReferenzeRiga")

            'Processo i dati
            DBDataTran.Commit()
            ' The connection is closed right after the commit; the Finally block covers the
            ' failure paths.
            DBData.Close()

            'Restituisco il risultato
            Return True

        Catch ex As Exception

            'Annullo la transazione
            If DBDataTran IsNot Nothing Then
                ' Restores any reference rows already deleted in this transaction.
                DBDataTran.Rollback()
            End If

            'Loggo l'errore
            Utility.LogRecord(ex, Login.Utente)
            Return False

        Finally

            'Chiudo la connessione al database dati
            If DBData.State <> ConnectionState.Closed Then DBData.Close()

        End Try

    End Function
    ''' <summary>
    ''' Uses the caller's open connection but starts and commits its own transaction; a caller
    ''' already inside a transaction should call the three-argument overload.
    ''' </summary>
    Public Function EliminaReferenzeRiga(ByRef DBdata As OdbcConnection, ByVal ChiaveRigaDDT As Integer) As Boolean
        Dim DBdataTran As OdbcTransaction = Nothing

        Try

            'Inizio la transazione esterna
            DBdataTran = DBdata.BeginTransaction()

            'Eseguo
            If EliminaReferenzeRiga(DBdata, DBdataTran, ChiaveRigaDDT) = False Then Throw New Exception("er_EliminaReferenzeRiga")

            'Processo i dati
            DBdataTran.Commit()

            'Restituisco il risultato
            Return True

        Catch ex As Exception

            'Annullo la transazione
            If DBdataTran IsNot Nothing Then
                ' Rollback only; the connection belongs to the caller and stays open.
                DBdataTran.Rollback()
            End If

            'Loggo l'errore
            Utility.LogRecord(ex, Login.Utente)
            Return False

        End Try
    End Function
    ''' <summary>
    ''' Innermost overload: deletes within the caller's transaction and leaves the commit to it.
    ''' </summary>
    Public Function EliminaReferenzeRiga(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRigaDDT As Integer) As Boolean

        Try

            'Cancello il record
            Dim Chiavi As New System.Collections.Specialized.StringCollection
            ' The filter is on CHIAVERIGADDT, so every reference of the DDT row is removed, unlike
            ' EliminaReferenzaRiga, which filters on the reference's own CHIAVE.
            Chiavi.Add("CHIAVERIGADDT=" & ChiaveRigaDDT)
            ' Only a negative return value from DeleteRecord counts as failure, so a zero result,
            ' such as a row with no references, still returns True.
            If Utility.DeleteRecord(DBdata, DBdataTran, "dt_ddtven_rows_ref", Chiavi, True) < 0 Then Throw New Exception("er_EliminaReferenzeRiga_" & ChiaveRigaDDT)

            'Restituisco il risultato
            Return True

        Catch ex As Exception

            'Loggo l'errore
            Utility.LogRecord(ex, Login.Utente)
            ' False tells the wrapper to roll back.
            Return False

        End Try
    End Function

    'Cancella solo la referenza che viene indicata
    Public Function EliminaReferenzaRiga(ByVal ChiaveReferenza As Integer) As Boolean
        ' Deletes a single reference by its own key, using the same three-layer connection and
        ' transaction handling as EliminaReferenzeRiga.
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try

            'Recupero la connessione al database dati
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            'Inizio la transazione
            DBDataTran = DBData.BeginTransaction()

            'Eseguo
            If EliminaReferenzaRiga(DBData, DBDataTran, ChiaveReferenza) = False Then Throw New Exception("er_EliminaReferenzaRiga")

            'Processo i dati
            DBDataTran.Commit()
            ' Closed right after the commit; Finally closes it on the failure paths.
            DBData.Close()

            'Restituisco il risultato
            Return True

        Catch ex As Exception

            'Annullo la transazione
            If DBDataTran IsNot Nothing Then
                ' Rollback restores the reference if the delete had already run.
                DBDataTran.Rollback()
            End If

            'Loggo l'errore
            Utility.LogRecord(ex, Login.Utente)
            Return False

        Finally

            'Chiudo la connessione al database dati
            If DBData.State <> ConnectionState.Closed Then DBData.Close()

        End Try

    End Function
    ''' <summary>
    ''' The caller's open connection is used, and a transaction is started and committed here; the
    ''' connection is not closed.
    ''' </summary>
    Public Function EliminaReferenzaRiga(ByRef DBdata As OdbcConnection, ByVal ChiaveReferenza As Integer) As Boolean
        Dim DBDataTran As OdbcTransaction = Nothing

        Try

            'Inizio la transazione
            DBDataTran = DBdata.BeginTransaction()

            'Eseguo
            If EliminaReferenzaRiga(DBdata, DBDataTran, ChiaveReferenza) = False Then Throw New Exception("er_EliminaReferenzaRiga")

            'Processo i dati
            DBDataTran.Commit()

            'Restituisco il risultato
            Return True

        Catch ex As Exception

            'Annullo la transazione
            If DBDataTran IsNot Nothing Then
                ' Rolls back only this method's own transaction.
                DBDataTran.Rollback()
            End If

            'Loggo l'errore
            Utility.LogRecord(ex, Login.Utente)
            Return False

        End Try
    End Function
    ''' <summary>
    ''' Innermost overload working inside the caller's transaction.
    ''' </summary>
    Public Function EliminaReferenzaRiga(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveReferenza As Integer) As Boolean

        Try

            'Cancello il record
            Dim Chiavi As New System.Collections.Specialized.StringCollection
            ' The filter is on CHIAVE, the primary key of the reference row, so at most the one
            ' indicated reference is affected.
            Chiavi.Add("CHIAVE=" & ChiaveReferenza)
            ' As with the row-wide delete, only a negative DeleteRecord result counts as failure;
            ' a key that no longer exists is accepted.
            If Utility.DeleteRecord(DBdata, DBdataTran, "dt_ddtven_rows_ref", Chiavi, True) < 0 Then Throw New Exception("er_EliminaReferenzaRiga_" & ChiaveReferenza)

            'Restituisco il risultato
            Return True

        Catch ex As Exception

            'Loggo l'errore
            Utility.LogRecord(ex, Login.Utente)
            ' False reaches the wrappers, which roll back.
            Return False

        End Try
    End Function

#End Region

    'Funzione richiamata per verificare che non ci siano blocchi sui record
    Public Function ControllaBlocchi(ByVal Azione As String, _
                                     ByVal Elemento As String, _
                                     ByVal Causale As String, _
                                     ByVal Magazzino As String, _
                                     ByVal Valuta As String, _
                                     ByVal Prodotto As String, _
                                     ByVal ChiaveRigaDDT As Integer, _
                                     ByVal ChiaveRigaOrdine As Integer, _
                                     ByVal ListaChiaviRigheAllestimento As String, _
                                     ByVal ChiaveTestataDDT As Integer, _
                                     ByVal ChiaveTestataOrdine As Integer, _
                                     ByVal ChiaveTestataAllestimento As Integer, _
                                     ByVal ReqTipoRiga As String, _
                                     ByVal Quantita As Decimal, _
                                     ByVal ValoreDaAggiungere As Decimal) As System.Collections.Hashtable

        'Collegamento al database dati
        Dim DBdata As New OdbcConnection
        ' Result starts as an empty Hashtable, so if an exception is thrown the caller receives an
        ' empty table rather than Nothing.
        Dim Result As New System.Collections.Hashtable
        Try

            'Apro il database
            DBdata.ConnectionString = Login.DBAziendaString
            ' A connection is opened but no transaction: objTran stays Nothing, and the check runs
            ' without one.
            DBdata.Open()

            'Eseguo
            Dim objTran As OdbcTransaction = Nothing
            ' Delegates to the overload that also takes a transaction argument; this wrapper only
            ' adds opening and closing the connection.
            Result = ControllaBlocchi(DBdata, objTran, Azione, Elemento, Causale, Magazzino, Valuta, Prodotto, _
                                      ChiaveRigaDDT, ChiaveRigaOrdine, ListaChiaviRigheAllestimento, ChiaveTestataDDT, _
                                      ChiaveTestataOrdine, ChiaveTestataAllestimento, ReqTipoRiga, Quantita, ValoreDaAggiungere)

            'Chiudo il database
            DBdata.Close()

            'Imposto il risultato
            Return Result

        Catch ex As Exception

            'Loggo l'errore
            Utility.LogRecord(ex, Login.Utente)
            ' Returns the still-empty table created above, after logging.
            Return Result

        Finally

            'Chiudo il database se ancora aperto
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()

        End Try
    End Function
    ''' <summary>
    ''' For callers that already have an open connection: it passes Nothing as the transaction and
    ''' leaves the connection open.
    ''' </summary>
    Public Function ControllaBlocchi(ByRef DBData As OdbcConnection, _
                                     ByVal Azione As String, _
                                     ByVal Elemento As String, _
                                     ByVal Causale As String, _
                                     ByVal Magazzino As String, _
                                     ByVal Valuta As String, _
                                     ByVal Prodotto As String, _
                                     ByVal ChiaveRigaDDT As Integer, _
                                     ByVal ChiaveRigaOrdine As Integer, _
                                     ByVal ListaChiaviRigheAllestimento As String, _
                                     ByVal ChiaveTestataDDT As Integer, _
                                     ByVal ChiaveTestataOrdine As Integer, _
                                     ByVal ChiaveTestataAllestimento As Integer, _
                                     ByVal ReqTipoRiga As String, _
                                     ByVal Quantita As Decimal, _
                                     ByVal ValoreDaAggiungere As Decimal) As System.Collections.Hashtable

        ' Empty by default so that an exception yields an empty table instead of Nothing.
        Dim Result As New System.Collections.Hashtable
        Try

            'Eseguo
            Result = ControllaBlocchi(DBData, Nothing, Azione, Elemento, Causale, Magazzino, Valuta, Prodotto, _
                                      ChiaveRigaDDT, ChiaveRigaOrdine, ListaChiaviRigheAllestimento, ChiaveTestataDDT, _
                                      ChiaveTestataOrdine, ChiaveTestataAllestimento, ReqTipoRiga, Quantita, ValoreDaAggiungere)

            'Imposto il risultato
            Return Result

        Catch ex As Exception

            'Loggo l'errore
            Utility.LogRecord(ex, Login.Utente)
            ' Failure is visible to the caller only as the empty table; the details are in the
            ' log.
            Return Result

        End Try
    End Function

End Class
