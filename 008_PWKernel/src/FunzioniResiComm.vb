' Reads return headers from the table dt_resi_head over ODBC and changes their state, with side
' effects that depend on the state. The reader methods each come in three overloads. One opens its
' own connection from Login.DBAziendaString, one takes an open connection, and one takes a
' connection plus an optional transaction; the first two both end up in the third. CambiaStato is
' layered the same way. The outer overload opens a write connection with a transaction and a
' separate read connection, the middle one loads the header by key, and the inner one runs the
' per-state work (notifications, deleting movement lists, confirming control) before it updates
' STATORESO. Errors are logged through Utility.LogRecord with the login user and become Nothing or
' False instead of being rethrown, so callers must check return values.
Partial Public Class FunzioniResiComm
    ''' <summary>
    ''' Set once in the constructor, it supplies the connection string, the user name and the
    ''' application name written to the audit columns.
    ''' </summary>
    Dim Login As TelnoVan.TelnoVan.StrutturaLogin
    Dim Utility As TelnoVan.TelnoVan

    Public Sub New(ByVal LoginValue As TelnoVan.TelnoVan.StrutturaLogin)
        Login = LoginValue
        ' Built from the same login and used for error logging, the company/state SQL fragment and
        ' row enumeration.
        Utility = New TelnoVan.TelnoVan(Login)
    End Sub

    ''' <summary>
    ''' The caller must already have called MoveNext, because this reads Current. Some column names
    ''' differ from property names (KFATTURACOLL to KFattColl, ORAINAP1 to OraAperturaIni1). A
    ''' missing column or a failed conversion is logged and gives Nothing.
    ''' </summary>
    Private Function RiempiStrutturaReso(ByVal RigheDati As IEnumerator) As TestataReso
        Try
            Return New TestataReso With {.Chiave = RigheDati.Current("CHIAVE"), .Data = RigheDati.Current("DATA"), .Cliente = RigheDati.Current("CLIENTE"),
                                         .ClienteFatturazione = RigheDati.Current("CLIENTEFATTURAZIONE"), .Numero = RigheDati.Current("NUMERO"), .StatoReso = RigheDati.Current("STATORESO"), .Archiviato = RigheDati.Current("ARCHIVIATO"),
                                         .ChiaveDDT = RigheDati.Current("CHIAVEDDT"), .magaRice = RigheDati.Current("MAGARICE"), .magaOK = RigheDati.Current("MAGAOK"), .magaRot = RigheDati.Current("MAGAROT"), .magaRip = RigheDati.Current("MAGARIP"), .causale = RigheDati.Current("CAUSALE"),
                                         .valuta = RigheDati.Current("VALUTA"), .KFattColl = RigheDati.Current("KFATTURACOLL"), .Vettore = RigheDati.Current("VETTORE"), .InviatoFileRitiro = RigheDati.Current("INVIATOFILERITIRO"), .ContattoRitiro = RigheDati.Current("CONTATTORITIRO"), .DataOraRitiro = RigheDati.Current("DATAORARITIRO"),
                                         .DescNaturaMerce = RigheDati.Current("DESCNATURAMERCE"), .PesoNetto = RigheDati.Current("PESONETTO"), .PesoLordo = RigheDati.Current("PESOLORDO"), .TotaleColli = RigheDati.Current("TOTALECOLLI"), .ColliSfusi = RigheDati.Current("COLLISFUSI"), .Pallet = RigheDati.Current("PALLET"),
                                         .PesoPallet = RigheDati.Current("PESOPALLET"), .TotaleVolume = RigheDati.Current("TOTALEVOLUME"), .OraAperturaIni1 = RigheDati.Current("ORAINAP1"), .OraAperturaFin1 = RigheDati.Current("ORAFINAP1"), .OraAperturaIni2 = RigheDati.Current("ORAINAP2"), .OraAperturaFin2 = RigheDati.Current("ORAFINAP2"),
                                         .Categoria = RigheDati.Current("CATEGORIA")}
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Owns its connection: it opens the connection, delegates with no transaction and closes it;
    ''' Finally closes it again if an exception left it open.
    ''' </summary>
    Public Function RecuperaTestataReso(ByVal Chiave As Integer) As TestataReso
        Dim DBData As New Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim Reso As TestataReso = RecuperaTestataReso(DBData, Nothing, Chiave)
            DBData.Close()
            Return Reso
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function


    ''' <summary>
    ''' For callers that hold an open connection but no transaction; the connection stays open and
    ''' belongs to the caller.
    ''' </summary>
    Public Function RecuperaTestataReso(ByRef DBdata As Odbc.OdbcConnection, ByVal Chiave As Integer) As TestataReso
        Try
            Return RecuperaTestataReso(DBdata, Nothing, Chiave)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function RecuperaTestataReso(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Chiave As Integer) As TestataReso
        Try
            ' Chiave is an Integer, so the concatenated text always holds a plain number.
            Dim SQLText As String = "SELECT * FROM dt_resi_head WHERE CHIAVE=" & Chiave
            Dim Comando As Odbc.OdbcCommand
            ' When a transaction is pending on the connection, ADO.NET requires the command to
            ' carry that transaction or execution fails, so the overload takes it along when it is
            ' given.
            If DBdataTran Is Nothing Then
                Comando = New Odbc.OdbcCommand(SQLText, DBdata)
            Else
                Comando = New Odbc.OdbcCommand(SQLText, DBdata, DBdataTran)
            End If
            Dim Adattatore As New Odbc.OdbcDataAdapter(Comando)
            Dim DTRighe As New DataTable
            Adattatore.Fill(DTRighe)
            Dim DTRigheEnum As IEnumerator = DTRighe.Rows.GetEnumerator
            ' Starts as an empty TestataReso, so a key with no row returns an object not filled
            ' from any row rather than Nothing; CambiaStato catches this with its Chiave <= 0
            ' check. If several rows matched, the last one would win.
            Dim Reso As New TestataReso
            While DTRigheEnum.MoveNext
                ' If the mapping fails, Nothing replaces the result and is returned.
                Reso = RiempiStrutturaReso(DTRigheEnum)
            End While
            Return Reso
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Owns its connection like the header reader and returns the keys of headers whose
    ''' KFATTURACOLL lists the given invoice key.
    ''' </summary>
    Public Function RecuperaChiaviResiDaNotaCredito(ByVal ChiaveFattura As Integer) As List(Of Integer)
        Dim DBData As New Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim Lista As List(Of Integer) = RecuperaChiaviResiDaNotaCredito(DBData, Nothing, ChiaveFattura)
            DBData.Close()
            Return Lista
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    Public Function RecuperaChiaviResiDaNotaCredito(ByRef DBdata As Odbc.OdbcConnection, ByVal ChiaveFattura As Integer) As List(Of Integer)
        Try
            Return RecuperaChiaviResiDaNotaCredito(DBdata, Nothing, ChiaveFattura)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' KFATTURACOLL holds a comma-separated list of invoice keys, so this is a text match, not an
    ''' equality.
    ''' </summary>
    Public Function RecuperaChiaviResiDaNotaCredito(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveFattura As Integer) As List(Of Integer)
        Try
            Dim Result As New List(Of Integer)
            ' The company/state filter comes from Utility.SQL_DittaStato; the key test is appended
            ' after it with AND.
            Dim SQLText As String = "SELECT CHIAVE FROM dt_resi_head WHERE " & Utility.SQL_DittaStato(True, True, "DITTA", "")
            ' Commas around both sides match whole entries only. For KFATTURACOLL "12,345" the
            ' tested text is ",12,345,". Key 34 searches "%,34,%" and misses, while 345 searches
            ' "%,345,%" and matches.
            SQLText &= " AND CONCAT(',', KFATTURACOLL, ',') LIKE '%," & ChiaveFattura & ",%'"
            Dim Comando As New Odbc.OdbcCommand(SQLText, DBdata)
            Dim RigheEnum As IEnumerator(Of DataRow)
            ' Picks the enumerator overload that runs inside the transaction when one is given, so
            ' uncommitted rows are visible.
            If DBdataTran Is Nothing Then
                RigheEnum = Utility.GetIEnumerator(DBdata, SQLText, New TimeSpan)
            Else
                RigheEnum = Utility.GetIEnumerator(DBdata, DBdataTran, SQLText, New TimeSpan)
            End If
            ' With no matching rows the result is an empty list; Nothing is returned only on
            ' error.
            While RigheEnum.MoveNext
                Result.Add(RigheEnum.Current("CHIAVE"))
            End While
            Return Result
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' DBData carries every write in one transaction. DBDataRead is a second connection with no
    ''' transaction, passed down for the reads done during control confirmation. Changes are
    ''' committed only when the whole chain returns True.
    ''' </summary>
    Public Function CambiaStato(ByVal KResoComm As Integer, ByVal NewStato As StatoReso, ByVal ListaParametri As Dictionary(Of String, String), ByVal AppPerNotifiche As String, ByVal CreaListeMov As Boolean, ByVal DataMovMagaControllato As Integer) As Boolean
        Dim DBData As New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing
        Dim DBDataRead As New Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction
            DBDataRead.ConnectionString = Login.DBAziendaString
            DBDataRead.Open()

            ' The inner overloads swallow their errors and return False, so turning False into an
            ' exception here is what sends control to the rollback.
            If Not CambiaStato(DBDataRead, DBData, DBDataTran, KResoComm, NewStato, ListaParametri, AppPerNotifiche, CreaListeMov, DataMovMagaControllato) Then Throw New Exception("er_CambiaStato_" & KResoComm)

            DBDataTran.Commit()

            DBData.Close()
            DBDataRead.Close()

            Return True
        Catch ex As Exception
            ' DBDataTran stays Nothing if Open or BeginTransaction failed, so a rollback is tried
            ' only once a transaction exists.
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
            If DBDataRead.State <> ConnectionState.Closed Then DBDataRead.Close()
        End Try
    End Function


    ''' <summary>
    ''' Loads the header through the caller's transaction, so earlier uncommitted changes in that
    ''' transaction are seen. The caller must roll back when this returns False.
    ''' </summary>
    Public Function CambiaStato(ByRef dbDataRead As Odbc.OdbcConnection, ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal KResoComm As Integer, ByVal NewStato As StatoReso, ByVal ListaParametri As Dictionary(Of String, String), ByVal AppPerNotifiche As String, ByVal CreaListeMov As Boolean, ByVal DataMovMagaControllato As Integer) As Boolean
        Try
            Dim ObjResoComm As TestataReso = RecuperaTestataReso(DBData, DBDataTran, KResoComm)
            ' A key with no row gives an unfilled object and stops here. A Nothing result would
            ' make this line raise an exception, which is also caught and turned into False.
            If ObjResoComm.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataReso_" & KResoComm)
            If Not CambiaStato(dbDataRead, DBData, DBDataTran, ObjResoComm, NewStato, ListaParametri, AppPerNotifiche, CreaListeMov, DataMovMagaControllato) Then Throw New Exception("er_CambiaStato_" & ObjResoComm.Chiave)
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' ObjResoComm.StatoReso is the state before the change, and the Ricevuto branch relies on
    ''' that. Any throw inside ends in False with some writes possibly done, so the caller's
    ''' transaction must be rolled back.
    ''' </summary>
    Public Function CambiaStato(ByRef dbDataRead As Odbc.OdbcConnection, ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal ObjResoComm As TestataReso, ByVal NewStato As StatoReso, ByVal ListaParametri As Dictionary(Of String, String), ByVal AppPerNotifiche As String, ByVal CreaListeMov As Boolean, ByVal DataMovMagaControllato As Integer) As Boolean
        Try
            Dim FunzionePW As New PWKernel.FunzioniPegasoWeb(Login)
            Dim FunzioneMaga As New FunzioniMagazzino(Login)

            ' Mail stays off unless the SENDMAIL parameter of the target state parses as True.
            ' Boolean.Parse throws on any text other than True/False, which fails the whole
            ' change.
            Dim SendMail As FunzioniPegasoWeb.SendMail = FunzioniPegasoWeb.SendMail.NonInviare

            Select Case NewStato
                Case StatoReso.InAttesaRice
                    'Gestione notifica
                    If ListaParametri.ContainsKey("SENDMAILNOTIFICARICE") AndAlso Boolean.Parse(ListaParametri("SENDMAILNOTIFICARICE")) Then
                        SendMail = FunzioniPegasoWeb.SendMail.DaInviare
                    End If
                    ' USERNOTIFICARICE is a comma-separated user list and blank entries are
                    ' skipped. For "u1,,u2" two notifications are written. Any insert that returns
                    ' a key <= 0 aborts the change.
                    If ListaParametri.ContainsKey("USERNOTIFICARICE") AndAlso (ListaParametri("USERNOTIFICARICE") & "").Trim <> "" Then
                        'Inserisco una notifica nel pw_notifiche x ognuno degli utenti da notificare
                        For Each User As String In (ListaParametri("USERNOTIFICARICE") & "").Trim.ToString.Split(",")
                            If (User & "").Trim <> "" Then
                                ' The link sends the app to page 3 with the return key, and the
                                ' notification carries the same key as its reference.
                                If FunzionePW.InserisciNotifica(DBData, DBDataTran, "Reso commerciale inviato a ricezione", "Reso Commerciale  " & ObjResoComm.Numero & "  inviato a ricezione", User, DateTime.Now, ObjResoComm.Chiave, AppPerNotifiche, "app=" & AppPerNotifiche & "&page=3&chiavereso=" & ObjResoComm.Chiave, SendMail, FunzioniPegasoWeb.TipoNotifica.Generica, False, False) <= 0 Then Throw New Exception("er_InserisciNotifica_InviaResoRice_" & ObjResoComm.Chiave)
                            End If
                        Next
                    End If
                ' Going back to Nuovo notifies the commercial users. Then, if CreaListeMov is set,
                ' it removes the ResoCommerciale movement lists created from this return.
                Case StatoReso.Nuovo
                    'Gestione notifica
                    If ListaParametri.ContainsKey("SENDMAILNOTIFICACOMM") AndAlso Boolean.Parse(ListaParametri("SENDMAILNOTIFICACOMM")) Then
                        SendMail = FunzioniPegasoWeb.SendMail.DaInviare
                    End If
                    If ListaParametri.ContainsKey("USERNOTIFICACOMM") AndAlso (ListaParametri("USERNOTIFICACOMM") & "").Trim <> "" Then
                        'Inserisco una notifica nel pw_notifiche x ognuno degli utenti da notificare
                        For Each User As String In (ListaParametri("USERNOTIFICACOMM") & "").Trim.ToString.Split(",")
                            If (User & "").Trim <> "" Then
                                If FunzionePW.InserisciNotifica(DBData, DBDataTran, "Reso inviato al commerciale", "Reso Commerciale  " & ObjResoComm.Numero & "  inviato al commerciale", User, DateTime.Now, ObjResoComm.Chiave, AppPerNotifiche, "app=" & AppPerNotifiche & "&page=3&chiavereso=" & ObjResoComm.Chiave, SendMail, FunzioniPegasoWeb.TipoNotifica.Generica, False, False) <= 0 Then Throw New Exception("er_InserisciNotifica_InviaResoCommerciale_" & ObjResoComm.Chiave)
                            End If
                        Next
                    End If

                    'Cancellazione
                    If CreaListeMov Then
                        ' This lookup gets no connection or transaction, so it reads outside the
                        ' current transaction and sees only committed lists.
                        For Each objListaMov As FunzioniMagazzino.ListaMovimentazione In FunzioneMaga.RecuperaListeMovimentazioneDaOrigine(FunzioniMagazzino.TipoListaMovimentazione.ResoCommerciale, ObjResoComm.Chiave, FunzioniMagazzino.TipoListaChiaviOrigine.ResoCommerciale, False, False, "CHIAVE")
                            ' Open lists are deleted in the transaction. A Parziale or
                            ' DaConfermare list aborts with at_listainlavorazione, and the
                            ' caller's rollback undoes any deletions already made in this loop.
                            ' Lists in other states are left alone.
                            If objListaMov.Chiave > 0 AndAlso objListaMov.StatoLista = FunzioniMagazzino.StatoListaMovimentazione.Aperta Then
                                If Not FunzioneMaga.EliminaListaMovimentazione(DBData, DBDataTran, objListaMov) Then Throw New Exception("er_EliminaListaMovimentazione_" & objListaMov.Chiave)
                            ElseIf objListaMov.Chiave > 0 AndAlso (objListaMov.StatoLista = FunzioniMagazzino.StatoListaMovimentazione.Parziale OrElse objListaMov.StatoLista = FunzioniMagazzino.StatoListaMovimentazione.DaConfermare) Then
                                Throw New Exception("at_listainlavorazione")
                            End If
                        Next
                    End If
                ' A control movement is made only when CreaListeMov is False; ConfermaControllo
                ' gets the read connection and DataMovMagaControllato.
                Case StatoReso.Controllato
                    'Se il parametro relativo nell'app è settato si effettua mov a controllato e non carico magazzino
                    If Not CreaListeMov Then
                        'Gestione della confera di controllo
                        If Not ConfermaControllo(dbDataRead, DBData, DBDataTran, ObjResoComm, DataMovMagaControllato) Then Throw New Exception("er_ConfermaControllo")
                    End If
                ' Closing only sends notifications, using the CLOSE parameter pair.
                Case StatoReso.Chiuso
                    'Gestione notifica
                    If ListaParametri.ContainsKey("SENDMAILNOTIFICACLOSE") AndAlso Boolean.Parse(ListaParametri("SENDMAILNOTIFICACLOSE")) Then
                        SendMail = FunzioniPegasoWeb.SendMail.DaInviare
                    End If
                    If ListaParametri.ContainsKey("USERNOTIFICACLOSE") AndAlso (ListaParametri("USERNOTIFICACLOSE") & "").Trim <> "" Then
                        'Inserisco una notifica nel pw_notifiche x ognuno degli utenti da notificare
                        For Each User As String In (ListaParametri("USERNOTIFICACLOSE") & "").Trim.ToString.Split(",")
                            If (User & "").Trim <> "" Then
                                If FunzionePW.InserisciNotifica(DBData, DBDataTran, "Reso commerciale chiuso", "Reso Commerciale  " & ObjResoComm.Numero & "  chiuso", User, DateTime.Now, ObjResoComm.Chiave, AppPerNotifiche, "app=" & AppPerNotifiche & "&page=3&chiavereso=" & ObjResoComm.Chiave, SendMail, FunzioniPegasoWeb.TipoNotifica.Generica, False, False) <= 0 Then Throw New Exception("er_InserisciNotifica_ChiusoResoCOmm_" & ObjResoComm.Chiave)
                            End If
                        Next
                    End If
                ' A return sent back to Ricevuto from InControllo loses its open CaricoMagazzino
                ' lists. Lists in any other state are kept without error, unlike the Nuovo branch.
                Case StatoReso.Ricevuto
                    'Nel caso in cui il reso commerciale è in controllo, ed è stato rifiutato, si andranno a cancellare tutti i movimenti relativi ad un'eventuale lista di mov caricata
                    If ObjResoComm.StatoReso = StatoReso.InControllo Then
                        'Ricerco movimentazioni nuove caricate per il resoCommerciale passato
                        For Each ObjListaMov As FunzioniMagazzino.ListaMovimentazione In FunzioneMaga.RecuperaListeMovimentazioneDaOrigine(FunzioniMagazzino.TipoListaMovimentazione.CaricoMagazzino, ObjResoComm.Chiave, FunzioniMagazzino.TipoListaChiaviOrigine.ResoCommerciale, False, False, "CHIAVE")
                            If ObjListaMov.StatoLista = FunzioniMagazzino.StatoListaMovimentazione.Aperta Then
                                ' This deletion passes the list key, while the Nuovo branch passes
                                ' the list object.
                                If Not FunzioneMaga.EliminaListaMovimentazione(DBData, DBDataTran, ObjListaMov.Chiave) Then Throw New Exception("er_EliminaListaMovimentazione_" & ObjListaMov.Chiave)
                            End If
                        Next
                    End If
            End Select

            'Imposto lo stato reso comm
            Dim SQLTextFatt As String = "UPDATE dt_resi_head SET"
            'Record chi/quando modifica il record dello stato
            SQLTextFatt &= " PWDATA=CURRENT_TIMESTAMP,"
            ' ODBC parameters are positional, so the AddWithValue calls below must keep the order
            ' PWUTENTE, then PWPROGRAMMA.
            SQLTextFatt &= " PWUTENTE=?,"
            SQLTextFatt &= " PWPROGRAMMA=?,"
            ' Every state change also clears the archived flag.
            SQLTextFatt &= " ARCHIVIATO=0,"
            SQLTextFatt &= " STATORESO=" & NewStato
            SQLTextFatt &= " WHERE CHIAVE=" & ObjResoComm.Chiave

            Dim Comando As New Odbc.OdbcCommand
            ' Works without a transaction too, but only the outer CambiaStato gives all-or-nothing
            ' behaviour.
            If DBDataTran Is Nothing Then
                Comando = New Odbc.OdbcCommand(SQLTextFatt, DBData)
            Else
                Comando = New Odbc.OdbcCommand(SQLTextFatt, DBData, DBDataTran)
            End If
            Comando.Parameters.AddWithValue("PWUTENTE", Login.Utente & "")
            Comando.Parameters.AddWithValue("PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            ' Exactly one row must change. Zero rows, for example a key deleted in the meantime,
            ' makes the change fail and return False.
            If Comando.ExecuteNonQuery <> 1 Then Throw New Exception()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
End Class
