' Manages the customer reference records on proforma invoice rows and runs the movement-block
' checks before a proforma invoice or one of its rows is created. Deletions come in three forms.
' One opens its own ODBC connection and transaction from Login.DBAziendaString. One opens a
' transaction on a connection the caller has already opened. The core works inside the caller's
' transaction and reports failure by logging and returning False. The block checks fill one
' Hashtable keyed by TipoBloccoMov, whose Forzato, Avvertimento and Definitivo sub-tables hold
' results keyed "EL_" or "PR_" plus a code, and any failure replaces the whole result with a table
' holding only an Errore list.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan

Imports PWKernel.FunzioniOrdiniVendita.RigaOrdineVendita

Partial Public Class FunzioniFattureProforma


#Region "Righe Fatture Proforma"

#Region "Referenze"
    ''' <summary>
    ''' Copies the product's customer references, found for objEntita at DataValidita, onto the
    ''' proforma row, along with the notes flagged for proforma invoices. It works inside the
    ''' caller's transaction and never rolls back. On any failure it logs and returns False, and the
    ''' caller must undo whatever was already inserted. An empty reference list inserts nothing and
    ''' still returns True.
    ''' </summary>
    Public Function CalcolaReferenzeRigaProforma(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceProdotto As String, ByVal ChiaveFattura As Integer, ByVal ChiaveRigaFattura As Integer, ByVal objEntita As FunzioniElementi.AnagraficaElementi, ByVal DataValidita As Integer) As Boolean
        Try
            Dim objProdotti As New FunzioniProdotti(Login)
            Dim ListaReferenze As ArrayList = objProdotti.CalcolaReferenza(DBdata, DBdataTran, CodiceProdotto, objEntita, FunzioniProdotti.TipoReferenza.Cliente, DataValidita)
            For Each Referenza As FunzioniProdotti.ReferenzaProdotto In ListaReferenze
                If Not Me.InserisciReferenzaRigaProforma(DBdata, DBdataTran, ChiaveFattura, ChiaveRigaFattura, Referenza.CodiceReferenzaProdotto, Referenza.DescrizioneReferenzaProdotto, Referenza.Etichette, Referenza.DescrizioneAggiuntiva) Then
                    Throw New Exception("Er_CalcolaReferenzeRiga_" & ChiaveRigaFattura)
                End If

                Dim ListaNote As ArrayList = objProdotti.RecuperaListaNoteReferenza(DBdata, DBdataTran, Referenza.Chiave)
                ' A Nothing list is treated as a read failure, while an empty list simply adds no
                ' notes to the row.
                If ListaNote Is Nothing Then Throw New Exception("er_RecuperaListaNoteReferenza_" & Referenza.Chiave)

                For Each NotaRef As FunzioniProdotti.NoteReferenzaProdotto In ListaNote
                    ' Only notes whose carry-over setting converts to True are copied. The last
                    ' argument is True just when that setting equals TipoRiportoNota.Così. Here
                    ' the row key is passed before the invoice key, the reverse of the reference
                    ' insert above.
                    If NotaRef.RiportaSuFattureProVendita Then
                        If Not Me.InserisciNotaRigaFatturaProforma(DBdata, DBdataTran, ChiaveRigaFattura, ChiaveFattura, NotaRef.Nota, NotaRef.TipoNota, (NotaRef.RiportaSuFattureProVendita = TipoRiportoNota.Così)) Then
                            Throw New Exception("er_InserisciNotaRigaFatturaProforma_" & NotaRef.Chiave)
                        End If
                    End If
                Next
                ' Leaves after the first reference, so only the first entry of ListaReferenze and
                ' its notes are ever written to the row.
                Exit For
            Next
            Return True

        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Self-contained variant that opens a connection on the company database, runs the delete in
    ''' its own transaction and commits. On failure the transaction is rolled back and False is
    ''' returned. The inner overload has already logged the error, so it is logged twice.
    ''' </summary>
    Public Function EliminaReferenzeRigaProforma(ByVal ChiaveRigaFattura As Integer) As Boolean
        Dim DBAzienda As New OdbcConnection
        Dim DBAziendaTran As OdbcTransaction = Nothing
        Try
            DBAzienda.ConnectionString = Login.DBAziendaString
            DBAzienda.Open()
            DBAziendaTran = DBAzienda.BeginTransaction

            If Not EliminaReferenzeRigaProforma(DBAzienda, DBAziendaTran, ChiaveRigaFattura) Then
                Throw New Exception("er_EliminaReferenzeRigaProforma")
            End If

            DBAziendaTran.Commit()
            DBAzienda.Close()
            Return True

        Catch ex As Exception
            If Not DBAziendaTran Is Nothing Then DBAziendaTran.Rollback()
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        Finally
            ' State converts to True for any state other than Closed. This closes a connection
            ' left open by an exception, and does nothing after the normal Close above.
            If DBAzienda.State Then DBAzienda.Close()
        End Try
    End Function
    ''' <summary>
    ''' Uses a connection the caller has already opened and leaves it open, but owns the
    ''' transaction: it begins, commits or rolls back here. DBdata therefore must not already have a
    ''' transaction in progress.
    ''' </summary>
    Public Function EliminaReferenzeRigaProforma(ByRef DBdata As OdbcConnection, ByVal ChiaveRigaFattura As Integer) As Boolean
        Dim DBAziendaTran As OdbcTransaction = Nothing
        Try
            DBAziendaTran = DBdata.BeginTransaction

            If Not EliminaReferenzeRigaProforma(DBdata, DBAziendaTran, ChiaveRigaFattura) Then
                Throw New Exception("er_EliminaReferenzeRigaProforma")

            End If
            DBAziendaTran.Commit()

            Return True
        Catch ex As Exception
            If Not DBAziendaTran Is Nothing Then DBAziendaTran.Rollback()

            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Deletes every reference of one proforma row from dt_fatpro_rows_ref inside the caller's
    ''' transaction. Only a negative return from DeleteRecord counts as failure, so a row with no
    ''' references (zero rows deleted) still returns True.
    ''' </summary>
    Public Function EliminaReferenzeRigaProforma(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRigaFattura As Integer) As Boolean
        Try
            Dim WhereCollection As New Specialized.StringCollection
            WhereCollection.Add("CHIAVERIGAFATTURA=" & ChiaveRigaFattura)

            Dim RetDelete As Integer = Utility.DeleteRecord(DBdata, DBdataTran, "dt_fatpro_rows_ref", WhereCollection, True)
            If RetDelete < 0 Then Throw New Exception("er_EliminaReferenzeRigaProforma_" & ChiaveRigaFattura)

            Return True
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Same wrapper pattern as EliminaReferenzeRigaProforma, but it removes a single reference
    ''' identified by its own key rather than all references of a row.
    ''' </summary>
    Public Function EliminaReferenzaRigaProforma(ByVal ChiaveReferenza As Integer) As Boolean
        Dim DBAzienda As New OdbcConnection
        Dim DBAziendaTran As OdbcTransaction = Nothing
        Try
            DBAzienda.ConnectionString = Login.DBAziendaString
            DBAzienda.Open()

            DBAziendaTran = DBAzienda.BeginTransaction
            If Not Me.EliminaReferenzaRigaProforma(DBAzienda, DBAziendaTran, ChiaveReferenza) Then
                Throw New Exception("er_EliminaReferenzaRigaProforma")
            End If
            DBAziendaTran.Commit()

            DBAzienda.Close()
            Return True
        Catch ex As Exception
            If Not DBAziendaTran Is Nothing Then DBAziendaTran.Rollback()
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        Finally
            If DBAzienda.State Then DBAzienda.Close()
        End Try
    End Function
    Public Function EliminaReferenzaRigaProforma(ByRef DBdata As OdbcConnection, ByVal ChiaveReferenza As Integer) As Boolean
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdataTran = DBdata.BeginTransaction
            If Not Me.EliminaReferenzaRigaProforma(DBdata, DBdataTran, ChiaveReferenza) Then
                Throw New Exception("er_EliminaReferenzaRigaProforma")

            End If
            DBdataTran.Commit()

            Return True
        Catch ex As Exception
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes the one dt_fatpro_rows_ref record whose CHIAVE matches. As with the row-level
    ''' delete, zero rows affected is still success.
    ''' </summary>
    Public Function EliminaReferenzaRigaProforma(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveReferenza As Integer) As Boolean
        Try
            Dim WhereCollection As New Specialized.StringCollection
            WhereCollection.Add("CHIAVE=" & ChiaveReferenza)

            Dim RetDelete As Integer = Utility.DeleteRecord(DBdata, DBdataTran, "dt_fatpro_rows_ref", WhereCollection, True)
            If RetDelete < 0 Then Throw New Exception("er_EliminaReferenzaRigaProforma_" & ChiaveReferenza)

            Return True
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        End Try

    End Function
#End Region

#Region "Blocchi"

    ''' <summary>
    ''' The inner overload catches its own errors, so this catch mainly handles a failure to open.
    ''' In that case the result is the empty Ris, which holds none of the TipoBloccoMov keys and no
    ''' Errore entry.
    ''' </summary>
    Public Function ControllaBlocchiProforma(ByVal Azione As String, ByVal Elemento As String, ByVal Prodotto As String, ByVal ChiaveRigaOrdine As Integer, ByVal ChiaveTestataFattura As Integer, ByVal ReqTipoRiga As String) As Hashtable
        Dim DBOspiti As New OdbcConnection
        Dim Ris As New Hashtable
        Try
            DBOspiti.ConnectionString = Login.DBAziendaString
            DBOspiti.Open()

            ' The transaction stays Nothing, so every query in the checks runs outside a
            ' transaction.
            Dim DBOspitiTran As OdbcTransaction = Nothing
            Ris = ControllaBlocchiProforma(DBOspiti, DBOspitiTran, Azione, Elemento, Prodotto, ChiaveRigaOrdine, ChiaveTestataFattura, ReqTipoRiga)
            DBOspiti.Close()

            Return Ris
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Ris
        Finally
            If DBOspiti.State Then DBOspiti.Close()
        End Try
    End Function

    Public Function ControllaBlocchiProforma(ByRef DBData As OdbcConnection, ByVal Azione As String, ByVal Elemento As String, ByVal Prodotto As String, ByVal ChiaveRigaOrdine As Integer, ByVal ChiaveTestataFattura As Integer, ByVal ReqTipoRiga As String) As Hashtable
        Dim Ris As New Hashtable
        Try
            ' Same checks on an already open connection, again with no transaction.
            Ris = ControllaBlocchiProforma(DBData, Nothing, Azione, Elemento, Prodotto, ChiaveRigaOrdine, ChiaveTestataFattura, ReqTipoRiga)
            Return Ris
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Ris
        End Try
    End Function

    ''' <summary>
    ''' Entry point of the block checks: Azione chooses which checks run and in what order. When
    ''' every helper succeeds, the returned table holds Forzato, Avvertimento, Definitivo and
    ''' Errore, each as a Hashtable. After any failure it holds only Errore, as an ArrayList, so
    ''' callers should read Errore only through members both types share, such as Count.
    ''' </summary>
    Public Function ControllaBlocchiProforma(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Azione As String, ByVal Elemento As String, ByVal Prodotto As String, ByVal ChiaveRigaOrdine As Integer, ByVal ChiaveTestataFattura As Integer, ByVal ReqTipoRiga As String) As Hashtable
        Dim HashControlli As New Hashtable
        Try
            Dim objPw As New FunzioniPegasoWeb(Login)
            Dim ReqTipoControllo As TelnoVan.TelnoVan.TipoRigaCicloAttivo
            ' ReqTipoRiga is converted implicitly to the enum, so it must carry the numeric value
            ' as text. A non-numeric string throws and produces the error result, and an empty
            ' string leaves the enum at its default.
            If ReqTipoRiga <> "" Then ReqTipoControllo = ReqTipoRiga

            ' All four categories are created up front, so the helpers and the Count tests below
            ' can index them without a missing-key case.
            HashControlli.Add(TipoBloccoMov.Forzato, New Hashtable)
            HashControlli.Add(TipoBloccoMov.Avvertimento, New Hashtable)
            HashControlli.Add(TipoBloccoMov.Definitivo, New Hashtable)
            HashControlli.Add(TipoBloccoMov.Errore, New Hashtable)

            Select Case Azione
                Case "creafatturaproforma"
                    ' Only the customer code passed in Elemento is checked; no row or header is
                    ' read.
                    Me.ControllaBlocchiProforma_Elemento(DBData, DBDataTran, HashControlli, FunzioniPegasoWeb.BloccoMov_Funzione.FatPro, Elemento, Nothing, Nothing)

                Case "inseriscirigaliberaproforma"
                    ' Elemento is empty and ChiaveRiga is Nothing (0), so the helper takes the
                    ' customer from the invoice header's IntestatarioOriginale. If that check
                    ' failed, the Definitivo key is gone, so the late-bound Count below throws and
                    ' the catch returns the same error-only result.
                    Me.ControllaBlocchiProforma_Elemento(DBData, DBDataTran, HashControlli, FunzioniPegasoWeb.BloccoMov_Funzione.FatPro, "", Nothing, ChiaveTestataFattura)
                    'prodotto
                    If HashControlli(TipoBloccoMov.Definitivo).Count = 0 AndAlso _
                        HashControlli(TipoBloccoMov.Errore).Count = 0 AndAlso _
                        ReqTipoControllo = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto _
                    Then
                        ' Runs only when the customer check found no definitive block or error and
                        ' the requested row type is Prodotto. The 0 passed for ListaChiaviRighe
                        ' arrives as the string "0". So with an empty Prodotto, the helper falls
                        ' through to its row-key-list branch.
                        Me.ControllaBlocchiProforma_ProdottoRigheFattura(DBData, DBDataTran, HashControlli, FunzioniPegasoWeb.BloccoMov_Funzione.FatPro, Prodotto, 0, 0, 0)
                    End If

                Case "inseriscirigafatturadaordine"
                    Me.ControllaBlocchiProforma_Elemento(DBData, DBDataTran, HashControlli, FunzioniPegasoWeb.BloccoMov_Funzione.FatPro, "", Nothing, ChiaveTestataFattura)

                    ' As in the previous case, a failed customer check removes the Definitivo key,
                    ' so this Count lookup throws and the catch rebuilds the error-only result.
                    If HashControlli(TipoBloccoMov.Definitivo).Count = 0 AndAlso HashControlli(TipoBloccoMov.Errore).Count = 0 Then
                        Dim objOrdini As New FunzioniOrdiniVendita(Login)
                        ' Product blocks for a row taken from an order are evaluated by the
                        ' sales-order logic from ChiaveRigaOrdine. Its results go into the same
                        ' HashControlli under the FatPro function.
                        objOrdini.ControllaBlocchi_ProdottoRigheOrdine(DBData, DBDataTran, HashControlli, FunzioniPegasoWeb.BloccoMov_Funzione.FatPro, FunzioniOrdiniVendita.PosizioneRiga.Testata, "", ChiaveRigaOrdine, "", Nothing, "")
                    End If

                ' An unrecognised Azione runs no check and returns the four empty categories,
                ' which reads the same as finding no blocks.
                Case Else
            End Select


            Return HashControlli
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Earlier findings are discarded; the result carries a single ResultBlk whose message
            ' is er_controllablocchi.
            HashControlli = New Hashtable
            Dim ResControllo As New TelnoVan.TelnoVan.ResultBlk
            ResControllo.Messaggi = "er_controllablocchi"
            Dim TmpArray As New ArrayList
            TmpArray.Add(ResControllo)
            HashControlli.Add(TipoBloccoMov.Errore, TmpArray)

            Return HashControlli
        End Try
    End Function

    ''' <summary>
    ''' Checks the customer (element) block for FunzioneDaControllare and files the outcome under
    ''' "EL_" plus the customer code. The code comes from Elemento when given, otherwise from the
    ''' proforma row when ChiaveRiga &gt; 0, otherwise from the header when ChiaveTestata &gt; 0.
    ''' For example, Elemento "" with ChiaveTestata 12 reads header 12 and checks its
    ''' IntestatarioOriginale.
    ''' </summary>
    Public Sub ControllaBlocchiProforma_Elemento(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByRef HashControlli As Hashtable, ByVal FunzioneDaControllare As FunzioniPegasoWeb.BloccoMov_Funzione, ByVal Elemento As String, ByVal ChiaveRiga As Integer, ByVal ChiaveTestata As Integer)
        Try
            Dim objPw As New FunzioniPegasoWeb(Login)

            Dim HashBlkForzato As Hashtable = HashControlli(TipoBloccoMov.Forzato)
            Dim HashBlkBloccante As Hashtable = HashControlli(TipoBloccoMov.Definitivo)
            Dim HashBlkAvviso As Hashtable = HashControlli(TipoBloccoMov.Avvertimento)


            Dim ResControllo As New TelnoVan.TelnoVan.ResultBlk
            If Elemento <> "" Then
                ResControllo.Parametri = Elemento
            ElseIf ChiaveRiga > 0 Then
                Dim RigaOrdineCliente As FunzioniFattureProforma.RigaFatturaProforma = RecuperaRigaFatturaProforma(DBData, DBDataTran, ChiaveRiga, False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox)
                ' A missing row comes back with Chiave <= 0 rather than Nothing, and is turned
                ' into an exception so the error result is produced.
                If RigaOrdineCliente.Chiave <= 0 Then
                    Throw New Exception("er_RecuperaRigaFatturaProforma_" & ChiaveRiga)
                End If
                ' Only product rows supply a customer code; for other row types no customer check
                ' is made.
                If RigaOrdineCliente.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto Then
                    ResControllo.Parametri = RigaOrdineCliente.CodiceIntestatario
                End If

            ElseIf ChiaveTestata > 0 Then
                Dim TestataOrdineCliente As FunzioniFattureProforma.TestataFatturaProforma = RecuperaTestataFatturaProforma(DBData, DBDataTran, ChiaveTestata)
                If TestataOrdineCliente.Chiave <= 0 Then
                    Throw New Exception("Er_RecuperaTestataFatturaProforma_" & ChiaveTestata)
                End If
                ResControllo.Parametri = TestataOrdineCliente.IntestatarioOriginale
            End If

            'Prepara le partite su cui fare i controlli di blocco
            If ResControllo.Parametri <> "" Then
                ' A code already filed in any of the three categories is not queried again. This
                ' also stops Hashtable.Add from throwing on a duplicate key when several checks
                ' share one HashControlli.
                If Not HashBlkForzato.ContainsKey("EL_" & ResControllo.Parametri) AndAlso Not HashBlkAvviso.ContainsKey("EL_" & ResControllo.Parametri) AndAlso Not HashBlkBloccante.ContainsKey("EL_" & ResControllo.Parametri) Then
                    ResControllo.Nota = ""
                    ' The outcome is classified by substring. A message containing "be_" is a
                    ' definitive block and one containing "ba_" is a warning. Anything else,
                    ' including an empty message, is filed under Forzato.
                    ResControllo.Messaggi = objPw.ControllaBloccoMov(DBData, DBDataTran, FunzioniPegasoWeb.BloccoMov_Soggetto.Elemento, FunzioneDaControllare, ResControllo.Parametri, ResControllo.Nota)

                    If ResControllo.Messaggi.Contains("be_") Then
                        HashBlkBloccante.Add("EL_" & ResControllo.Parametri, ResControllo.Clone)
                    ElseIf ResControllo.Messaggi.Contains("ba_") Then
                        HashBlkAvviso.Add("EL_" & ResControllo.Parametri, ResControllo.Clone)
                    Else
                        HashBlkForzato.Add("EL_" & ResControllo.Parametri, ResControllo.Clone)
                    End If
                End If
            End If

            ' The sub-tables were changed in place, so these assignments store the same instances
            ' back.
            HashControlli(TipoBloccoMov.Forzato) = HashBlkForzato
            HashControlli(TipoBloccoMov.Avvertimento) = HashBlkAvviso
            HashControlli(TipoBloccoMov.Definitivo) = HashBlkBloccante

            '#####################################'

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            ' HashControlli is ByRef, so the caller's table is replaced. Earlier findings are
            ' lost, and only an Errore ArrayList with one er_controllablocchi entry remains.
            HashControlli = New Hashtable
            Dim ResControllo As New TelnoVan.TelnoVan.ResultBlk
            ResControllo.Messaggi = "er_controllablocchi"
            Dim TmpArray As New ArrayList
            TmpArray.Add(ResControllo)
            HashControlli(TipoBloccoMov.Errore) = TmpArray
        End Try
    End Sub
    ''' <summary>
    ''' Checks product blocks for FunzioneDaControllare and files each outcome under "PR_" plus the
    ''' product code. Only the first usable source is used, in this order: Prodotto, the row
    ''' ChiaveRiga, the key list ListaChiaviRighe, then all rows of header ChiaveTestata. For
    ''' example, Prodotto "" and ChiaveRiga 0 with a non-empty ListaChiaviRighe checks each listed
    ''' product row.
    ''' </summary>
    Public Sub ControllaBlocchiProforma_ProdottoRigheFattura(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByRef HashControlli As Hashtable, ByVal FunzioneDaControllare As FunzioniPegasoWeb.BloccoMov_Funzione, ByVal Prodotto As String, ByVal ChiaveRiga As Integer, ByVal ListaChiaviRighe As String, ByVal ChiaveTestata As Integer)
        Try
            Dim objPw As New FunzioniPegasoWeb(Login)

            'Preparazione degli hashtable per i diversi tipi di controlli
            Dim HashBlkForzato As Hashtable = HashControlli(TipoBloccoMov.Forzato)
            Dim HashBlkBloccante As Hashtable = HashControlli(TipoBloccoMov.Definitivo)
            Dim HashBlkAvviso As Hashtable = HashControlli(TipoBloccoMov.Avvertimento)

            '#####################################'
            Dim ResControllo As New TelnoVan.TelnoVan.ResultBlk
            ' Unlike the other branches, this one does not look for an existing "PR_" key, so it
            ' expects the product not to be filed yet. A duplicate makes Add throw and produces
            ' the error result.
            If Prodotto <> "" Then
                ResControllo.Parametri = Prodotto
                ResControllo.Nota = ""
                ResControllo.Messaggi = objPw.ControllaBloccoMov(DBData, DBDataTran, FunzioniPegasoWeb.BloccoMov_Soggetto.Prodotto, FunzioneDaControllare, ResControllo.Parametri, ResControllo.Nota)
                If ResControllo.Messaggi.Contains("be_") Then
                    HashBlkBloccante.Add("PR_" & ResControllo.Parametri, ResControllo.Clone)
                ElseIf ResControllo.Messaggi.Contains("ba_") Then
                    HashBlkAvviso.Add("PR_" & ResControllo.Parametri, ResControllo.Clone)
                Else
                    HashBlkForzato.Add("PR_" & ResControllo.Parametri, ResControllo.Clone)
                End If
            ElseIf ChiaveRiga > 0 Then
                Dim RigaOrdineCliente As FunzioniFattureProforma.RigaFatturaProforma = RecuperaRigaFatturaProforma(DBData, DBDataTran, ChiaveRiga, False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox)
                If RigaOrdineCliente.Chiave <= 0 Then
                    Throw New Exception("er_RecuperaRigaFatturaProforma_" & ChiaveRiga)
                End If
                ' Only product rows are checked, and a product already filed in any category is
                ' skipped.
                If RigaOrdineCliente.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto AndAlso _
                  Not HashBlkForzato.ContainsKey("PR_" & RigaOrdineCliente.Prodotto) AndAlso _
                  Not HashBlkAvviso.ContainsKey("PR_" & RigaOrdineCliente.Prodotto) AndAlso _
                  Not HashBlkBloccante.ContainsKey("PR_" & RigaOrdineCliente.Prodotto) _
                Then
                    ResControllo.Parametri = RigaOrdineCliente.Prodotto
                    ResControllo.Nota = ""
                    ResControllo.Messaggi = objPw.ControllaBloccoMov(DBData, DBDataTran, FunzioniPegasoWeb.BloccoMov_Soggetto.Prodotto, FunzioneDaControllare, ResControllo.Parametri, ResControllo.Nota)
                    If ResControllo.Messaggi.Contains("be_") Then
                        HashBlkBloccante.Add("PR_" & ResControllo.Parametri, ResControllo.Clone)
                    ElseIf ResControllo.Messaggi.Contains("ba_") Then
                        HashBlkAvviso.Add("PR_" & ResControllo.Parametri, ResControllo.Clone)
                    Else
                        HashBlkForzato.Add("PR_" & ResControllo.Parametri, ResControllo.Clone)
                    End If
                End If
            ElseIf ListaChiaviRighe <> "" Then
                ' si recuperano tutte le righe delle chiavi passate
                Dim ListaRigheFattura As ArrayList = RecuperaRigheFattureProformaDaChiaviRighe(DBData, DBDataTran, ListaChiaviRighe, False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox, "")

                ' Rows are checked in the order returned. The first definitive block stops the
                ' loop, leaving products on later rows unchecked, while warnings and forced
                ' outcomes let it continue.
                For Each RigaFattura As FunzioniFattureProforma.RigaFatturaProforma In ListaRigheFattura
                    If RigaFattura.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto AndAlso _
                        Not HashBlkForzato.ContainsKey("PR_" & RigaFattura.Prodotto) AndAlso _
                        Not HashBlkAvviso.ContainsKey("PR_" & RigaFattura.Prodotto) AndAlso _
                        Not HashBlkBloccante.ContainsKey("PR_" & RigaFattura.Prodotto) _
                   Then
                        ' ResControllo is shared across iterations and overwritten each time,
                        ' which is why the Clone result is what gets filed.
                        ResControllo.Parametri = RigaFattura.Prodotto
                        ResControllo.Nota = ""
                        ResControllo.Messaggi = objPw.ControllaBloccoMov(DBData, DBDataTran, FunzioniPegasoWeb.BloccoMov_Soggetto.Prodotto, FunzioneDaControllare, ResControllo.Parametri, ResControllo.Nota)
                        If ResControllo.Messaggi.Contains("be_") Then
                            HashBlkBloccante.Add("PR_" & ResControllo.Parametri, ResControllo.Clone)
                            Exit For
                        ElseIf ResControllo.Messaggi.Contains("ba_") Then
                            HashBlkAvviso.Add("PR_" & ResControllo.Parametri, ResControllo.Clone)
                        Else
                            HashBlkForzato.Add("PR_" & ResControllo.Parametri, ResControllo.Clone)
                        End If
                    End If
                Next
            ElseIf ChiaveTestata > 0 Then
                Dim ListaRigheFattura As New ArrayList
                ListaRigheFattura = RecuperaRigheFatturaProforma(DBData, DBDataTran, ChiaveTestata, "", False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox, 1)
                ' This branch does not filter by TipoRiga, so the Prodotto of every returned row
                ' is checked. As in the key-list branch, the first definitive block ends the loop.
                For Each RigaFattura As FunzioniFattureProforma.RigaFatturaProforma In ListaRigheFattura
                    If Not HashBlkForzato.ContainsKey("PR_" & RigaFattura.Prodotto) AndAlso _
                       Not HashBlkAvviso.ContainsKey("PR_" & RigaFattura.Prodotto) AndAlso _
                       Not HashBlkBloccante.ContainsKey("PR_" & RigaFattura.Prodotto) _
                   Then
                        ResControllo.Parametri = RigaFattura.Prodotto
                        ResControllo.Nota = ""
                        ResControllo.Messaggi = objPw.ControllaBloccoMov(DBData, DBDataTran, FunzioniPegasoWeb.BloccoMov_Soggetto.Prodotto, FunzioneDaControllare, ResControllo.Parametri, ResControllo.Nota)
                        If ResControllo.Messaggi.Contains("be_") Then
                            HashBlkBloccante.Add("PR_" & ResControllo.Parametri, ResControllo.Clone)
                            Exit For
                        ElseIf ResControllo.Messaggi.Contains("ba_") Then
                            HashBlkAvviso.Add("PR_" & ResControllo.Parametri, ResControllo.Clone)
                        Else
                            HashBlkForzato.Add("PR_" & ResControllo.Parametri, ResControllo.Clone)
                        End If
                    End If
                Next
            End If

            '#####################################'

            HashControlli(TipoBloccoMov.Forzato) = HashBlkForzato
            HashControlli(TipoBloccoMov.Avvertimento) = HashBlkAvviso
            HashControlli(TipoBloccoMov.Definitivo) = HashBlkBloccante


        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            ' Same replacement as in the element check: the caller's table keeps only the Errore
            ' list.
            HashControlli = New Hashtable
            Dim ResControllo As New TelnoVan.TelnoVan.ResultBlk
            ResControllo.Messaggi = "er_controllablocchi"
            Dim TmpArray As New ArrayList
            TmpArray.Add(ResControllo)
            HashControlli(TipoBloccoMov.Errore) = TmpArray
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Runs the preparation update for one proforma invoice (ChiaveFattura, Utente, Data) in its
    ''' own connection and transaction. It commits only when the inner overload returns True and
    ''' otherwise rolls back, logs and returns False.
    ''' </summary>
    Public Function ModificaPreparazioneFatturaProforma(ByVal ChiaveFattura As Integer, ByVal Utente As String, ByVal Data As Integer) As Boolean
        Dim DBAzienda As New OdbcConnection
        Dim DBAziendaTran As OdbcTransaction = Nothing
        Try
            DBAzienda.ConnectionString = Login.DBAziendaString
            DBAzienda.Open()

            DBAziendaTran = DBAzienda.BeginTransaction
            If Not ModificaPreparazioneFatturaProforma(DBAzienda, DBAziendaTran, ChiaveFattura, Utente, Data) Then
                Throw New Exception("er_ModificaPreparazioneFatturaProforma_" & ChiaveFattura)
            End If
            DBAziendaTran.Commit()

            DBAzienda.Close()
            Return True
        Catch ex As Exception
            If Not DBAziendaTran Is Nothing Then DBAziendaTran.Rollback()
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        Finally
            If DBAzienda.State Then DBAzienda.Close()
        End Try
    End Function

#End Region

End Class
