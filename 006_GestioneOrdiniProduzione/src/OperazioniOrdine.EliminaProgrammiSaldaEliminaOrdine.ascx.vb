' Lets a production order page remove one production program, together with the untouched programs
' at the same position in the order's other phases, and settle or delete an order. Settling and
' deleting each have a confirmation window whose Yes button posts the same request back with
' confermato=true. Request fields such as chiaveordine, chiavefase, chiaveprogramma and container2
' drive these steps, and ListaParametri switches optional branches such as the second-database
' update and the LT or SB cleanup. Each method opens and closes its own ODBC connections and
' transactions. Failures are logged through Utility.LogRecord rather than raised to the page, and
' the two Controlla functions return an empty string when the action may proceed or a message key
' otherwise.
Imports System.Web.UI.WebControls
Imports System.Web.UI
Imports System.IO
Imports System.Net
Imports PWKernel.FunzioniOrdiniProduzione
Imports ControlliWeb
Imports PWKernel
Imports Newtonsoft.Json.Linq
Imports System.Text

Partial Public Class OperazioniOrdine
    Inherits System.Web.UI.UserControl
#Region "Dichiarazioni"

#End Region
#Region "Funzioni"

    ''' <summary>
    ''' Deletes the program chosen by chiaveprogramma from the phase chiavefase. For each other
    ''' phase of the same order, it then deletes the program at the same list position when that
    ''' program has no rilevazioni records. In MODALITAELCO mode it may also rewrite the order's
    ''' status and dates on the second database. Success ends in GeneraWindowRilasciaOrdine; any
    ''' failure rolls back and is only logged, with no window shown.
    ''' </summary>
    Private Sub EliminaProgrammaOrdineMassivo()
        Dim DBAzienda As New Odbc.OdbcConnection
        Dim TBAzienda As Odbc.OdbcTransaction = Nothing

        Dim DBAzienda2 As New Odbc.OdbcConnection
        Dim TBAzienda2 As Odbc.OdbcTransaction = Nothing

        ' This third connection is opened without a transaction and is passed as the first
        ' argument of each EliminaProgrammaProduzione call, next to the transacted connection.
        Dim DBAzienda3 As New Odbc.OdbcConnection
        Try
            DBAzienda.ConnectionString = Login.DBAziendaString
            DBAzienda.Open()
            TBAzienda = DBAzienda.BeginTransaction

            DBAzienda3.ConnectionString = Login.DBAziendaString
            DBAzienda3.Open()

            'controllo se esiste la riga ordine
            Dim RigaOrdineProduzione As PWKernel.FunzioniOrdiniProduzione.OrdineProduzione = FunzioniOrdiniProduzione.RecuperaRigaOrdineProduzione(DBAzienda, TBAzienda, Request("chiaveordine"))
            ' The lookups signal "not found" with a Chiave of 0 or less, not with Nothing; the
            ' thrown message key only reaches the log.
            If RigaOrdineProduzione.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaOrdineProduzione")

            Dim FaseOrdineProduzione As PWKernel.FunzioniOrdiniProduzione.FasediProduzione = FunzioniOrdiniProduzione.RecuperaFasediProduzione(DBAzienda, TBAzienda, Request("chiavefase"))
            If FaseOrdineProduzione.Chiave <= 0 Then Throw New Exception("er_RecuperaFasediProduzione")

            ' Programs of different phases are matched only by their position in these lists; for
            ' example, the third program of this phase pairs with the third program of each other
            ' phase.
            Dim List As ArrayList = FunzioniOrdiniProduzione.RecuperaProgrammaProduzioneDaChiaveFase(DBAzienda, TBAzienda, FaseOrdineProduzione.Chiave)
            Dim Index As Integer = -1
            For k As Integer = 0 To List.Count - 1 Step 1
                ' List items are late bound, so chiave is resolved at run time and compared with
                ' the request string. A program key that is not in this phase aborts the operation
                ' before anything is deleted.
                If List(k).chiave = Request("chiaveprogramma") Then
                    Index = k
                    Exit For
                End If
            Next
            If Index < 0 Then Throw New Exception("er_index_notfound")

            ' The chosen program is deleted with both flags set, while its counterparts in the
            ' other phases are deleted with both flags cleared.
            If FunzioniOrdiniProduzione.EliminaProgrammaProduzione(DBAzienda3, DBAzienda, TBAzienda, Request("chiaveprogramma"), True, True) = False Then Throw New Exception("er_EliminaProgrammaProduzione_" & Request("chiaveprogramma"))

            'controllo se i programmi delle altre fasi nella stessa posizione hanno rilevazioni. Se no cancello
            Dim ListaFasi As List(Of FasediProduzione) = FunzioniOrdiniProduzione.RecuperaFasidiProduzioneDaChiaveOrdine(DBAzienda, TBAzienda, RigaOrdineProduzione.Chiave)
            ' The phase list is read after the first deletion and in the same transaction, so a
            ' Nothing result still rolls that deletion back.
            If ListaFasi Is Nothing Then Throw New Exception("er_RecuperaFasidiProduzioneDaChiaveOrdine_" & RigaOrdineProduzione.Chiave)

            For Each Fase As FasediProduzione In ListaFasi
                If Fase.Chiave <> FaseOrdineProduzione.Chiave Then
                    Dim ListaProgrammiFase As ArrayList = FunzioniOrdiniProduzione.RecuperaProgrammaProduzioneDaChiaveFase(DBAzienda, TBAzienda, Fase.Chiave)
                    If ListaProgrammiFase Is Nothing Then Throw New Exception("er_RecuperaProgrammaProduzioneDaChiaveFase_" & Fase.Chiave)
                    ' Phases with fewer than Index+1 programs are skipped; for example, Index 4
                    ' leaves a phase that holds 3 programs untouched.
                    If Index < ListaProgrammiFase.Count Then
                        Dim ProgrammaProduzione As PWKernel.FunzioniOrdiniProduzione.ProgrammaProduzione = CType(ListaProgrammiFase.Item(Index), PWKernel.FunzioniOrdiniProduzione.ProgrammaProduzione)

                        Dim ListaRilevazioneFase As ArrayList = FunzioniOrdiniProduzione.RecuperaRilevazioniDaChiaveProgramma(DBAzienda, TBAzienda, ProgrammaProduzione.Chiave)
                        ' A counterpart that has any rilevazioni record is kept, so only programs
                        ' with none are removed.
                        If ListaRilevazioneFase.Count = 0 Then
                            If FunzioniOrdiniProduzione.EliminaProgrammaProduzione(DBAzienda3, DBAzienda, TBAzienda, ProgrammaProduzione.Chiave, False, False) = False Then Throw New Exception("er_EliminaProgrammaProduzione_" & ProgrammaProduzione.Chiave)
                        End If
                    End If
                End If
            Next

            ' Boolean.Parse throws on text that is not a true/false literal, which sends the whole
            ' operation to rollback.
            If ListaParametri.ContainsKey("MODALITAELCO") AndAlso Boolean.Parse(ListaParametri("MODALITAELCO")) Then
                Dim escludimag As Boolean = False
                If ListaParametri.ContainsKey("ESCLUDIMAGAMODALITAELCO") Then
                    ' String.Contains is a substring test on the parameter text, so the update
                    ' runs only when the order's trimmed warehouse code appears nowhere in it. If
                    ' the parameter is absent, escludimag stays False and the update is skipped.
                    If Not ListaParametri("ESCLUDIMAGAMODALITAELCO").Contains((If(RigaOrdineProduzione.Magazzino, "")).Trim()) Then
                        escludimag = True
                    End If
                End If

                If escludimag Then
                    DBAzienda2.ConnectionString = Login.DBAzienda2String
                    DBAzienda2.Open()
                    TBAzienda2 = DBAzienda2.BeginTransaction

                    Dim daiefApp As Integer = 0
                    Dim dafefApp As Integer = 0
                    Dim qtaApp As Decimal = 0
                    ' The remaining programs are read after the deletions above and inside the
                    ' same transaction, so the totals reflect this call's removals.
                    Dim ListaProgrammaRimanente As ArrayList = FunzioniOrdiniProduzione.RecuperaProgrammaProduzioneDaChiaveOrdine(DBAzienda, TBAzienda, RigaOrdineProduzione.Chiave)
                    For Each ProgRimanente As FunzioniOrdiniProduzione.ProgrammaProduzione In ListaProgrammaRimanente
                        ' Dates are packed as yyyyMMdd integers so that numeric order matches date
                        ' order. The first program seeds the start, later programs can only lower
                        ' it, and the end keeps the highest value seen; qtaApp sums the remaining
                        ' quantities.
                        If daiefApp = 0 Then
                            daiefApp = CInt(ProgRimanente.DataInizio.ToString("yyyyMMdd"))
                        End If
                        If ProgRimanente.DataInizio.ToString("yyyyMMdd") < daiefApp Then
                            daiefApp = CInt(ProgRimanente.DataInizio.ToString("yyyyMMdd"))
                        End If
                        If ProgRimanente.DataFine.ToString("yyyyMMdd") > dafefApp Then
                            dafefApp = CInt(ProgRimanente.DataFine.ToString("yyyyMMdd"))
                        End If
                        qtaApp = qtaApp + ProgRimanente.Quantita
                    Next
                    ' With no remaining programs both values stay 0, so they fall back to the
                    ' order's planned start and end.
                    If daiefApp = 0 Then daiefApp = RigaOrdineProduzione.DataInizioProdPrevista
                    If dafefApp = 0 Then dafefApp = RigaOrdineProduzione.DataFineProdPrevista

                    If RigaOrdineProduzione.TipoOrdine = "I" Then
                        Dim Stringa As String = "UPDATE orpr200f"

                        ' The status is C when no quantity is left in the remaining programs and R
                        ' otherwise.
                        If qtaApp = 0 Then
                            Stringa += " SET STAPP='C',"
                        Else
                            Stringa += " SET STAPP='R',"
                        End If

                        Stringa += " DAIEF=" & daiefApp & ","
                        ' The week and year come from the same packed start date; ANNPI takes its
                        ' first four digits, which are the year.
                        Stringa += " SETPI=" & Utility.WeekOfYear(daiefApp) & ","
                        Stringa += " ANNPI=" & daiefApp.ToString.Substring(0, 4) & ","

                        ' End fields are written only when the remaining quantity covers the whole
                        ' order or is zero. For example, an order of 100 with 40 left gets status
                        ' R and new start fields, but DAFEF, SETPF and ANNPF keep their old
                        ' values.
                        If qtaApp >= RigaOrdineProduzione.Quantita Then
                            Stringa += " DAFEF=" & dafefApp & ","
                            Stringa += " SETPF=" & Utility.WeekOfYear(dafefApp) & ","
                            Stringa += " ANNPF=" & dafefApp.ToString.Substring(0, 4) & ","
                        ElseIf qtaApp = 0 Then
                            Stringa += " DAFEF=" & dafefApp & ","
                            Stringa += " SETPF=" & Utility.WeekOfYear(dafefApp) & ","
                            Stringa += " ANNPF=" & dafefApp.ToString.Substring(0, 4) & ","
                        End If

                        ' Every SET fragment ends with a comma, so the last comma is dropped
                        ' before the WHERE clause is appended.
                        If Stringa.EndsWith(",") Then Stringa = Stringa.Remove(Stringa.Length() - 1, 1)

                        Stringa += " WHERE CDDIT=?"
                        Stringa += " AND CDORD=?"

                        ' Only the company alias and order number go in as parameters; the
                        ' computed dates and weeks are already part of the text.
                        Dim fXXX As New Odbc.OdbcCommand(Stringa, DBAzienda2, TBAzienda2)
                        fXXX.Parameters.AddWithValue("@CDDIT", If(Login.AliasAzienda, ""))
                        fXXX.Parameters.AddWithValue("@CDORD", If(RigaOrdineProduzione.NumeroOrdine, ""))
                        fXXX.ExecuteNonQuery()


                        ' The same start date is written to DASCI for the matching rows of this
                        ' second table, inside the same transaction.
                        Stringa = "UPDATE impr2a1l"
                        Stringa += " SET DASCI=" & daiefApp
                        Stringa += " WHERE IMDIT=?"
                        Stringa += " AND CDORD=?"

                        fXXX = New Odbc.OdbcCommand(Stringa, DBAzienda2, TBAzienda2)
                        fXXX.Parameters.AddWithValue("@IMDIT", If(Login.AliasAzienda, ""))
                        fXXX.Parameters.AddWithValue("@CDORD", If(RigaOrdineProduzione.NumeroOrdine, ""))
                        fXXX.ExecuteNonQuery()

                    ElseIf RigaOrdineProduzione.TipoOrdine = "E" Then
                        Dim Stringa As String = "UPDATE orte200f"

                        If qtaApp = 0 Then
                            Stringa += " SET STAPP='C',"
                        Else
                            Stringa += " SET STAPP='R',"
                        End If

                        Stringa += " DIPRT=" & daiefApp & ","

                        If qtaApp >= RigaOrdineProduzione.Quantita Then
                            Stringa += " DACEF=" & dafefApp & ","
                            Stringa += " DACON=" & dafefApp & ","
                        ElseIf qtaApp = 0 Then
                            Stringa += " DACEF=" & dafefApp & ","
                            Stringa += " DACON=" & dafefApp & ","
                        End If

                        If Stringa.EndsWith(",") Then Stringa = Stringa.Remove(Stringa.Length() - 1, 1)

                        Stringa += " WHERE CDDIT=?"
                        Stringa += " AND CDORT=?"

                        Dim fXXX As New Odbc.OdbcCommand(Stringa, DBAzienda2, TBAzienda2)
                        fXXX.Parameters.AddWithValue("@CDDIT", If(Login.AliasAzienda, ""))
                        fXXX.Parameters.AddWithValue("@CDORT", If(RigaOrdineProduzione.NumeroOrdine, ""))
                        fXXX.ExecuteNonQuery()

                        Stringa = "UPDATE ortr2a5l"
                        Stringa += " SET DUTTE=" & daiefApp
                        Stringa += " WHERE ORDIT=?"
                        Stringa += " AND CDORT=?"

                        fXXX = New Odbc.OdbcCommand(Stringa, DBAzienda2, TBAzienda2)
                        fXXX.Parameters.AddWithValue("@ORDIT", If(Login.AliasAzienda, ""))
                        fXXX.Parameters.AddWithValue("@CDORT", If(RigaOrdineProduzione.NumeroOrdine, ""))
                        fXXX.ExecuteNonQuery()
                    End If

                    ' The second database commits before the main one, and only when the ELCO
                    ' branch opened it.
                    TBAzienda2.Commit()
                    DBAzienda2.Close()
                End If
            End If

            TBAzienda.Commit()
            DBAzienda.Close()
            DBAzienda3.Close()

            GeneraWindowRilasciaOrdine("")

        Catch Err As Exception
            ' Once a transaction has committed or rolled back, its Connection is Nothing, so these
            ' guards roll back only transactions that are still open. TBAzienda2 stays Nothing
            ' unless the ELCO update began.
            If TBAzienda IsNot Nothing AndAlso TBAzienda.Connection IsNot Nothing Then TBAzienda.Rollback()
            If TBAzienda2 IsNot Nothing AndAlso TBAzienda2.Connection IsNot Nothing Then TBAzienda2.Rollback()
            Utility.LogRecord(Err, Login.Utente)
        Finally
            ' Every connection is checked and closed here whatever happened, including the second
            ' one even when it was never opened.
            If DBAzienda.State <> ConnectionState.Closed Then DBAzienda.Close()
            If DBAzienda2.State <> ConnectionState.Closed Then DBAzienda2.Close()
            If DBAzienda3.State <> ConnectionState.Closed Then DBAzienda3.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Builds the confirmation window for settling the order. Yes re-sends app, page, azione and
    ''' chiaveordine, passed through GeneraUrl, with confermato=true, and loads the answer into the
    ''' container named by container2.
    ''' </summary>
    Private Sub GeneraWindowSaldaOrdineProduzione()
        Try
            Dim Window As New WebWindow.QuestionWindow(Login, "windowconfermafineproduzione")
            Window.Width = 300
            Window.Height = 100
            ' When Language lacks a key, the key itself is shown as the title or message.
            If Language.ContainsKey("saldaordineproduzione") Then
                Window.Title = Language("saldaordineproduzione")
            Else
                Window.Title = "saldaordineproduzione"
            End If

            If Language.ContainsKey("domandasaldaordineproduzione") Then
                ' The += appends to any message text the window already holds.
                Window.Message += Language("domandasaldaordineproduzione")
            Else
                Window.Message += "domandasaldaordineproduzione"
            End If

            Dim Url As String = "app=" & Request("app")
            Url += "&page=" & Request("page")
            Url += "&azione=" & Request("azione")
            Url += "&chiaveordine=" & Request("chiaveordine")
            GeneraUrl(Url, True, True, False)
            ' The query goes as it is into the quoted literal, where its GeneraUrl fragments run.
            Window.ActionOnYes = "AjaxExecute('" & Url & "&confermato=true','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST');"

            Me.Controls.Add(Window)
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Returns an empty string when settling may proceed. Otherwise it returns at_listeprelaperte
    ''' for open movement lists (only when the check is enabled), at_quantitaprodotta when the
    ''' kernel check fails, or the er_ key on any exception.
    ''' </summary>
    Private Function ControllaDatiSaldaOrdineProduzione() As String
        Try
            Dim ControllaListePreliev As Boolean
            ' A missing or blank parameter turns the check off; any text that Boolean.Parse
            ' rejects throws and yields the er_ key.
            If ListaParametri.ContainsKey("CONTROLLALISTEMOVAPERTE") AndAlso (If(ListaParametri("CONTROLLALISTEMOVAPERTE"), "")).Trim <> "" Then
                ControllaListePreliev = Boolean.Parse(ListaParametri("CONTROLLALISTEMOVAPERTE"))
            Else
                ControllaListePreliev = False
            End If
            If ControllaListePreliev Then
                ' CInt throws on a non-numeric chiaveordine, which also ends in the er_ key.
                If FunzioniMagazzino.RecuperaListeMovimentazioneOrdineProduzione(CInt(Request("chiaveordine")), True, True).Count > 0 Then Return "at_listeprelaperte"
            End If

            If Not FunzioniOrdiniProduzione.ControllaDatiSaldaOrdineProduzione(Request("chiaveordine")) Then
                Return "at_quantitaprodotta"
            End If

            Return ""
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return "er_ControllaDatiConfermaFineProduzione"
        End Try
    End Function

    Private Sub SaldaOrdineProduzione()
        Try
            ' Runs after confirmation; either outcome returns to the order card with an ok_ or er_
            ' key.
            Dim RisSaldaOrdine As Boolean = FunzioniOrdiniProduzione.SaldaOrdineProduzione(Request("chiaveordine"))
            If Not RisSaldaOrdine Then Throw New Exception("er_ConfermaFineProduzione")

            VaiSchedaOrdine("ok_confermafineproduzione")
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            VaiSchedaOrdine("er_confermafineproduzione")
        End Try
    End Sub

    Private Sub GeneraWindowEliminaOrdineProduzione()
        Try
            ' Mirrors the settle window under its own window id and text keys; the Yes action
            ' posts the same parameters back with confermato=true.
            Dim Window As New WebWindow.QuestionWindow(Login, "windoweliminaordineproduzione")
            Window.Width = 300
            Window.Height = 100
            If Language.ContainsKey("eliminaordineproduzione") Then
                Window.Title = Language("eliminaordineproduzione")
            Else
                Window.Title = "eliminaordineproduzione"
            End If

            If Language.ContainsKey("domandaeliminaordineproduzione") Then
                Window.Message += Language("domandaeliminaordineproduzione")
            Else
                Window.Message += "domandaeliminaordineproduzione"
            End If

            Dim Url As String = "app=" & Request("app")
            Url += "&page=" & Request("page")
            Url += "&azione=" & Request("azione")
            Url += "&chiaveordine=" & Request("chiaveordine")
            GeneraUrl(Url, True, True, False)
            Window.ActionOnYes = "AjaxExecute('" & Url & "&confermato=true','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST');"

            Me.Controls.Add(Window)
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
        End Try
    End Sub


    Private Function ControllaDatiEliminaOrdineProduzione() As String
        Try
            ' Unlike the settle check, open movement lists always block deletion, with no
            ' parameter to turn the check off. On an exception it returns the same error key as
            ' the settle check.
            If FunzioniMagazzino.RecuperaListeMovimentazioneOrdineProduzione(CInt(Request("chiaveordine")), True, True).Count > 0 Then Return "at_listeaperte"

            Return ""
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return "er_ControllaDatiConfermaFineProduzione"
        End Try
    End Function

    ''' <summary>
    ''' MODALITALT is tested first, so when both parameters are true only the LT cleanup runs. That
    ''' cleanup commits its own transaction before the order is deleted, so its link removals and
    ''' upload remain if the deletion then fails. Success and failure both land on the order search
    ''' with no message.
    ''' </summary>
    Private Sub EliminaOrdineProduzione()
        Try
            If ListaParametri.ContainsKey("MODALITALT") AndAlso Boolean.Parse(ListaParametri("MODALITALT")) Then
                Dim RisCancellaRichiesta As Boolean = EliminaOrdineProduzione_LT(CInt(Request("chiaveordine")))
                If Not RisCancellaRichiesta Then Throw New Exception("er_EliminaOrdineProduzione_LT")
            ElseIf ListaParametri.ContainsKey("MODALITASB") AndAlso Boolean.Parse(ListaParametri("MODALITASB")) Then
                Dim RisCancellaRichiesta As Boolean = EliminaOrdineProduzione_SB(CInt(Request("chiaveordine")))
                If Not RisCancellaRichiesta Then Throw New Exception("er_EliminaOrdineProduzione_SB")
            End If

            Dim RisEliminaOrdine As Boolean = FunzioniOrdiniProduzione.EliminaOrdineProduzione(Request("chiaveordine"))
            If Not RisEliminaOrdine Then Throw New Exception("er_EliminaOrdineProduzione")
            VaiRicercaOrdine("")
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            VaiRicercaOrdine("")
        End Try
    End Sub

    ''' <summary>
    ''' Removes every request link of the production order inside one transaction. For each link
    ''' whose request carries a sales order line with a non-blank Commessa, it writes a record line
    ''' to a local file, and at the end it uploads that file by FTP. Returns True only when every
    ''' link is removed and any upload finishes.
    ''' </summary>
    Private Function EliminaOrdineProduzione_LT(ByVal ChiaveOrdine As Integer) As Boolean
        Dim DBAzienda As Odbc.OdbcConnection = New Odbc.OdbcConnection()
        Dim TBAzienda As Odbc.OdbcTransaction = Nothing
        Try
            DBAzienda.ConnectionString = Login.DBAziendaString
            DBAzienda.Open()
            TBAzienda = DBAzienda.BeginTransaction()

            Dim ftpPath As String = "ftp://ftp.produzione.example/ordini-lt/"
            Dim ftpUser As String = "<FTP_USER>"
            Dim ftpPwd As String = "<FTP_PASSWORD>"
            Dim cNomeFile As String = "orprg.txt"

            ' The file is opened in append mode. Any file left by earlier calls is removed first,
            ' so only this call's records are uploaded.
            Dim cPath As String = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.Generic) & cNomeFile
            If File.Exists(cPath) Then File.Delete(cPath)
            Dim Kernel As New PWKernel.FunzioniRichieste(Login)

            Dim ListaRichRigaOrdLegame As ArrayList = Kernel.RecuperaRichiestaRigaOrdineLegameDaChiaveRigaOrdine(DBAzienda, TBAzienda, 0, ChiaveOrdine, TelnoVan.TelnoVan.TipoOrdine.ordineproduzione)
            For Each RichiestaRigaLegame As FunzioniRichieste.RichiestaRigaOrdineLegame In ListaRichRigaOrdLegame

                ' Links without a request key write nothing but are still removed below.
                If RichiestaRigaLegame.ChiaveRichiesta > 0 Then
                    Dim RisRichiesta As PWKernel.FunzioniRichieste.Richiesta = Kernel.RecuperaRichiesta(DBAzienda, TBAzienda, RichiestaRigaLegame.ChiaveRichiesta)
                    If RisRichiesta.Chiave <= 0 Then Throw New Exception("er_RecuperaRichiesta")
                    ' Only requests of type Richiesta that point to a sales order line can produce
                    ' a record; every other link is just deleted.
                    If RisRichiesta.TipoRichiesta = PWKernel.FunzioniRichieste.TipoRichiesta.Richiesta Then
                        If RisRichiesta.ChiaveRigaOrdine > 0 Then
                            Dim RigaOrdineDiVendita As PWKernel.FunzioniOrdiniVendita.RigaOrdine = FunzioniOrdiniVendita.RecuperaRigaOrdineVendita(DBAzienda, TBAzienda, RisRichiesta.ChiaveRigaOrdine)
                            If RigaOrdineDiVendita.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaOrdineVendita")
                            If (If(RigaOrdineDiVendita.Commessa, "")).Trim <> "" Then
                                Dim fs As FileStream
                                ' The file is reopened for each record, so lines accumulate across
                                ' the loop.
                                If File.Exists(cPath) Then
                                    fs = New FileStream(cPath, System.IO.FileMode.Append, System.IO.FileAccess.Write)
                                Else
                                    fs = New FileStream(cPath, System.IO.FileMode.Create, System.IO.FileAccess.Write)
                                End If
                                ' ASCII encoding turns any non-ASCII character into a question
                                ' mark.
                                Dim sw As StreamWriter = New StreamWriter(fs, System.Text.Encoding.ASCII)
                                Try
                                    Dim Valore As String = "ETRA01"
                                    Dim TipoOrdine As String = ""
                                    Dim NumOrdine As String = ""
                                    Dim NumRiga As String = ""
                                    Dim Semaforo As String = ""

                                    ' A record is the prefix, a type letter, the order number, the
                                    ' row and a flag. A CL Commessa keeps whatever is left after
                                    ' CL is removed and uses row 000. An AC Commessa such as
                                    ' AC123456/789 gives number 123456 and row 789, skipping index
                                    ' 6, and throws if fewer than ten characters remain once AC is
                                    ' removed. Other prefixes leave the four parts empty and write
                                    ' only the prefix.
                                    If RigaOrdineDiVendita.Commessa.StartsWith("CL") Then
                                        TipoOrdine = "T"
                                        NumOrdine = RigaOrdineDiVendita.Commessa.Replace("CL", "")
                                        NumRiga = "000"
                                        Semaforo = "C"
                                    ElseIf RigaOrdineDiVendita.Commessa.StartsWith("AC") Then
                                        TipoOrdine = "A"
                                        NumOrdine = RigaOrdineDiVendita.Commessa.Replace("AC", "").Substring(0, 6)
                                        NumRiga = RigaOrdineDiVendita.Commessa.Replace("AC", "").Substring(7, 3)
                                        Semaforo = "C"
                                    End If

                                    sw.WriteLine(Valore & TipoOrdine & NumOrdine & NumRiga & Semaforo)
                                Finally
                                    sw.Close()
                                    fs.Dispose()
                                    fs.Close()
                                End Try
                            End If
                        End If
                    End If
                End If

                ' Every link is removed whether or not it wrote a line; a failure here undoes the
                ' earlier removals through the rollback.
                Dim RisEliminaRichiestaOrdine As Boolean = Kernel.EliminaRichiestaRigaOrdineLegame(DBAzienda, TBAzienda, RichiestaRigaLegame.ChiaveRichiesta, RichiestaRigaLegame.ChiaveRigaOrdine, RichiestaRigaLegame.ChiaveOrdine, RichiestaRigaLegame.TipoOrdine, RichiestaRigaLegame.Competenza, True)
                If Not RisEliminaRichiestaOrdine Then Throw New Exception("er_EliminaRichiestaRigaOrdineLegame")

            Next

            ' No file exists when no record was written, so nothing is uploaded. The upload runs
            ' before the commit, so an FTP error rolls back all the link removals.
            If File.Exists(cPath) Then
                Dim requestStream As IO.Stream
                Dim request As FtpWebRequest = CType(FtpWebRequest.Create(ftpPath & cNomeFile), FtpWebRequest)
                request.Method = WebRequestMethods.Ftp.UploadFile
                request.Credentials = New NetworkCredential(ftpUser, ftpPwd)
                Dim Contenuto As Byte() = File.ReadAllBytes(cPath)
                ' The data is sent by writing to and closing the request stream; the FTP response
                ' is never read.
                requestStream = request.GetRequestStream()
                requestStream.Write(Contenuto, 0, Contenuto.Length)
                requestStream.Close()
            End If

            TBAzienda.Commit()
            DBAzienda.Close()
            Return True
        Catch Err As Exception
            ' Any exception, including file and FTP errors, ends here with a rollback and a False
            ' result.
            If TBAzienda IsNot Nothing Then TBAzienda.Rollback()
            Utility.LogRecord(Err, Login.Utente)
            Return False
        Finally
            If DBAzienda.State <> ConnectionState.Closed Then DBAzienda.Close()
        End Try
    End Function

    ''' <summary>
    ''' Same steps as the LT version except for the FTP folder. Both build the same local path, and
    ''' each empties it before writing.
    ''' </summary>
    Private Function EliminaOrdineProduzione_SB(ByVal ChiaveOrdine As Integer) As Boolean
        Dim DBAzienda As Odbc.OdbcConnection = New Odbc.OdbcConnection()
        Dim TBAzienda As Odbc.OdbcTransaction = Nothing
        Try
            DBAzienda.ConnectionString = Login.DBAziendaString
            DBAzienda.Open()
            TBAzienda = DBAzienda.BeginTransaction()

            ' Only this folder differs. The local file name is shared, so the delete below also
            ' clears a file the LT version may have left.
            Dim ftpPath As String = "ftp://ftp.produzione.example/ordini-sb/"
            Dim ftpUser As String = "<FTP_USER>"
            Dim ftpPwd As String = "<FTP_PASSWORD>"
            Dim cNomeFile As String = "orprg.txt"

            ' Same local file as the LT version. Any file left by earlier calls is removed first,
            ' so only this call's records are uploaded.
            Dim cPath As String = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.Generic) & cNomeFile
            If File.Exists(cPath) Then File.Delete(cPath)
            Dim Kernel As New PWKernel.FunzioniRichieste(Login)

            Dim ListaRichRigaOrdLegame As ArrayList = Kernel.RecuperaRichiestaRigaOrdineLegameDaChiaveRigaOrdine(DBAzienda, TBAzienda, 0, ChiaveOrdine, TelnoVan.TelnoVan.TipoOrdine.ordineproduzione)
            For Each RichiestaRigaLegame As FunzioniRichieste.RichiestaRigaOrdineLegame In ListaRichRigaOrdLegame

                ' As in the LT version, links without a request key are still removed further
                ' down.
                If RichiestaRigaLegame.ChiaveRichiesta > 0 Then
                    Dim RisRichiesta As PWKernel.FunzioniRichieste.Richiesta = Kernel.RecuperaRichiesta(DBAzienda, TBAzienda, RichiestaRigaLegame.ChiaveRichiesta)
                    If RisRichiesta.Chiave <= 0 Then Throw New Exception("er_RecuperaRichiesta")
                    If RisRichiesta.TipoRichiesta = PWKernel.FunzioniRichieste.TipoRichiesta.Richiesta Then
                        If RisRichiesta.ChiaveRigaOrdine > 0 Then
                            Dim RigaOrdineDiVendita As PWKernel.FunzioniOrdiniVendita.RigaOrdine = FunzioniOrdiniVendita.RecuperaRigaOrdineVendita(DBAzienda, TBAzienda, RisRichiesta.ChiaveRigaOrdine)
                            If RigaOrdineDiVendita.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaOrdineVendita")
                            If (If(RigaOrdineDiVendita.Commessa, "")).Trim <> "" Then
                                Dim fs As FileStream
                                If File.Exists(cPath) Then
                                    fs = New FileStream(cPath, System.IO.FileMode.Append, System.IO.FileAccess.Write)
                                Else
                                    fs = New FileStream(cPath, System.IO.FileMode.Create, System.IO.FileAccess.Write)
                                End If
                                Dim sw As StreamWriter = New StreamWriter(fs, System.Text.Encoding.ASCII)
                                Try
                                    Dim Valore As String = "ETRA01"
                                    Dim TipoOrdine As String = ""
                                    Dim NumOrdine As String = ""
                                    Dim NumRiga As String = ""
                                    Dim Semaforo As String = ""

                                    ' An AC Commessa shorter than ten characters after AC is
                                    ' removed throws here, which rolls back and returns False.
                                    If RigaOrdineDiVendita.Commessa.StartsWith("CL") Then
                                        TipoOrdine = "T"
                                        NumOrdine = RigaOrdineDiVendita.Commessa.Replace("CL", "")
                                        NumRiga = "000"
                                        Semaforo = "C"
                                    ElseIf RigaOrdineDiVendita.Commessa.StartsWith("AC") Then
                                        TipoOrdine = "A"
                                        NumOrdine = RigaOrdineDiVendita.Commessa.Replace("AC", "").Substring(0, 6)
                                        NumRiga = RigaOrdineDiVendita.Commessa.Replace("AC", "").Substring(7, 3)
                                        Semaforo = "C"
                                    End If

                                    sw.WriteLine(Valore & TipoOrdine & NumOrdine & NumRiga & Semaforo)
                                Finally
                                    sw.Close()
                                    fs.Dispose()
                                    fs.Close()
                                End Try
                            End If
                        End If
                    End If
                End If

                Dim RisEliminaRichiestaOrdine As Boolean = Kernel.EliminaRichiestaRigaOrdineLegame(DBAzienda, TBAzienda, RichiestaRigaLegame.ChiaveRichiesta, RichiestaRigaLegame.ChiaveRigaOrdine, RichiestaRigaLegame.ChiaveOrdine, RichiestaRigaLegame.TipoOrdine, RichiestaRigaLegame.Competenza, True)
                If Not RisEliminaRichiestaOrdine Then Throw New Exception("er_EliminaRichiestaRigaOrdineLegame")

            Next

            ' Here too the upload comes before the commit, so an FTP error undoes every link
            ' removal.
            If File.Exists(cPath) Then
                Dim requestStream As IO.Stream
                Dim request As FtpWebRequest = CType(FtpWebRequest.Create(ftpPath & cNomeFile), FtpWebRequest)
                request.Method = WebRequestMethods.Ftp.UploadFile
                request.Credentials = New NetworkCredential(ftpUser, ftpPwd)
                Dim Contenuto As Byte() = File.ReadAllBytes(cPath)
                requestStream = request.GetRequestStream()
                requestStream.Write(Contenuto, 0, Contenuto.Length)
                requestStream.Close()
            End If

            TBAzienda.Commit()
            DBAzienda.Close()
            Return True
        Catch Err As Exception
            If TBAzienda IsNot Nothing Then TBAzienda.Rollback()
            Utility.LogRecord(Err, Login.Utente)
            Return False
        Finally
            If DBAzienda.State <> ConnectionState.Closed Then DBAzienda.Close()
        End Try
    End Function

#End Region
End Class
