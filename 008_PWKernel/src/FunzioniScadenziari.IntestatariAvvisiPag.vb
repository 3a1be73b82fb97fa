' Selects dunning (solicitation) configurations for due-date entries and builds the lists of
' account holders to contact, reading everything through ODBC. RecuperaConfSollecitoDaParametri
' picks one configuration row from dt_scad_solp_conf. The CalcolaHashConfClieScad overloads open a
' connection or resolve a key string into a list of Scadenza as needed, then all end in the
' list-based version. That version asks CalcolaConfigProxSollecito for each entry's configuration
' and groups the entries by holder code. CalcolaListaIntestatariAvvisiPag instead scans payment
' rows in a date range and keeps holders whose journal causal matches and who have mail
' recipients. The holder dictionaries passed ByRef act as caches shared with the caller, and every
' public method logs failures and returns Nothing.
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.IO
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Imports Ionic.Zip
Imports System.Web.HttpUtility

Partial Public Class FunzioniScadenziari

    ''' <summary>
    ''' Returns the single best configuration matching the filters. Rows must match the company or
    ''' be blank, have a blank state and the exact TIPOPAG. CAUSALE and TIPOCAUS must be blank or
    ''' equal to the given value, and NAZIONE must be 0 or equal. GIORNI must not exceed Giorni, and
    ''' LIVELLO must be above CurrLivello when that is non-zero. If no row matches, an empty
    ''' ConfSollecito is returned; on error, Nothing.
    ''' </summary>
    Public Function RecuperaConfSollecitoDaParametri(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal CurrLivello As Integer, ByVal TipoPag As String, ByVal Causale As String, ByVal CodTipoCaus As String, ByVal LocEstEu As FunzioniAnagrafiche.LocaEst, ByVal Nazione As Integer, ByVal Giorni As Integer, ByVal RecuperaTestiInLingua As Boolean) As ConfSollecito
        Try
            ' The company code is bound to the one positional ? placeholder; the other filters are
            ' appended as literal text below.
            Dim Stringa As String = "SELECT * FROM dt_scad_solp_conf WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND (STATO IS NULL OR STATO = '')"
            ' Text values pass through Utility.ValidateString with MatchType.NumericExtended
            ' before being placed between quotes in the SQL.
            Stringa = Stringa & " AND TIPOPAG = '" & Utility.ValidateString((TipoPag & "").Trim, MatchType.NumericExtended) & "'"
            Stringa = Stringa & " AND (CAUSALE = ''"
            ' With a blank Causale the clause stays "(CAUSALE = '')", so only configurations
            ' without a causal can match.
            If (Causale & "").Trim <> "" Then
                Stringa = Stringa & " OR CAUSALE = '" & Utility.ValidateString((Causale & "").Trim, MatchType.NumericExtended) & "'"
            End If
            Stringa = Stringa & ")"

            Stringa = Stringa & " AND (TIPOCAUS = ''"
            If (CodTipoCaus & "").Trim <> "" Then
                Stringa = Stringa & " OR TIPOCAUS = '" & Utility.ValidateString((CodTipoCaus & "").Trim, MatchType.NumericExtended) & "'"
            End If
            Stringa = Stringa & ")"

            Stringa = Stringa & " AND (LOCESTEU = " & FunzioniAnagrafiche.LocaEst.Tutti & " OR LOCESTEU = " & CStr(LocEstEu)
            ' For any location other than Locale and Tutti, rows with LOCESTEU 2 are accepted as
            ' well as Tutti and the given value.
            If LocEstEu <> FunzioniAnagrafiche.LocaEst.Locale AndAlso LocEstEu <> FunzioniAnagrafiche.LocaEst.Tutti Then
                Stringa = Stringa & " OR LOCESTEU=" & 2
            End If
            Stringa = Stringa & ")"

            Stringa = Stringa & " AND (NAZIONE = 0 OR NAZIONE = " & Nazione & ")"
            ' Only configurations whose day threshold has already been reached qualify: with
            ' Giorni 45, rows with GIORNI 30 and 40 pass and a row with 60 does not.
            Stringa = Stringa & " AND GIORNI <= " & Giorni
            ' CurrLivello 0 means no level filter; otherwise only strictly higher levels are
            ' candidates, so the next step after the current one is looked for.
            If CurrLivello <> 0 Then
                Stringa = Stringa & " AND LIVELLO > " & CurrLivello
            End If
            ' The ordering decides the winner, because only the first row is read. With the same
            ' LOCESTEU and Giorni 45, GIORNI 40 beats GIORNI 30.
            Stringa = Stringa & " ORDER BY LOCESTEU DESC,GIORNI DESC"
            Dim TmpCommand As OdbcCommand = Nothing
            ' When a transaction is active on the connection, the command has to be bound to it or
            ' ODBC refuses to execute it.
            If DBDataTran Is Nothing Then
                TmpCommand = New OdbcCommand(Stringa, DBData)
            Else
                TmpCommand = New OdbcCommand(Stringa, DBData, DBDataTran)
            End If
            ' ODBC parameters are positional, so the name is irrelevant; this value fills the only
            ' ? in the query.
            TmpCommand.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            Dim TmpAdapter As New OdbcDataAdapter(TmpCommand)
            Dim TmpTable As New DataTable
            TmpAdapter.Fill(TmpTable)
            Dim TmpEnum As IEnumerator = TmpTable.Rows.GetEnumerator
            ' Stays as a default instance when the table has no rows; callers tell "not found"
            ' apart by its key.
            Dim Conf As New ConfSollecito
            Dim ArrayLingue As New ArrayList
            Dim FunzioniLingueLocal As New FunzioniLingue(Login)
            While TmpEnum.MoveNext
                ' Language texts are loaded by the row's CHIAVE only on request; otherwise the
                ' empty list is passed on.
                If RecuperaTestiInLingua Then
                    ArrayLingue = FunzioniLingueLocal.RecuperaListaLingue(DBData, DBDataTran, "dt_scad_solp_conf_desc", TmpEnum.Current("CHIAVE"), True)
                End If
                ' RiempiStrutturaConfSollecito receives the enumerator already positioned on the
                ' chosen row.
                Conf = Me.RiempiStrutturaConfSollecito(TmpEnum, ArrayLingue)
                Exit While
            End While

            Return Conf
        Catch ex As Exception
            ' Any failure is logged for the current user and turned into Nothing, so callers must
            ' check for both Nothing and an empty configuration.
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Recupera la Dictionary contenente le chiavi delle conf sollecito e per ognuna di esse le relative scadenze da mettere in lettera
    ''' </summary>
    ''' <param name="ChiaviScadenze">Le chiavi delle scadenze da mette in lettera a seguito dell'elaborazione degli scadenziari scelti dall'utente</param>
    ''' <param name="HashCausali">Hash contenente le causali vendita su cui vengono ciclati tutti gli scadenziari dopo l'elaborazione</param>
    ''' <param name="HashElem">Hash contenente gli intestatari degli scadenziari dopo l'elaborazione</param>
    ''' <param name="HashNazioni">Hash contenente le nazioni</param>
    ''' <returns>dictionary</returns>
    ''' <remarks>Se l'utente indica N chiavi, tante vengono usate per ricavare N elenchi con le chiavi delle scadenze da precessare</remarks>
    Public Function CalcolaHashConfClieScad(ByVal ChiaviScadenze As String, ByRef HashCausali As Dictionary(Of String, FunzioniAnagrafiche.CausaleVendita), ByRef HashElem As Dictionary(Of String, FunzioniElementi.AnagraficaElementi), ByRef HashNazioni As Dictionary(Of Integer, FunzioniAnagrafiche.Nazione)) As Dictionary(Of String, Tuple(Of ConfSollecito, List(Of Scadenza)))
        ' Opens its own connection from Login.DBAziendaString with no transaction; the Finally
        ' block closes it whether the work succeeds or fails.
        Dim TmpConn As New OdbcConnection
        Try
            TmpConn.ConnectionString = Login.DBAziendaString
            TmpConn.Open()
            Dim TmpTran As OdbcTransaction = Nothing
            Return CalcolaHashConfClieScad(TmpConn, TmpTran, ChiaviScadenze, HashCausali, HashElem, HashNazioni)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If TmpConn.State <> ConnectionState.Closed Then
                TmpConn.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Recupera la Dictionary contenente le chiavi delle conf sollecito e per ognuna di esse le relative scadenze da mettere in lettera
    ''' </summary>
    ''' <param name="ListScad">Le chiavi delle scadenze da mette in lettera a seguito dell'elaborazione degli scadenziari scelti dall'utente</param>
    ''' <param name="HashCausali">Hash contenente le causali vendita su cui vengono ciclati tutti gli scadenziari dopo l'elaborazione</param>
    ''' <param name="HashElem">Hash contenente gli intestatari degli scadenziari dopo l'elaborazione</param>
    ''' <param name="HashNazioni">Hash contenente le nazioni</param>
    ''' <returns>dictionary</returns>
    ''' <remarks>Se l'utente indica N chiavi, tante vengono usate per ricavare N elenchi con le chiavi delle scadenze da precessare</remarks>
    Public Function CalcolaHashConfClieScad(ByVal ListScad As ArrayList, ByRef HashCausali As Dictionary(Of String, FunzioniAnagrafiche.CausaleVendita), ByRef HashElem As Dictionary(Of String, FunzioniElementi.AnagraficaElementi), ByRef HashNazioni As Dictionary(Of Integer, FunzioniAnagrafiche.Nazione)) As Dictionary(Of String, Tuple(Of ConfSollecito, List(Of Scadenza)))
        ' Same as the string overload, but starts from a ready list of Scadenza objects on a
        ' connection it opens and closes itself.
        Dim TmpConn As New OdbcConnection
        Try
            TmpConn.ConnectionString = Login.DBAziendaString
            TmpConn.Open()
            Dim TmpTran As OdbcTransaction = Nothing
            Return CalcolaHashConfClieScad(TmpConn, TmpTran, ListScad, HashCausali, HashElem, HashNazioni)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If TmpConn.State <> ConnectionState.Closed Then
                TmpConn.Close()
            End If
        End Try
    End Function

    Public Function CalcolaHashConfClieScad(ByRef DBData As OdbcConnection, ByVal ChiaviScadenze As String, ByRef HashCausali As Dictionary(Of String, FunzioniAnagrafiche.CausaleVendita), ByRef HashElem As Dictionary(Of String, FunzioniElementi.AnagraficaElementi), ByRef HashNazioni As Dictionary(Of Integer, FunzioniAnagrafiche.Nazione)) As Dictionary(Of String, Tuple(Of ConfSollecito, List(Of Scadenza)))
        Try
            ' Passes Nothing as the transaction, so the commands run outside any transaction on
            ' the caller's open connection.
            Return CalcolaHashConfClieScad(DBData, Nothing, ChiaviScadenze, HashCausali, HashElem, HashNazioni)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function CalcolaHashConfClieScad(ByRef DBData As OdbcConnection, ByVal ListaScad As ArrayList, ByRef HashCausali As Dictionary(Of String, FunzioniAnagrafiche.CausaleVendita), ByRef HashElem As Dictionary(Of String, FunzioniElementi.AnagraficaElementi), ByRef HashNazioni As Dictionary(Of Integer, FunzioniAnagrafiche.Nazione)) As Dictionary(Of String, Tuple(Of ConfSollecito, List(Of Scadenza)))
        Try
            Return CalcolaHashConfClieScad(DBData, Nothing, ListaScad, HashCausali, HashElem, HashNazioni)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function CalcolaHashConfClieScad(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal ChiaviScadenze As String, ByRef HashCausali As Dictionary(Of String, FunzioniAnagrafiche.CausaleVendita), ByRef HashElem As Dictionary(Of String, FunzioniElementi.AnagraficaElementi), ByRef HashNazioni As Dictionary(Of Integer, FunzioniAnagrafiche.Nazione)) As Dictionary(Of String, Tuple(Of ConfSollecito, List(Of Scadenza)))
        Try
            ' Turns the key string into Scadenza objects. A Nothing result is raised as an
            ' exception carrying the keys, then logged, and the method returns Nothing.
            Dim ListaScad As ArrayList = PrelevaListaScadenze(DBData, DBDataTran, ChiaviScadenze)
            If ListaScad Is Nothing Then
                Throw New Exception("er_PrelevaListaScadenze_" & (ChiaviScadenze))
            End If
            Return CalcolaHashConfClieScad(DBData, DBDataTran, ListaScad, HashCausali, HashElem, HashNazioni)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Recupera la Dictionary contenente le chiavi delle conf sollecito e per ognuna di esse le relative scadenze da mettere in lettera
    ''' </summary>
    ''' <param name="ListaScad">Le scadenze da mette in lettera a seguito dell'elaborazione degli scadenziari scelti dall'utente</param>
    ''' <param name="HashCausali">Hash contenente le causali vendita su cui vengono ciclati tutti gli scadenziari dopo l'elaborazione</param>
    ''' <param name="HashElem">Hash contenente gli intestatari degli scadenziari dopo l'elaborazione</param>
    ''' <param name="HashNazioni">Hash contenente le nazioni</param>
    ''' <returns>dictionary</returns>
    ''' <remarks>Se l'utente indica N chiavi, tante vengono usate per ricavare N elenchi con le chiavi delle scadenze da precessare</remarks>
    Public Function CalcolaHashConfClieScad(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal ListaScad As ArrayList, ByRef HashCausali As Dictionary(Of String, FunzioniAnagrafiche.CausaleVendita), ByRef HashElem As Dictionary(Of String, FunzioniElementi.AnagraficaElementi), ByRef HashNazioni As Dictionary(Of Integer, FunzioniAnagrafiche.Nazione)) As Dictionary(Of String, Tuple(Of ConfSollecito, List(Of Scadenza)))
        ' Groups the given entries by holder code, pairing each holder with one configuration.
        ' Entries are dropped when they have no holder, when no configuration applies, or when the
        ' holder has no mail recipients. A missing holder or a failed recipient lookup aborts the
        ' whole computation, and the result is Nothing.
        Try
            Dim TmpConfSollecito As New ConfSollecito
            Dim TmpConfSollecito2 As New ConfSollecito
            Dim TmpElem As New FunzioniElementi.AnagraficaElementi
            Dim LocFunzioniElementi As New FunzioniElementi(Login)
            Dim LocFunzioniInvioDocumenti As New FunzioniInvioDocumenti(Login)

            Dim HashConf As New Hashtable
            Dim HashResult As New Dictionary(Of String, Tuple(Of ConfSollecito, List(Of Scadenza)))
            ' Caches the recipient list per holder code, so it is computed once per holder. It
            ' uses the TipoDoc of the first configuration found for that holder, even if later
            ' entries get another configuration.
            Dim ConfBaseCliente As New Hashtable
            Dim ArrayMail As ArrayList = Nothing
            Dim TmpSca As Scadenza
            ' Each element is cast to Scadenza; an element of another type raises an exception,
            ' which ends in the Catch.
            For Each TmpSca In ListaScad
                ' Entries with a blank or missing holder are skipped without error.
                If (TmpSca.Intestatario & "").Trim <> "" Then
                    ArrayMail = Nothing
                    ' HashElem belongs to the caller; holders loaded here are added to it, so
                    ' later entries and later calls reuse them.
                    If HashElem.ContainsKey((TmpSca.Intestatario & "").Trim) Then
                        TmpElem = HashElem.Item((TmpSca.Intestatario & "").Trim)
                    Else
                        TmpElem = LocFunzioniElementi.PrelevaAnagraficaElementi(DBData, DBDataTran, (TmpSca.Intestatario & "").Trim, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, False, False, False, False)
                        ' An empty Codice means the holder was not found, and this stops the
                        ' processing of every entry.
                        If (TmpElem.Codice & "").Trim = "" Then
                            Throw New Exception("er_PrelevaAnagraficaElementi_" & (TmpSca.Intestatario & "").Trim)
                        End If
                        HashElem.Add((TmpSca.Intestatario & "").Trim, TmpElem)
                    End If

                    ' A configuration with key 0 or less means no reminder applies to this entry,
                    ' so it is not added to the result.
                    TmpConfSollecito = Me.CalcolaConfigProxSollecito(DBData, DBDataTran, TmpSca, HashCausali, HashElem, HashNazioni)
                    If TmpConfSollecito.Chiave > 0 Then
                        If ConfBaseCliente.ContainsKey((TmpElem.Codice & "").Trim) Then
                            ArrayMail = ConfBaseCliente.Item((TmpElem.Codice & "").Trim)
                        Else
                            ArrayMail = LocFunzioniInvioDocumenti.InsericiMailInTransito_CalcolaListaDestinatari(DBData, DBDataTran, TmpElem.Codice, TmpConfSollecito.TipoDoc)
                            If ArrayMail Is Nothing Then
                                Throw New Exception("er_CalcolaListaDestinatari_" & TmpElem.Codice & "_" & TmpConfSollecito.TipoDoc)
                            End If
                            ConfBaseCliente.Add((TmpElem.Codice & "").Trim, ArrayMail)
                        End If
                        ' Holders with an empty recipient list get no entry in the result, and
                        ' their entries are silently skipped.
                        If ArrayMail.Count > 0 Then
                            If HashConf.ContainsKey(TmpConfSollecito.Chiave) = False Then
                                HashConf.Add(TmpConfSollecito.Chiave, TmpConfSollecito)
                            End If
                            ' The holder keeps the highest-level configuration seen. For example,
                            ' entry A gets level 1, then B gets level 2: the pair becomes (level
                            ' 2, [A, B]). Then C at level 1 is only appended, giving (level 2, [A,
                            ' B, C]).
                            If HashResult.ContainsKey((TmpElem.Codice & "").Trim) Then
                                If HashResult.Item((TmpElem.Codice & "").Trim).Item1.Livello < TmpConfSollecito.Livello Then
                                    Dim ListaScadInterna As List(Of Scadenza) = HashResult.Item((TmpElem.Codice & "").Trim).Item2
                                    ListaScadInterna.Add(TmpSca)
                                    ' Tuple items are read-only, so a new tuple is built around
                                    ' the same list with the higher configuration.
                                    HashResult.Item((TmpElem.Codice & "").Trim) = New Tuple(Of ConfSollecito, List(Of Scadenza))(TmpConfSollecito, ListaScadInterna)
                                Else
                                    HashResult.Item((TmpElem.Codice & "").Trim).Item2.Add(TmpSca)
                                End If
                            Else
                                Dim ListaScadInterna As New List(Of Scadenza)
                                ListaScadInterna.Add(TmpSca)
                                HashResult.Add((TmpElem.Codice & "").Trim, New Tuple(Of ConfSollecito, List(Of Scadenza))(TmpConfSollecito, ListaScadInterna))
                            End If
                        End If
                    End If
                End If
            Next
            Return HashResult
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Funzione che carica la lista intestatari anagrafici per ogni avviso di pagamento
    ''' </summary>
    ''' <param name="hashElementi"></param>
    ''' <returns></returns>
    ''' <remarks>Funzione nata per svincolare l'avvisatore di pagamento dall'istanza che lo avvia. Rispetto a 
    ''' Calcolalistaintestatariavvisipag viene passato l'hash locale, e si lavora quindi su quello attualmente istanziato che contiene
    ''' solo conf avviso scelte dall'utente nella checklist della maschera di interfaccia (e non quelle configurate nella distinta)</remarks>
    Public Function CalcolaListaIntestatariAvvisiPag(ByVal DatePartenzaAnalisi As Date, ByVal DateFineAnalisi As Date, ByVal ObjConfigAvviso As ConfAvvisoPagamento, ByRef hashElementi As Dictionary(Of String, FunzioniElementi.AnagraficaElementi)) As Dictionary(Of String, FunzioniElementi.AnagraficaElementi)
        Dim TmpConn As New OdbcConnection
        Try
            TmpConn.ConnectionString = Login.DBAziendaString
            TmpConn.Open()
            Dim TmpTran As OdbcTransaction = Nothing
            Return CalcolaListaIntestatariAvvisiPag(TmpConn, TmpTran, DatePartenzaAnalisi, DateFineAnalisi, ObjConfigAvviso, hashElementi)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If TmpConn.State <> ConnectionState.Closed Then
                TmpConn.Close()
            End If
        End Try
    End Function

    Public Function CalcolaListaIntestatariAvvisiPag(ByRef Dbdata As OdbcConnection, ByVal DatePartenzaAnalisi As Date, ByVal DateFineAnalisi As Date, ByVal ObjConfigAvviso As ConfAvvisoPagamento, ByRef hashElementi As Dictionary(Of String, FunzioniElementi.AnagraficaElementi)) As Dictionary(Of String, FunzioniElementi.AnagraficaElementi)
        Try
            ' Runs on the caller's connection without a transaction.
            Return CalcolaListaIntestatariAvvisiPag(Dbdata, Nothing, DatePartenzaAnalisi, DateFineAnalisi, ObjConfigAvviso, hashElementi)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the holders to notify, keyed by holder code. A holder is kept when a payment row in
    ''' the date range and payment types has a header with a journal record whose causal is in
    ''' CodCausCont, and the holder has at least one mail recipient. A missing header, journal
    ''' record or holder makes the whole result Nothing.
    ''' </summary>
    Public Function CalcolaListaIntestatariAvvisiPag(ByRef Dbdata As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal DatePartenzaAnalisi As Date, ByVal DateFineAnalisi As Date, ByVal ObjConfigAvviso As ConfAvvisoPagamento, ByRef hashElementi As Dictionary(Of String, FunzioniElementi.AnagraficaElementi)) As Dictionary(Of String, FunzioniElementi.AnagraficaElementi)
        Try
            Dim LocFunzioniElementi As New FunzioniElementi(Login)
            Dim LocFunzioniInvioDocumenti As New FunzioniInvioDocumenti(Login)
            Dim LocFunzioniContabilita As New FunzioniContabilita(Login)
            Dim HashNuoviClienteCheHannoErroriOggi As New Dictionary(Of String, FunzioniElementi.AnagraficaElementi)

            Dim RecTestataPagamentoLoc As New TestataPagamento
            Dim AnagraficaElementiLocale As New FunzioniElementi.AnagraficaElementi
            ' Payment headers are cached by key because several rows can share the same
            ' CHIAVEPAGAMENTO.
            Dim HashTestataPagamento As New Dictionary(Of Integer, TestataPagamento)
            Dim HashConfigBaseCliente As New Dictionary(Of String, ArrayList)
            Dim ArrayMail As ArrayList = Nothing
            Dim RecGiornaleLocal As New FunzioniContabilita.RecordGiornale

            ' TipoPagamento is a comma-separated list, split without trimming. "A,B" produces "IN
            ' (?,?)" bound to "A" and "B". An empty string gives one placeholder bound to "".
            Dim TipiPagamento() As String = ObjConfigAvviso.TipoPagamento.Split(","c)
            Dim Stringa As String = "SELECT CHIAVEPAGAMENTO,INTESTATARIO from vl_scad_pag_rows WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='')"
            Stringa = Stringa & " AND TIPOSCADENZIARIO=" & 1
            ' Both bounds are inclusive and written as unquoted yyyyMMdd numbers, so the time part
            ' of the dates is ignored.
            Stringa = Stringa & " AND DATAPAGAMENTO>=" & DatePartenzaAnalisi.ToString("yyyyMMdd")
            Stringa = Stringa & " AND DATAPAGAMENTO<=" & DateFineAnalisi.ToString("yyyyMMdd")
            Stringa = Stringa & " AND TIPOPAGAMENTO IN (" & String.Join(",", Enumerable.Repeat("?", TipiPagamento.Length)) & ")"
            ' Unlike RecuperaConfSollecitoDaParametri, the transaction argument is always passed,
            ' even when it is Nothing.
            Dim TmpCommand As New OdbcCommand(Stringa, Dbdata, DBDataTran)
            ' Parameter order must follow the placeholders: the company first, then one value per
            ' payment type in split order.
            TmpCommand.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            For Each TipoPagamento As String In TipiPagamento
                TmpCommand.Parameters.AddWithValue("@TIPOPAGAMENTO", TipoPagamento)
            Next
            Dim TmpAdapter As New OdbcDataAdapter(TmpCommand)
            Dim TmpTable As New DataTable
            TmpAdapter.Fill(TmpTable)

            For Each DrCurr As DataRow In TmpTable.Rows
                ArrayMail = Nothing
                RecGiornaleLocal = Nothing
                ' Rows are skipped once the holder is in the result. This relies on the loaded
                ' Codice being the same trimmed value as INTESTATARIO, because the result is keyed
                ' by Codice.
                If Not HashNuoviClienteCheHannoErroriOggi.ContainsKey((DrCurr("INTESTATARIO") & "").trim) Then
                    ' A header key of 0 or less means the payment was not found, and this aborts
                    ' the whole analysis.
                    If HashTestataPagamento.ContainsKey(CInt(DrCurr("CHIAVEPAGAMENTO"))) = False Then
                        RecTestataPagamentoLoc = RecuperaTestataPagamento(Dbdata, DBDataTran, CInt(DrCurr("CHIAVEPAGAMENTO")))
                        If RecTestataPagamentoLoc.Chiave <= 0 Then
                            Throw New Exception("er_RecuperaTestataPagamento_" & DrCurr("CHIAVEPAGAMENTO"))
                        End If
                        HashTestataPagamento.Add(RecTestataPagamentoLoc.Chiave, RecTestataPagamentoLoc)
                    Else
                        RecTestataPagamentoLoc = HashTestataPagamento.Item(CInt(DrCurr("CHIAVEPAGAMENTO")))
                        If RecTestataPagamentoLoc.Chiave <= 0 Then
                            Throw New Exception("er_RecuperaTestataPagamento_" & DrCurr("CHIAVEPAGAMENTO"))
                        End If
                    End If
                    ' Payments without a journal link (KRegCont 0 or less) are ignored, because
                    ' the causal check needs the journal record.
                    If RecTestataPagamentoLoc.KRegCont > 0 Then
                        RecGiornaleLocal = LocFunzioniContabilita.RecuperaRecordGiornale(Dbdata, DBDataTran, RecTestataPagamentoLoc.KRegCont)
                        If RecGiornaleLocal.Chiave <= 0 Then
                            Throw New Exception("er_RecuperaRecordGiornale_" & RecTestataPagamentoLoc.KRegCont)
                        End If
                        ' Wrapping both sides in commas matches whole codes only. With CodCausCont
                        ' "X1,X2", causal "X2" matches ",X2," inside ",X1,X2,", while "X" does
                        ' not.
                        If ("," & ObjConfigAvviso.CodCausCont & ",").IndexOf("," & (RecGiornaleLocal.CausCont & "").Trim & ",") <> -1 Then
                            ' hashElementi is the caller's cache; holders read from the database
                            ' are added to it for reuse.
                            If hashElementi.ContainsKey((DrCurr("INTESTATARIO") & "").Trim) = False Then
                                AnagraficaElementiLocale = LocFunzioniElementi.PrelevaAnagraficaElementi(Dbdata, DBDataTran, (DrCurr("INTESTATARIO") & "").Trim, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, False, False, False, False)
                                If (AnagraficaElementiLocale.Codice & "").Trim = "" Then
                                    Throw New Exception("er_PrelevaAnagraficaElementi_" & (DrCurr("INTESTATARIO") & "").Trim)
                                Else
                                    hashElementi.Add((DrCurr("INTESTATARIO") & "").Trim, AnagraficaElementiLocale)
                                End If
                            Else
                                AnagraficaElementiLocale = hashElementi.Item((DrCurr("INTESTATARIO") & "").Trim)
                                If (AnagraficaElementiLocale.Codice & "").Trim = "" Then
                                    Throw New Exception("er_PrelevaAnagraficaElementi_" & (DrCurr("INTESTATARIO") & "").Trim)
                                End If
                            End If

                            ' Recipients are looked up once per holder with the TipoDoc of this
                            ' notice configuration, and later rows reuse the cached list.
                            If HashConfigBaseCliente.ContainsKey((AnagraficaElementiLocale.Codice & "").Trim) Then
                                ArrayMail = HashConfigBaseCliente.Item((AnagraficaElementiLocale.Codice & "").Trim)
                            Else
                                ArrayMail = LocFunzioniInvioDocumenti.InsericiMailInTransito_CalcolaListaDestinatari(Dbdata, DBDataTran, (AnagraficaElementiLocale.Codice & "").Trim, ObjConfigAvviso.TipoDoc)
                                If ArrayMail Is Nothing Then
                                    Throw New Exception("er_CalcolaListaDestinatari_" & (AnagraficaElementiLocale.Codice & "").Trim & "_" & ObjConfigAvviso.TipoDoc)
                                End If
                                HashConfigBaseCliente.Add((AnagraficaElementiLocale.Codice & "").Trim, ArrayMail)
                            End If
                            ' Holders without recipients are not added. Their later rows repeat
                            ' the checks, but they still get no entry, because the cached list
                            ' stays empty.
                            If ArrayMail.Count > 0 Then
                                HashNuoviClienteCheHannoErroriOggi.Add((AnagraficaElementiLocale.Codice & "").Trim, AnagraficaElementiLocale)
                            End If
                        End If
                    End If
                End If
            Next
            Return HashNuoviClienteCheHannoErroriOggi
        Catch ex As Exception
            ' Any exception, including the ones raised above for missing records, is logged and
            ' reported to the caller as Nothing.
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

End Class
