' Works out document and protocol numbers from an accounting causal and its numbering counter,
' splits structured codes into named or positional parts, and releases counter locks. Each
' numbering path first resolves whether the party is domestic, EU or non-EU, then the causal, then
' the counter's code configuration, and only then decides whether an existing number can be kept
' or a new one must be drawn from the counter. Drawing a number releases the session's counter
' locks beforehand unless the caller opts out. All methods log exceptions and return Nothing or
' False instead of throwing, so callers must test the result.
Imports Ionic.Zip
Imports System.Web.Mail
Imports System.Data.Odbc
Imports System.Web
Imports System.Xml.Serialization
Imports System.Drawing.Imaging
Imports VB = Microsoft.VisualBasic

Partial Public Class FunzioniPegasoWeb

    ''' <summary>
    ''' Front end for protocol numbering: classifies the party by nation, resolves the accounting
    ''' causal code (the explicit CodCausCont if given, otherwise the one configured for cycle,
    ''' causal type, party and classification) and loads the causal before delegating to the
    ''' overload that does the numbering. The classification is passed on so that overload can
    ''' resolve a missing old causal the same way.
    ''' </summary>
    Public Function calcolaNumProtoDaCausCont(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ObjElemento As FunzioniElementi.AnagraficaElementi,
                                              cicloAttPass As FunzioniAnagrafiche.TipoCausale, tipoCausale As String,
                                              CodCausCont As String, dataProtocollo As String, oldNumProtocollo As String, oldDataProtocollo As Integer,
                                              oldCausale As String, OldTipoCausale As String, OldCausCont As String, ByRef listConfNumDoc As ArrayList,
                                              contatoreDefinitivo As Boolean, NoSblocco As Boolean, Optional FattEle As FunzioniAnagraficheCoge.StatoPresenzaFattEle = FunzioniAnagraficheCoge.StatoPresenzaFattEle.NonImpostato, Optional NoIva As Boolean = False, Optional CodContatoreProto As String = "") As String
        Try
            Dim ObjAnagrafiche As New FunzioniAnagrafiche(Login)
            Dim codCausCont1 As String = ""
            Dim LocaleEstero As FunzioniAnagrafiche.LocaEst = FunzioniAnagrafiche.LocaEst.Nessuno
            Dim objNazione As New FunzioniAnagrafiche.Nazione
            Dim ObJCausaleCont As New FunzioniAnagrafiche.CausaleContabile
            Dim ObJCausaleCont2 As New FunzioniAnagrafiche.CausaleContabile

            ' A party in the company's own nation is local; any other nation must exist in the
            ' registry, and its UE flag picks EU or non-EU.
            If ObjElemento.Nazione = Login.NazioneAzienda Then
                LocaleEstero = FunzioniAnagrafiche.LocaEst.Locale
            Else
                objNazione = ObjAnagrafiche.RecuperaNazione(DBdata, DBdataTran, ObjElemento.Nazione)
                If objNazione.Codice <= 0 Then Throw New Exception("er_RecuperaNazione_" & ObjElemento.Nazione)

                If objNazione.UE Then
                    LocaleEstero = FunzioniAnagrafiche.LocaEst.Cee
                Else
                    LocaleEstero = FunzioniAnagrafiche.LocaEst.ExtraCee
                End If
            End If

            If (CodCausCont & "").Trim = "" Then
                codCausCont1 = ObjAnagrafiche.RecuperaCodiceCausaleContDaConf(DBdata, DBdataTran, cicloAttPass, tipoCausale, (ObjElemento.Codice & "").Trim, LocaleEstero, FattEle, NoIva)
            Else
                codCausCont1 = (CodCausCont & "").Trim
            End If
            ' Either branch can leave the code empty, so an unresolved causal stops here rather
            ' than loading a blank record.
            If (codCausCont1 & "").Trim = "" Then Throw New Exception("er_causalecont")

            ' RECUPERO LA CAUSALE CONTABILE PER IL NUM DOCUMENTO
            ObJCausaleCont = ObjAnagrafiche.RecuperaCausaleContabile(DBdata, DBdataTran, (codCausCont1 & "").Trim)
            ' A causal that is not found comes back with an empty Codice, which is treated as an
            ' error.
            If (ObJCausaleCont.Codice & "").Trim = "" Then Throw New Exception("er_RecuperaCausaleContabile_" & (codCausCont1 & "").Trim)
            Return calcolaNumProtoDaCausCont(DBdata, DBdataTran, ObjElemento, cicloAttPass, ObJCausaleCont, dataProtocollo, oldNumProtocollo, oldDataProtocollo, oldCausale, OldTipoCausale, OldCausCont, listConfNumDoc, contatoreDefinitivo, NoSblocco, LocaleEstero, FattEle, NoIva, CodContatoreProto)

        Catch ex As Exception
            ' Errors from this method or from the delegated overload end here, so the caller only
            ' sees Nothing.
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the protocol number to use: the old one when it can be kept, otherwise a fresh value
    ''' from the counter. On success listConfNumDoc is replaced with the counter's code
    ''' configuration so the caller can reuse it.
    ''' </summary>
    Public Function calcolaNumProtoDaCausCont(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ObjElemento As FunzioniElementi.AnagraficaElementi,
                                              cicloAttPass As FunzioniAnagrafiche.TipoCausale, ObJCausaleCont As FunzioniAnagrafiche.CausaleContabile,
                                              dataProtocollo As String, oldNumProtocollo As String, oldDataProtocollo As Integer,
                                              oldCausale As String, OldTipoCausale As String, OldCausCont As String, ByRef listConfNumDoc As ArrayList,
                                              contatoreDefinitivo As Boolean, NoSblocco As Boolean, LocaleEstero As FunzioniAnagrafiche.LocaEst, FattEle As FunzioniAnagraficheCoge.StatoPresenzaFattEle,
                                              NoIva As Boolean, CodContatoreProtoPass As String) As String
        Try
            Dim objAnagrafiche As New FunzioniAnagrafiche(Login)
            Dim Causale2 As New FunzioniAnagrafiche.CausaleContabile
            Dim codCausCont2 As String = ""

            ' A non-blank CodContatoreProtoPass overrides the counter named by the causal, and it
            ' is also the value compared with the old causal's counter further down.
            If (CodContatoreProtoPass & "").Trim = "" Then
                codCausCont2 = ObJCausaleCont.CodContatoreNumProto
            Else
                codCausCont2 = (CodContatoreProtoPass & "").Trim
            End If

            ' Loads the "DOC" configuration rows of the chosen counter; a counter without rows
            ' cannot produce a number.
            listConfNumDoc = recuperaConfCodici(DBdata, DBdataTran, "DOC", (codCausCont2 & "").Trim, Nothing)
            If listConfNumDoc.Count <= 0 Then Throw New Exception("er_listConfNumDoc_" & (codCausCont2 & "").Trim)

            ' se la data del documento è la stessa di quella di partenza oppure se il tipo del contatore è ANNUO
            ' allora NON ricalcolo il num del documento

            Dim calcoladoc As Boolean = True
            ' The year is the first four characters, so dataProtocollo must start with a
            ' four-digit year (yyyyMMdd form); a shorter string makes Substring throw and the
            ' method returns Nothing.
            Dim annoDataDoc1 As Integer = dataProtocollo.ToString.Substring(0, 4)
            Dim annoDataDoc2 As Integer
            ' With no previous number a new one is always calculated; with one, it is kept unless
            ' a year change or a counter change below forces a new one.
            If (oldNumProtocollo & "").Trim <> "" Then
                calcoladoc = False

                If Utility.IsDate(oldDataProtocollo) Then
                    annoDataDoc2 = oldDataProtocollo.ToString.Substring(0, 4)

                    ' A year change matters only if any configuration row is yearly numbering or a
                    ' year part; a continuous counter keeps the old number across years.
                    If annoDataDoc2 <> annoDataDoc1 Then
                        For Each confCod As confCodici In listConfNumDoc
                            If confCod.tipo = tipoConfCodici.numAnnuale OrElse
                                    confCod.tipo = tipoConfCodici.anno Then
                                calcoladoc = True
                                Exit For
                            End If
                        Next
                    End If
                End If

                ' Only when the causal itself changed: the old causal is resolved (from
                ' OldTipoCausale and the current classification if its code was not stored) and
                ' its protocol counter compared with the one in use.
                If calcoladoc = False AndAlso (OldCausCont & "").Trim <> (ObJCausaleCont.Codice & "").Trim Then
                    Dim codCausCont1 As String = ""

                    If (OldCausCont & "").Trim = "" Then
                        ' devo recuperare la causale contabile SE la causale contabile precedente NON era presente
                        codCausCont1 = objAnagrafiche.RecuperaCodiceCausaleContDaConf(DBdata, DBdataTran, cicloAttPass, OldTipoCausale, (ObjElemento.Codice & "").Trim, LocaleEstero, FattEle, NoIva)
                    Else
                        codCausCont1 = (OldCausCont & "").Trim
                    End If
                    If (codCausCont1 & "").Trim = "" Then Throw New Exception("er_causalecont")

                    ' RECUPERO LA CAUSALE CONTABILE PER IL NUM DOCUMENTO
                    Causale2 = objAnagrafiche.RecuperaCausaleContabile(DBdata, DBdataTran, (codCausCont1 & "").Trim)
                    If (Causale2.Codice & "").Trim = "" Then Throw New Exception("er_RecuperaCausaleContabile_" & (codCausCont1 & "").Trim)

                    ' Same causal counter on both sides means the old number still belongs to the
                    ' same sequence, so it is kept even though the causal changed.
                    If (codCausCont2 & "").Trim <> Causale2.CodContatoreNumProto Then
                        ' se il contatore è diverso allora lo aggiorno
                        calcoladoc = True
                    End If
                End If
            End If

            Dim numDoc As String = ""

            If calcoladoc Then
                ' Before drawing a number, counter rows locked by the current session ID are
                ' released, unless the caller already handles that (NoSblocco).
                If Not NoSblocco Then
                    ' devo sbloccare il contatore
                    If Not SbloccaContatore(DBdata, DBdataTran, False, "SessionID", "") Then Throw New Exception("er_SbloccaContatore_" & (codCausCont2 & "").Trim)
                End If

                ' calcolo il nuovo num del documento partendo dalla causale contabile e dal relativo contatore
                numDoc = calcolaNumDoc_Contatore(DBdata, DBdataTran, listConfNumDoc, annoDataDoc1, contatoreDefinitivo)
            Else
                ' Kept numbers are returned exactly as passed, without trimming.
                numDoc = oldNumProtocollo
            End If

            Return numDoc

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Front end for document numbering, identical in its steps to the protocol version but without
    ''' a counter override: classifies the party, resolves and loads the accounting causal, then
    ''' delegates to the overload below.
    ''' </summary>
    Public Function calcolaNumDocDaCausCont(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction,
                                            ObjElemento As FunzioniElementi.AnagraficaElementi, cicloAttPass As FunzioniAnagrafiche.TipoCausale,
                                            tipoCausale As String, CodCausCont As String, dataDOC As String, oldNumDoc As String, oldDataDoc As Integer,
                                            oldCausale As String, OldTipoCausale As String, OldCausCont As String, ByRef listConfNumDoc As ArrayList,
                                            contatoreDefinitivo As Boolean, NoSblocco As Boolean, FattEle As FunzioniAnagraficheCoge.StatoPresenzaFattEle, NoIva As Boolean) As String
        Try
            Dim ObjAnagrafiche As New FunzioniAnagrafiche(Login)
            Dim codCausCont1 As String = ""
            Dim LocaleEstero As FunzioniAnagrafiche.LocaEst = FunzioniAnagrafiche.LocaEst.Nessuno
            Dim objNazione As New FunzioniAnagrafiche.Nazione
            Dim ObJCausaleCont As New FunzioniAnagrafiche.CausaleContabile
            Dim ObJCausaleCont2 As New FunzioniAnagrafiche.CausaleContabile

            If ObjElemento.Nazione = Login.NazioneAzienda Then
                LocaleEstero = FunzioniAnagrafiche.LocaEst.Locale
            Else
                objNazione = ObjAnagrafiche.RecuperaNazione(DBdata, DBdataTran, ObjElemento.Nazione)
                If objNazione.Codice <= 0 Then Throw New Exception("er_RecuperaNazione_" & ObjElemento.Nazione)

                If objNazione.UE Then
                    LocaleEstero = FunzioniAnagrafiche.LocaEst.Cee
                Else
                    LocaleEstero = FunzioniAnagrafiche.LocaEst.ExtraCee
                End If
            End If

            If (CodCausCont & "").Trim = "" Then
                codCausCont1 = ObjAnagrafiche.RecuperaCodiceCausaleContDaConf(DBdata, DBdataTran, cicloAttPass, tipoCausale, (ObjElemento.Codice & "").Trim, LocaleEstero, FattEle, NoIva)
            Else
                codCausCont1 = (CodCausCont & "").Trim
            End If
            ' An empty result from either branch means no causal applies.
            If (codCausCont1 & "").Trim = "" Then Throw New Exception("er_causalecont")

            ' RECUPERO LA CAUSALE CONTABILE PER IL NUM DOCUMENTO
            ObJCausaleCont = ObjAnagrafiche.RecuperaCausaleContabile(DBdata, DBdataTran, (codCausCont1 & "").Trim)
            ' A blank Codice on the loaded record means the causal does not exist.
            If (ObJCausaleCont.Codice & "").Trim = "" Then Throw New Exception("er_RecuperaCausaleContabile_" & (codCausCont1 & "").Trim)

            Return calcolaNumDocDaCausCont(DBdata, DBdataTran, ObjElemento, cicloAttPass, ObJCausaleCont, dataDOC, oldNumDoc, oldDataDoc, oldCausale, OldTipoCausale, OldCausCont, listConfNumDoc, contatoreDefinitivo, NoSblocco, LocaleEstero, FattEle, NoIva)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the document number to keep or draw, using the causal's document counter
    ''' (CodContatoreNumDoc) rather than the protocol counter; listConfNumDoc receives that
    ''' counter's configuration.
    ''' </summary>
    Public Function calcolaNumDocDaCausCont(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction,
                                            ObjElemento As FunzioniElementi.AnagraficaElementi, cicloAttPass As FunzioniAnagrafiche.TipoCausale,
                                            ObJCausaleCont As FunzioniAnagrafiche.CausaleContabile, dataDOC As String, oldNumDoc As String, oldDataDoc As Integer,
                                            oldCausale As String, OldTipoCausale As String, OldCausCont As String, ByRef listConfNumDoc As ArrayList,
                                            contatoreDefinitivo As Boolean, NoSblocco As Boolean, LocaleEstero As FunzioniAnagrafiche.LocaEst, FattEle As FunzioniAnagraficheCoge.StatoPresenzaFattEle, NoIva As Boolean) As String
        Try
            Dim objAnagrafiche As New FunzioniAnagrafiche(Login)
            Dim codCausCont2 As String = ""
            Dim Causale2 As New FunzioniAnagrafiche.CausaleContabile

            listConfNumDoc = recuperaConfCodici(DBdata, DBdataTran, "DOC", ObJCausaleCont.CodContatoreNumDoc, Nothing)
            If listConfNumDoc.Count <= 0 Then Throw New Exception("er_listConfNumDoc_" & ObJCausaleCont.CodContatoreNumDoc)

            ' se la data del documento è la stessa di quella di partenza oppure se il tipo del contatore è ANNUO
            ' allora NON ricalcolo il num del documento

            Dim calcoladoc As Boolean = True
            ' dataDOC must begin with a four-digit year; anything shorter throws inside Substring
            ' and the result is Nothing.
            Dim annoDataDoc1 As Integer = dataDOC.ToString.Substring(0, 4)
            Dim annoDataDoc2 As Integer
            ' No old number forces a calculation; an existing one is kept unless the year or the
            ' counter changes.
            If (oldNumDoc & "").Trim <> "" Then
                calcoladoc = False

                If Utility.IsDate(oldDataDoc) Then
                    annoDataDoc2 = oldDataDoc.ToString.Substring(0, 4)

                    ' Example: old date in one year and new date in the next, with a configuration
                    ' holding an anno row, gives calcoladoc True and a new number; with only fixed
                    ' or progressive rows the old number stays.
                    If annoDataDoc2 <> annoDataDoc1 Then
                        For Each confCod As confCodici In listConfNumDoc
                            If confCod.tipo = tipoConfCodici.numAnnuale OrElse
                                    confCod.tipo = tipoConfCodici.anno Then
                                calcoladoc = True
                                Exit For
                            End If
                        Next
                    End If
                End If

                ' When the causal changed, the old causal (looked up from OldTipoCausale if its
                ' code is blank) is loaded to see whether it used a different document counter.
                If calcoladoc = False AndAlso (OldCausCont & "").Trim <> (ObJCausaleCont.Codice & "").Trim Then
                    Dim codCausCont1 As String = ""

                    If (OldCausCont & "").Trim = "" Then
                        ' devo recuperare la causale contabile SE la causale contabile precedente NON era presente
                        codCausCont1 = objAnagrafiche.RecuperaCodiceCausaleContDaConf(DBdata, DBdataTran, cicloAttPass, OldTipoCausale, (ObjElemento.Codice & "").Trim, LocaleEstero, FattEle, NoIva)
                    Else
                        codCausCont1 = (OldCausCont & "").Trim
                    End If
                    If (codCausCont1 & "").Trim = "" Then Throw New Exception("er_causalecont")

                    ' RECUPERO LA CAUSALE CONTABILE PER IL NUM DOCUMENTO
                    Causale2 = objAnagrafiche.RecuperaCausaleContabile(DBdata, DBdataTran, (codCausCont1 & "").Trim)
                    If (Causale2.Codice & "").Trim = "" Then Throw New Exception("er_RecuperaCausaleContabile_" & (codCausCont1 & "").Trim)

                    ' Here both sides come from causal records, so two causals that share a
                    ' document counter keep the old number.
                    If ObJCausaleCont.CodContatoreNumDoc <> Causale2.CodContatoreNumDoc Then
                        ' se il contatore è diverso allora lo aggiorno
                        calcoladoc = True
                    End If
                End If
            End If

            Dim numDoc As String = ""

            If calcoladoc Then
                ' Releases counter locks of the current session before drawing, unless NoSblocco
                ' is set.
                If Not NoSblocco Then
                    ' devo sbloccare il contatore
                    If Not SbloccaContatore(DBdata, DBdataTran, False, "SessionID", "") Then Throw New Exception("er_SbloccaContatore_" & ObJCausaleCont.CodContatoreNumDoc)
                End If

                ' calcolo il nuovo num del documento partendo dalla causale contabile e dal relativo contatore
                numDoc = calcolaNumDoc_Contatore(DBdata, DBdataTran, listConfNumDoc, annoDataDoc1, contatoreDefinitivo)
            Else
                numDoc = oldNumDoc
            End If

            Return numDoc

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection on the company database, works without a transaction, and closes
    ''' the connection in every path.
    ''' </summary>
    Public Function EstrapolaDatiDaCodice(Codice As String, GruppoConf As String, CodiceConf As String) As Hashtable
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Me.Login.DBAziendaString
            DBdata.Open()

            Dim DBdataTran As OdbcTransaction = Nothing

            Dim Estratto As Hashtable = EstrapolaDatiDaCodice(DBdata, DBdataTran, Codice, GruppoConf, CodiceConf)
            If Estratto Is Nothing Then
                ' Any failure in the lower overloads surfaces here as Nothing and is logged again
                ' with the input values.
                Throw New Exception("er_EstrapolaDatiDaCodice_" & Codice & "_" & GruppoConf & "_" & CodiceConf)
            End If

            DBdata.Close()

            Return Estratto
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try

    End Function

    ''' <summary>
    ''' Convenience overload for callers holding an open connection but no transaction.
    ''' </summary>
    Public Function EstrapolaDatiDaCodice(ByRef DBData As OdbcConnection, Codice As String, GruppoConf As String, CodiceConf As String) As Hashtable
        Try
            Return EstrapolaDatiDaCodice(DBData, Nothing, Codice, GruppoConf, CodiceConf)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Loads the configuration rows of GruppoConf/CodiceConf and splits Codice with them.
    ''' </summary>
    Public Function EstrapolaDatiDaCodice(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, Codice As String, GruppoConf As String, CodiceConf As String) As Hashtable
        Try

            Dim ListaConf As ArrayList = recuperaConfCodici(DBData, DBDataTran, GruppoConf, CodiceConf, Nothing)
            If ListaConf Is Nothing Then
                Throw New Exception("er_recuperaConfCodici_" & GruppoConf & "_" & CodiceConf)
            End If

            Return EstrapolaDatiDaCodice(Codice, ListaConf)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ' ritorna dati in una struttura Hashtable in cui la chiave è la descrizione e il valore corrisponde
    Public Function EstrapolaDatiDaCodice(Codice As String, ListaConf As ArrayList) As Hashtable
        Try
            Dim pos As Integer = 0
            Dim ret As New Hashtable

            Dim Separa As String = ""

            ' Rows are read in list order, so a separator row only affects the gaps that follow
            ' it; gaps before it count as zero length.
            For Each Riga As confCodici In ListaConf
                ' se trovo il separatore allora lo memorizzo
                If Riga.ordine = 0 AndAlso Riga.tipo = tipoConfCodici.Separatore Then
                    Separa = Riga.valore
                Else
                    ' devo aggiungere il separatore
                    If pos > 0 Then
                        ' No separator is skipped before the first field, only between fields.
                        pos = pos + Separa.Length
                    End If

                    If (Riga.descrizione & "").Trim <> "" Then
                        ' With duplicate descriptions the first occurrence wins, but later rows
                        ' still advance the position.
                        If Not ret.ContainsKey((Riga.descrizione & "").Trim) Then

                            ' Fields that do not fit in the trimmed code are left out of the table
                            ' instead of failing, so short codes give fewer keys.
                            If pos + Riga.lunghezza <= (Codice & "").Trim.Length Then
                                ret.Add((Riga.descrizione & "").Trim, (Codice & "").Trim.Substring(pos, Riga.lunghezza))

                            End If

                        End If

                    End If

                    ' The position advances even for rows without description or rows that were
                    ' skipped, keeping later fields aligned.
                    pos = pos + Riga.lunghezza
                End If
            Next

            Return ret

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same splitting driven by a DataTable with DESCRIZIONE and LUNGHEZZA columns; there is no
    ''' separator handling, so fields are contiguous. Example: lengths 2 and 3 with code "AB123"
    ''' give "AB" and "123".
    ''' </summary>
    Public Function EstrapolaDatiDaCodice(Codice As String, DBTableConfCod As DataTable) As Hashtable

        Try
            Dim pos As Integer = 0

            Dim ret As New Hashtable

            ' Riga is untyped, so the column values are used late-bound; a null LUNGHEZZA would
            ' fail the addition and return Nothing.
            For Each Riga In DBTableConfCod.Rows
                If (Riga("DESCRIZIONE") & "").Trim <> "" Then
                    If Not ret.ContainsKey((Riga("DESCRIZIONE") & "").Trim) Then
                        If pos + Riga("LUNGHEZZA") <= (Codice & "").Trim.Length Then
                            ret.Add((Riga("DESCRIZIONE") & "").Trim, (Codice & "").Trim.Substring(pos, Riga("LUNGHEZZA")))
                        End If
                    End If
                End If

                pos += Riga("LUNGHEZZA")
            Next

            Return ret

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Splits Codice positionally, giving one entry per configuration row plus any leftover text,
    ''' with no separator handling: every row, separator rows too, is read as a field of its
    ''' lunghezza.
    ''' </summary>
    Public Function EstrapolaValoriDaCodice(ListaConf As ArrayList, Codice As String) As String()
        Try

            Codice = (Codice & "").Trim

            Dim Ritorno As New List(Of String)

            Dim Start As Integer = 0

            For i As Integer = 0 To ListaConf.Count - 1
                Dim Riga As confCodici = CType(ListaConf(i), confCodici)

                ' A field that does not fit yields "" and does not advance Start, so a later,
                ' shorter field is read from the same point. Example: lengths 4 then 2 with code
                ' "ABC" give "", "AB", then leftover "C".
                If Start + Riga.lunghezza <= Codice.Length Then
                    Ritorno.Add(Codice.Substring(Start, Riga.lunghezza))
                    Start += Riga.lunghezza
                Else
                    Ritorno.Add("")
                End If
            Next

            ' Characters beyond the configured fields are returned as one extra trailing element;
            ' with an exact fit the array has one entry per row.
            If Start < Codice.Length Then
                Ritorno.Add(Codice.Substring(Start))
            End If

            Return Ritorno.ToArray

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Releases counter locks in a transaction of its own: commits when the release succeeds, rolls
    ''' back and returns False otherwise.
    ''' </summary>
    Public Function SbloccaContatore(SbloccaInteroLogin As Boolean, Optional SessionID As String = "SessionID", Optional Codice As String = "") As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Me.Login.DBAziendaString
            DBData.Open()

            DBDataTran = DBData.BeginTransaction

            If Not SbloccaContatore(DBData, DBDataTran, SbloccaInteroLogin, SessionID, Codice) Then
                Throw New Exception("er_SbloccaContatore")
            End If

            DBDataTran.Commit()
            DBData.Close()

            Return True
        Catch ex As Exception
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Builds the conditions that pick the counter rows held by this user and passes them to
    ''' Utility.DBRecordLock on pw_contatori, with False as its third argument, and returns False on
    ''' any error so callers can abort.
    ''' </summary>
    Public Function SbloccaContatore(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, SbloccaInteroLogin As Boolean,
                                     Optional SessionID As String = "SessionID", Optional Codice As String = "") As Boolean
        Try
            Dim strWhere As New Specialized.StringCollection

            If SbloccaInteroLogin Then
                ' The whole-login case matches every USERINUSE value starting with the login ID,
                ' covering all its sessions.
                strWhere.Add("USERINUSE LIKE'" & Login.IDLogin & "%'")
            Else
                ' The literal "SessionID" stands for the current login's session; any other value
                ' is matched exactly, with quotes doubled.
                If SessionID = "SessionID" Then
                    strWhere.Add("USERINUSE='" & Login.SessionID & "'")
                Else
                    strWhere.Add("USERINUSE='" & Replace(SessionID, "'", "''") & "'")
                End If
            End If

            ' Only rows taken by the GETNEXTNUMBER numbering routine are selected.
            strWhere.Add("PRGINUSE='GETNEXTNUMBER'")

            ' An empty Codice means all matching counters; a non-empty one limits the release to
            ' that counter.
            If Codice <> "" Then
                strWhere.Add("CODICE='" & Replace(Codice, "'", "''") & "'")
            End If

            If Not Utility.DBRecordLock(DBdata, DBdataTran, "pw_contatori", strWhere, False, "SessionID", "GETNEXTNUMBER", True) Then Throw New Exception("er_BloccaRecord")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
End Class
