' Adds four groups of operations to the partial class: a notification listing stock shortfalls for
' a DDT, deletion of the warnings tied to linked ORDINECONTOLAVORO orders, note handling for
' in-transit rows in dt_ddttra_tran_note through FunzioniCommenti, and attachment reads and
' inserts on dt_ddttra_all. Most operations come in overloads. The one without a connection opens
' its own on Login.DBAziendaString, with a transaction when it writes, and commits or rolls back.
' The middle overload passes Nothing as the transaction, and the full overload does the work on
' the caller's connection. Errors are logged with Utility.LogRecord and turned into False or
' Nothing rather than rethrown.
Imports TelnoVan

Partial Public Class FunzioniDDTTrasporto


    ''' <summary>
    ''' Funzione di invio mail warning righe negativi. Durante il processo di scarico può accadere che alcune righe non abbiano la disponiblità necessaria,
    ''' a questo punto la procedura riduce (sul DDT) la quantità fino a quanto disponibile, e lascia qualla 0, a questo punto invia una mail di Warning
    ''' agli utenti specificati nella variabile Stuttura ListaParametri.
    ''' </summary>
    ''' <param name="ListaNegativi"></param>
    ''' <param name="ObjDDT"></param>
    ''' <param name="ListaParametri"></param>
    ''' <returns></returns>
    Public Function InserisciNotificaNegativi(ByRef DBDataRead As Odbc.OdbcConnection, ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal ListaNegativi As Hashtable, ByVal ObjDDT As TestataDDTTrasporto, ByVal ListaParametri As Generic.Dictionary(Of String, String)) As Boolean
        ' Each value of ListaNegativi is a semicolon-separated string of six fields: product code,
        ' warehouse, lot, available quantity, quantity taken and a signal-type key. One HTML text
        ' is built from all entries, and then the same title and text are inserted as a
        ' notification for every configured user. The connection and transaction parameters are
        ' not used by the body.
        Try

            Dim ListaWords As New Generic.Dictionary(Of String, String)
            ' Every lookup in this localized word list below falls back to the key itself, or to a
            ' plain built-in format, when the word is missing, so the text is still produced
            ' without a dictionary.
            ListaWords = Utility.GetDictionary(Login.Lingua, Login.RootPath & "\PWNET\Applications\GestioneDDTTrasporto\Dictionary", "application")

            Dim ObjFunz As New FunzioniPegasoWeb(Login)
            Dim CodiceProdotto As String = ""
            Dim Magazzino As String = ""
            Dim Lotto As String = ""
            Dim QtaDisp As Decimal = 0
            Dim QtaPrel As Decimal = 0
            Dim TipoSegnalazione As String = ""

            Dim Send As FunzioniPegasoWeb.SendMail = FunzioniPegasoWeb.SendMail.NonInviare
            ' Mail is requested only when the key exists and its text parses as a Boolean. A value
            ' such as "1" makes Boolean.Parse throw, which lands in the Catch, so the method
            ' returns False and sends nothing.
            If ListaParametri.ContainsKey("NEGATIVIDDT_INVIAMAIL") AndAlso Boolean.Parse(ListaParametri("NEGATIVIDDT_INVIAMAIL")) Then
                Send = FunzioniPegasoWeb.SendMail.DaInviare
            End If
            Dim Titolo As String = ""
            Dim Testo As String = ""

            If ListaWords.ContainsKey("titolonotificanegativi") Then
                Titolo = ListaWords("titolonotificanegativi")
            Else
                Titolo = "titolonotificanegativi"
            End If

            If ListaWords.ContainsKey("intestatazionenotificanegativi") Then
                ' The header template receives the DDT number through the %NUMERODDT% placeholder,
                ' and without a template the header is just the number.
                Testo = (ListaWords("intestatazionenotificanegativi")).Replace("%NUMERODDT%", ObjDDT.NumeroDDT)
            Else
                Testo = ObjDDT.NumeroDDT
            End If


            Testo &= "<BR><BR>"

            ' Hashtable enumeration order is not defined, so the rows in the message need not
            ' follow the order in which the entries were added.
            Dim d As IDictionaryEnumerator = ListaNegativi.GetEnumerator
            While d.MoveNext
                Dim item As DictionaryEntry = d.Current

                Dim FunzioneDaEsegure As String = CStr(item.Value)
                QtaDisp = 0
                QtaPrel = 0

                ' For example, "P1;M1;L7;3;5;neg" yields product P1, warehouse M1, lot L7,
                ' available 3, taken 5 and key neg. With fewer than six fields the Split index
                ' throws, and the method returns False before any notification is inserted.
                CodiceProdotto = FunzioneDaEsegure.Split(";")(0)
                Magazzino = FunzioneDaEsegure.Split(";")(1)
                Lotto = FunzioneDaEsegure.Split(";")(2)
                ' A quantity that does not parse aborts the whole notification, and the exception
                ' message carries the offending text so the log shows which value failed.
                If Not Decimal.TryParse(FunzioneDaEsegure.Split(";")(3), QtaDisp) Then
                    Throw New Exception("er_ParseDecial_QTADISP_" & FunzioneDaEsegure.Split(";")(3))
                End If
                If Not Decimal.TryParse(FunzioneDaEsegure.Split(";")(4), QtaPrel) Then
                    Throw New Exception("er_ParseDecial_QTAPREL_" & FunzioneDaEsegure.Split(";")(4))
                End If
                ' Math.Round on Decimal rounds half to even, so 2.345 becomes 2.34 and 2.355
                ' becomes 2.36.
                QtaDisp = Math.Round(QtaDisp, 2)
                QtaPrel = Math.Round(QtaPrel, 2)


                ' The sixth field is used as a dictionary key, so either its translation or the
                ' raw key appears in the row.
                If ListaWords.ContainsKey(FunzioneDaEsegure.Split(";")(5)) Then
                    TipoSegnalazione = ListaWords(FunzioneDaEsegure.Split(";")(5))
                Else
                    TipoSegnalazione = FunzioneDaEsegure.Split(";")(5)
                End If


                ' An empty or blank lot selects the template without the %NUMEROLOTTO%
                ' placeholder. The built-in fallback puts the taken quantity before the available
                ' one, so "P1;M1;L7;3;5;neg" renders as "P1 - M1 - L7 - 5/3".
                If If(Lotto, "").Trim <> "" Then
                    If ListaWords.ContainsKey("riganotificanegativilotti") Then
                        Testo &= ListaWords("riganotificanegativilotti").Replace("%CODICEPRODOTTO%", CodiceProdotto).Replace("%MAGAZZINO%", Magazzino).Replace("%NUMEROLOTTO%", Lotto).Replace("%QTADISP%", QtaDisp).Replace("%QTAPRE%", QtaPrel).Replace("%TIPOSEGNALAZIONE%", TipoSegnalazione)
                    Else
                        Testo &= CodiceProdotto & " - " & Magazzino & " - " & Lotto & " - " & QtaPrel & "/" & QtaDisp
                    End If
                Else
                    If ListaWords.ContainsKey("riganotificanegativinolotti") Then
                        Testo &= ListaWords("riganotificanegativinolotti").Replace("%CODICEPRODOTTO%", CodiceProdotto).Replace("%MAGAZZINO%", Magazzino).Replace("%QTADISP%", QtaDisp).Replace("%QTAPRE%", QtaPrel).Replace("%TIPOSEGNALAZIONE%", TipoSegnalazione)
                    Else
                        Testo &= CodiceProdotto & " - " & Magazzino & " - " & QtaPrel & "/" & QtaDisp
                    End If
                End If

                ' Each row ends with a line break, so the message has one line per entry under the
                ' header.
                Testo &= "<BR>"
            End While

            ' Recipients are a comma-separated list. Entries are passed as split, without
            ' trimming, and a missing or blank setting skips insertion entirely while still
            ' returning True.
            If ListaParametri.ContainsKey("UTENTINOTIFICANEGATIVI") AndAlso If(ListaParametri("UTENTINOTIFICANEGATIVI"), "").Trim <> "" Then

                For Each Utente As String In ListaParametri("UTENTINOTIFICANEGATIVI").Split(",")

                    Dim risultato As Integer
                    ' The notification is tied to the DDT key and to the current tab application.
                    ' A result of zero or less stops the loop at that user, so any later users in
                    ' the list are not notified and the method returns False.
                    risultato = ObjFunz.InserisciNotifica(Titolo, Testo, Utente, Date.Now, ObjDDT.Chiave, Login.ApplicazioneDelTab, "", Send, FunzioniPegasoWeb.TipoNotifica.Generica, False, False)
                    If risultato <= 0 Then
                        Throw New Exception("er_InserisciNotifica_negativo")
                    End If

                Next

            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Fuznzione di prelievo da ddt righe in transito degli specifici ordini di conto lavoro
    ''' </summary>
    ''' <param name="OrdiniContoLavoroLegati"></param>
    ''' <returns></returns>
    Private Function DaRigheInTransitoARigheDDT_SegnalazioniOrdiniContoLavoro(ByVal OrdiniContoLavoroLegati As ArrayList) As Boolean

        ' The connection and transaction are owned here and use Login.DBString, unlike the note
        ' and attachment methods, which use Login.DBAziendaString.
        Dim DBAzienda As New Odbc.OdbcConnection
        Dim DBAziendaTran As Odbc.OdbcTransaction = Nothing

        Try
            DBAzienda.ConnectionString = Login.DBString
            DBAzienda.Open()
            DBAziendaTran = DBAzienda.BeginTransaction

            Dim ObjFunz As New FunzioniSegnalazioni(Login)

            ' Each linked order key is turned into text to fetch its ORDINECONTOLAVORO warnings,
            ' and each warning is deleted inside one transaction. One failed delete therefore
            ' undoes the deletions already made for every order in the list.
            For Each OrdineCDL As Integer In OrdiniContoLavoroLegati
                Dim ColSegn As ArrayList = ObjFunz.PrelevaSegnalazioni(DBAzienda, DBAziendaTran, "ORDINECONTOLAVORO", CType(OrdineCDL, String))
                For Each Seg As FunzioniSegnalazioni.Segnalazione In ColSegn

                    If Not ObjFunz.EliminaSegnalazione(DBAzienda, DBAziendaTran, Seg.ChiaveSegnalazione) Then
                        Throw New Exception("er_EliminaSegnalazione")
                    End If

                Next
            Next

            DBAziendaTran.Commit()
            DBAzienda.Close()
            Return True
        Catch ex As Exception
            ' The transaction is Nothing when the failure came from opening the connection, so
            ' there is nothing to roll back in that case.
            If DBAziendaTran IsNot Nothing Then DBAziendaTran.Rollback()

            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' The connection is closed here when an exception left it open after a successful
            ' Open.
            If DBAzienda.State <> ConnectionState.Closed Then
                DBAzienda.Close()
            End If
        End Try

    End Function

#Region " NOTE RIGHE IN TRANSITO "


    ''' <summary>
    ''' Read-only use needs no transaction, so this overload opens its own connection, delegates
    ''' with Nothing as the transaction and closes it again.
    ''' </summary>
    Public Function PrelevaNoteRigaInTransito(ByVal ChiaveRiga As Integer, ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota) As ArrayList
        Dim DBdata As New Odbc.OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim Arr As ArrayList = PrelevaNoteRigaInTransito(DBdata, Nothing, ChiaveRiga, ModalitaRestituzione)
            DBdata.Close()
            Return Arr

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> System.Data.ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function


    ''' <summary>
    ''' Uses the caller's open connection without a transaction and leaves the connection open.
    ''' </summary>
    Public Function PrelevaNoteRigaInTransito(ByRef DBdata As Odbc.OdbcConnection, ByVal ChiaveRiga As Integer, ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota) As ArrayList
        Try
            Return PrelevaNoteRigaInTransito(DBdata, Nothing, ChiaveRiga, ModalitaRestituzione)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Selects all notes of one in-transit row by CHIAVERIGA, ordered by the DDT flag and then by
    ''' TIPONOTA. The result list comes from FunzioniCommenti.PrelevaNote, or Nothing on error.
    ''' </summary>
    Public Function PrelevaNoteRigaInTransito(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveRiga As Integer, ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota) As ArrayList
        Dim ColWhere As New Specialized.StringCollection
        ColWhere.Add("CHIAVERIGA=" & ChiaveRiga)
        Dim ColOrderBy As New Specialized.StringCollection
        ColOrderBy.Add("DDT")
        ColOrderBy.Add("TIPONOTA")

        Try
            Dim ObjCommenti As New FunzioniCommenti(Login)
            Return ObjCommenti.PrelevaNote(DBdata, DBdataTran, "dt_ddttra_tran_note", ModalitaRestituzione, ColWhere, ColOrderBy, True, "", "")
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Same connection handling as PrelevaNoteRigaInTransito, but it returns one note selected by
    ''' its own key.
    ''' </summary>
    Public Function RecuperaNotaRigaInTransito(ByVal ChiaveNota As Integer, ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota) As FunzioniCommenti.Nota
        Dim DBdata As New Odbc.OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim Causale As FunzioniCommenti.Nota = RecuperaNotaRigaInTransito(DBdata, ChiaveNota, ModalitaRestituzione)
            DBdata.Close()
            Return Causale
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> System.Data.ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function
    Public Function RecuperaNotaRigaInTransito(ByRef DBdata As Odbc.OdbcConnection, ByVal ChiaveNota As Integer, ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota) As FunzioniCommenti.Nota
        Try
            Return RecuperaNotaRigaInTransito(DBdata, Nothing, ChiaveNota, ModalitaRestituzione)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Filters on the note key CHIAVE rather than on the row key, so at most the single note with
    ''' that key is looked up.
    ''' </summary>
    Public Function RecuperaNotaRigaInTransito(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveNota As Integer, ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota) As FunzioniCommenti.Nota
        Dim ColWhere As New Specialized.StringCollection
        ColWhere.Add("CHIAVE=" & ChiaveNota)
        Dim ColOrderBy As New Specialized.StringCollection
        ColOrderBy.Add("DDT")
        ColOrderBy.Add("TIPONOTA")

        Try
            Dim ObjCommenti As New FunzioniCommenti(Login)
            Return ObjCommenti.PrelevaNota(DBdata, DBdataTran, "dt_ddttra_tran_note", ModalitaRestituzione, ColWhere, ColOrderBy, True, Nothing)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Opens a dedicated connection and transaction. The insert is committed only when the inner
    ''' overload returns True, and any failure rolls it back.
    ''' </summary>
    Public Function InserisciNotaRigaInTransito(ByVal ChiaveRiga As Integer, ByVal Nota As String, ByVal TipoNota As FunzioniCommenti.TipoNota, ByVal RiportaNotaSuDDT As Boolean) As Boolean
        Dim DBDest As New Odbc.OdbcConnection
        Dim DBDestTran As Odbc.OdbcTransaction = Nothing
        Try
            DBDest.ConnectionString = Login.DBAziendaString
            DBDest.Open()
            DBDestTran = DBDest.BeginTransaction

            If Not InserisciNotaRigaInTransito(DBDest, DBDestTran, ChiaveRiga, Nota, TipoNota, RiportaNotaSuDDT) Then Throw New Exception("er_InserisciNotaRigaInTransito")

            DBDestTran.Commit()
            DBDest.Close()
            Return True
        Catch ex As Exception
            If DBDestTran IsNot Nothing Then DBDestTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBDest.State <> System.Data.ConnectionState.Closed Then
                DBDest.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Callers that pass their own connection and transaction keep control of commit and rollback,
    ''' and this overload only reports success.
    ''' </summary>
    Public Function InserisciNotaRigaInTransito(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveRiga As Integer, ByVal Nota As String, ByVal TipoNota As FunzioniCommenti.TipoNota, ByVal RiportaNotaSuDDT As Boolean) As Boolean
        Try
            Dim ObjCommenti As New FunzioniCommenti(Login)
            Dim Valori As New Hashtable
            Valori.Add("CHIAVERIGA", ChiaveRiga)
            ' The DDT flag is stored as the lowercase text "true" or "false", the same form
            ' ModificaNotaRigaInTransito writes.
            Valori.Add("DDT", CBool(RiportaNotaSuDDT).ToString.ToLower)
            ' The note type is stored as the enum's numeric value.
            Valori.Add("TIPONOTA", Integer.Parse(TipoNota))
            ' A returned value of zero or less from InserisciNuovoCommento is treated as failure.
            If ObjCommenti.InserisciNuovoCommento(DBdata, DBdataTran, "dt_ddttra_tran_note", Valori, Nota, True, "", False, "", False) <= 0 Then
                Throw New Exception("er_InserisciNuovoCommento")
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function


    Public Function ModificaNotaRigaInTransito(ByVal ChiaveNota As Integer, ByVal Nota As String, ByVal TipoNota As FunzioniCommenti.TipoNota, ByVal RiportaNotaSuDDT As Boolean) As Boolean
        Dim DBDest As New Odbc.OdbcConnection
        Dim DBDestTran As Odbc.OdbcTransaction = Nothing
        Try
            DBDest.ConnectionString = Login.DBAziendaString
            DBDest.Open()

            DBDestTran = DBDest.BeginTransaction

            If Not (ModificaNotaRigaInTransito(DBDest, DBDestTran, ChiaveNota, Nota, TipoNota, RiportaNotaSuDDT)) Then Throw New Exception("er_ModificaNotaRigaInTransito")

            DBDestTran.Commit()
            DBDest.Close()
            Return True
        Catch ex As Exception
            If DBDestTran IsNot Nothing Then DBDestTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBDest.State <> System.Data.ConnectionState.Closed Then
                DBDest.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' The extra columns are passed as ready SET fragments: DDT is quoted text ("DDT='true'") and
    ''' TIPONOTA is a bare number ("TIPONOTA=2"), matching the values InserisciNotaRigaInTransito
    ''' stores.
    ''' </summary>
    Public Function ModificaNotaRigaInTransito(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveNota As Integer, ByVal Nota As String, ByVal TipoNota As FunzioniCommenti.TipoNota, ByVal RiportaNotaSuDDT As Boolean) As Boolean
        Try
            Dim ObjCommenti As New FunzioniCommenti(Login)
            Dim Valori As New Specialized.StringCollection
            Valori.Add("DDT='" & CBool(RiportaNotaSuDDT).ToString.ToLower & "'")
            Valori.Add("TIPONOTA=" & Integer.Parse(TipoNota))

            If Not ObjCommenti.ModificaCommento(DBdata, DBdataTran, "dt_ddttra_tran_note", ChiaveNota, Nota, Valori, False, True) Then
                Throw New Exception("er_ModificaCommento")
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Deletes one note by key inside its own transaction, committing only when the inner overload
    ''' succeeds.
    ''' </summary>
    Public Function EliminaNotaRigaInTransito(ByVal ChiaveNota As Integer) As Boolean
        Dim DBDest As New Odbc.OdbcConnection
        Dim DBDestTran As Odbc.OdbcTransaction = Nothing
        Try
            DBDest.ConnectionString = Login.DBAziendaString
            DBDest.Open()
            DBDestTran = DBDest.BeginTransaction

            If Not EliminaNotaRigaInTransito(DBDest, DBDestTran, ChiaveNota) Then Throw New Exception("er_EliminaNotaRigaInTransito")

            DBDestTran.Commit()
            DBDest.Close()
            Return True
        Catch ex As Exception
            If DBDestTran IsNot Nothing Then DBDestTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBDest.State <> System.Data.ConnectionState.Closed Then
                DBDest.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' The WHERE list holds only CHIAVE, so a single note is targeted and the other notes of the
    ''' same row are untouched.
    ''' </summary>
    Public Function EliminaNotaRigaInTransito(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveNota As Integer) As Boolean
        Try

            Dim ObjCommenti As New FunzioniCommenti(Login)
            Dim ListaWhere As New Specialized.StringCollection
            ListaWhere.Add("CHIAVE=" & ChiaveNota)
            If Not ObjCommenti.EliminaCommento(DBdata, DBdataTran, "dt_ddttra_tran_note", ListaWhere) Then
                Throw New Exception("er_EliminaCommento")
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region

#Region " ALLEGATI DDT "

    ''' <summary>
    ''' Maps the reader's current row to an AllegatoDDT. A missing column, a null value or a failed
    ''' conversion is logged and yields Nothing instead of throwing.
    ''' </summary>
    Private Function RiempiStrutturaAllegatoDDT(ByRef DBRead As Odbc.OdbcDataReader) As AllegatoDDT
        Try
            Dim Allegato As New AllegatoDDT
            Allegato.Chiave = CInt(DBRead.Item("CHIAVE"))
            Allegato.ChiaveDDT = CInt(DBRead.Item("CHIAVEDDT"))
            Allegato.CodiceDocumento = CInt(DBRead.Item("CODICEDOCUMENTO"))
            Allegato.Descrizione = CType(DBRead.Item("DESCRIZIONE"), String)
            Allegato.TipoDocumento = CType(DBRead.Item("TIPODOCUMENTO"), String)

            Return Allegato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Opens its own connection on Login.DBAziendaString, delegates with Nothing as the transaction
    ''' and always closes the connection.
    ''' </summary>
    Public Function RecuperaAllegato(ByVal Chiave As Integer) As AllegatoDDT
        Dim DBdata As New Odbc.OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim Allegato As AllegatoDDT = RecuperaAllegato(DBdata, Nothing, Chiave)
            DBdata.Close()
            Return Allegato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    Public Function RecuperaAllegato(ByRef DBdata As Odbc.OdbcConnection, ByVal Chiave As Integer) As AllegatoDDT
        Try
            Return RecuperaAllegato(DBdata, Nothing, Chiave)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' The command is enlisted in the caller's transaction only when one is passed. The loop keeps
    ''' the last row read, so the result is Nothing when no row has that key.
    ''' </summary>
    Public Function RecuperaAllegato(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Chiave As Integer) As AllegatoDDT
        Try
            Dim Allegato As AllegatoDDT = Nothing
            Dim Statement As String = "SELECT * FROM dt_ddttra_all WHERE CHIAVE=" & Chiave
            Dim DBCmd As Odbc.OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                DBCmd = New Odbc.OdbcCommand(Statement, DBdata)
            Else
                DBCmd = New Odbc.OdbcCommand(Statement, DBdata, DBdataTran)
            End If
            Dim DBRead As Odbc.OdbcDataReader = DBCmd.ExecuteReader
            While DBRead.Read
                Allegato = RiempiStrutturaAllegatoDDT(DBRead)
            End While
            ' The reader is closed before returning so the shared connection can serve the
            ' caller's next command.
            DBRead.Close()
            Return Allegato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function


    Public Function RecuperaListaAllegati(ByVal ChiaveDDT As Integer) As ArrayList
        Dim DBdata As New Odbc.OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim ColAllegati As ArrayList = RecuperaListaAllegati(DBdata, Nothing, ChiaveDDT)
            DBdata.Close()
            Return ColAllegati
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function
    Public Function RecuperaListaAllegati(ByRef DBdata As Odbc.OdbcConnection, ByVal ChiaveDDT As Integer) As ArrayList
        Try
            Return RecuperaListaAllegati(DBdata, Nothing, ChiaveDDT)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns every attachment of one DDT as a list. A row that fails to map is added as Nothing,
    ''' and an empty list means the DDT has no visible attachments.
    ''' </summary>
    Public Function RecuperaListaAllegati(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveDDT As Integer) As ArrayList
        Try
            Dim ColAllegati As New ArrayList
            ' Rows with no company (NULL or empty DITTA) are visible to every company, and other
            ' rows only to the logged-in one. ODBC binds the ? marker by position, so the
            ' parameter name below plays no part.
            Dim Statement As String = "SELECT * FROM dt_ddttra_all WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND CHIAVEDDT=" & ChiaveDDT
            Dim DBCmd As Odbc.OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                DBCmd = New Odbc.OdbcCommand(Statement, DBdata)
            Else
                DBCmd = New Odbc.OdbcCommand(Statement, DBdata, DBdataTran)
            End If
            ' When Login.Azienda is Nothing, DBNull is bound and DITTA=? matches no row, so only
            ' company-less attachments are returned.
            DBCmd.Parameters.AddWithValue("@DITTA", If(CType(Login.Azienda, Object), DBNull.Value))
            Dim DBRead As Odbc.OdbcDataReader = DBCmd.ExecuteReader
            While DBRead.Read
                ColAllegati.Add(RiempiStrutturaAllegatoDDT(DBRead))
            End While
            DBRead.Close()
            Return ColAllegati
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Funzione standard di inserimento di un nuovo allegato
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
        ' The company database and the archive database each get their own connection and
        ' transaction, which are handed to the overload that takes them and are committed only if
        ' it succeeds.
        Dim DBdataAzienda As New Odbc.OdbcConnection
        Dim DBdataTranAzienda As Odbc.OdbcTransaction = Nothing
        Dim DBdataArchivio As New Odbc.OdbcConnection
        Dim DBdataTranArchivio As Odbc.OdbcTransaction = Nothing
        Try
            DBdataAzienda.ConnectionString = Login.DBAziendaString
            DBdataAzienda.Open()
            DBdataTranAzienda = DBdataAzienda.BeginTransaction
            DBdataArchivio.ConnectionString = Login.DBArchivioString
            DBdataArchivio.Open()
            DBdataTranArchivio = DBdataArchivio.BeginTransaction

            If Not InserisciAllegato(DBdataAzienda, DBdataTranAzienda, DBdataArchivio, DBdataTranArchivio, ChiaveDDT, DescrizioneAllegato, NumeroDocumento, DataDocumento, TipoDocumento, OriginalUploadedFile, FileTemporaneo) Then Throw New Exception("er_InserisciAllegato")

            ' The company transaction is committed first and then cleared, so that if the archive
            ' commit then fails the Catch does not roll back an already committed transaction. In
            ' that case only the archive transaction is rolled back.
            DBdataTranAzienda.Commit()
            DBdataTranAzienda = Nothing
            DBdataTranArchivio.Commit()
            DBdataAzienda.Close()
            DBdataArchivio.Close()
            Return True
        Catch ex As Exception
            ' Only transactions that were started, and not yet cleared after commit, are rolled
            ' back here.
            If DBdataTranAzienda IsNot Nothing Then DBdataTranAzienda.Rollback()
            If DBdataTranArchivio IsNot Nothing Then DBdataTranArchivio.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' Both connections are closed independently, because a failure can leave either one
            ' open.
            If DBdataAzienda.State <> ConnectionState.Closed Then
                DBdataAzienda.Close()
            End If
            If DBdataArchivio.State <> ConnectionState.Closed Then
                DBdataArchivio.Close()
            End If
        End Try
    End Function


#End Region

End Class
