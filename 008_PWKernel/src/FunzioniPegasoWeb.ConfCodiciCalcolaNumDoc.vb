' Builds document numbers from rows of pw_confcodici. Those rows are filtered by
' Utility.SQL_DittaStato on DITTA and by group and code, read in ORDINE order, and each one
' becomes a confCodici whose type letters are turned into tipoConfCodici; the ordered list then
' drives number assembly part by part. calcolaNumDoc decides whether an existing number can be
' kept or a new one must be generated, and calcolaNumDoc_Contatore concatenates year digits, fixed
' values, padded counter values and placeholders. Counters that depend on other parts are emitted
' as X placeholders and filled in afterwards by AggiornaContatoriSubordinati. Counter reads and
' writes use the caller's connection and transaction, so one numbering step can be committed or
' rolled back as a whole. Apart from the type conversion, every method catches exceptions and
' returns Nothing, and all but calcolaNumDoc log them first.
Imports TelnoVan
Imports TelnoVan.Extensions
Imports System.Data.Odbc
Imports PWKernel.FunzioniAnagrafiche
Imports PWKernel.FunzioniGenerali


Partial Public Class FunzioniPegasoWeb


    ''' <summary>
    ''' Maps the one- or two-letter type code stored in the configuration to the enum; both the part
    ''' type and the auto-description type go through here.
    ''' </summary>
    Public Shared Function ConvertiTipoConfCodice_DaCodice_AEnumeratore(Codice As String) As tipoConfCodici

        ' Trimming and upper-casing make the match tolerant of padding and case, so " ny " yields
        ' numAnnuale; a Nothing argument would throw here, which is why callers append & "" first.
        Select Case Codice.Trim().ToUpper()

            Case "Y"
                Return tipoConfCodici.anno
            Case "I"
                Return tipoConfCodici.intero
            Case "V"
                Return tipoConfCodici.valoreFisso
            Case "VC"
                Return tipoConfCodici.valoreCodice
            Case "N"
                Return tipoConfCodici.numProg
            Case "SN"
                Return tipoConfCodici.SoloNumProg
            Case "ND"
                Return tipoConfCodici.numDipendente

            Case "NY"
                Return tipoConfCodici.numAnnuale

            Case "NM"
                Return tipoConfCodici.numMax

            Case "RS"
                Return tipoConfCodici.ricercaSingola

            Case "S"
                Return tipoConfCodici.stringa
            Case "C"
                Return tipoConfCodici.combo

            Case "CV"
                Return tipoConfCodici.comboNonVuoto

            Case "SE"
                Return tipoConfCodici.Separatore

            ' Any unknown or empty code becomes Altro; calcolaNumDoc_Contatore renders Altro as
            ' spaces of the configured length.
            Case Else
                Return tipoConfCodici.Altro

        End Select

    End Function


    ''' <summary>
    ''' Copies the row the enumerator currently points at, so the caller must already have called
    ''' MoveNext; the enumerator is not advanced here.
    ''' </summary>
    Private Function riempiConfCodici(ByVal enumData As IEnumerator(Of DataRow)) As confCodici

        Try

            Dim cc As New confCodici

            cc.gruppo = enumData.Current("GRUPPO")
            cc.codice = enumData.Current("CODICE")
            cc.ordine = enumData.Current("ORDINE")
            cc.lunghezza = enumData.Current("LUNGHEZZA")

            ' The normalized raw code is kept next to the enum, so an unrecognized code that maps
            ' to Altro is still available as text.
            cc.strTipo = (enumData.Current("TIPO") & "").ToString.Trim.ToUpper()

            cc.tipo = ConvertiTipoConfCodice_DaCodice_AEnumeratore(enumData.Current("TIPO") & "")

            cc.valore = enumData.Current("VALORI")
            cc.tabella = enumData.Current("TABELLA")
            cc.database = enumData.Current("DB")
            cc.elementi = enumData.Current("ELEMENTI")
            cc.ricercaCodice = enumData.Current("RICERCACODICE")
            cc.ricercaDescrizione = enumData.Current("RICERCADESCRIZIONE")
            cc.ricercaCondizione = enumData.Current("CONDIZIONE")

            ' Appending "" turns a DBNull into an empty string, so an empty column leaves the
            ' default value; non-empty text other than True/False in any letter case makes
            ' Boolean.Parse throw, which ends in the catch.
            If (enumData.Current("LUNGHEZZAFISSA") & "").trim() <> "" Then cc.lunghezzaFissa = Boolean.Parse(enumData.Current("LUNGHEZZAFISSA") & "")


            If (enumData.Current("RICARICAONCHANGE") & "").trim() <> "" Then cc.ricaricaOnChange = Boolean.Parse(enumData.Current("RICARICAONCHANGE") & "")

            cc.ricercaDescrizione = enumData.Current("RICERCADESCRIZIONE")
            cc.tipoContatore = enumData.Current("CONTATORESEPARATO")
            cc.descrizione = enumData.Current("DESCRIZIONE")
            cc.sigla = enumData.Current("SIGLA")
            cc.ordineDescAuto = enumData.Current("ORDINEDESCAUTO")
            cc.tipoDescAuto = ConvertiTipoConfCodice_DaCodice_AEnumeratore(enumData.Current("TIPODESCAUTO") & "")
            cc.tabellaDescAuto = enumData.Current("TABELLADESCAUTO")
            cc.databaseDescAuto = enumData.Current("DBDESCAUTO")
            cc.ricercaCodiceDescAuto = enumData.Current("RICERCACODICEDESCAUTO")
            cc.ricercaDescrizioneDescAuto = enumData.Current("RICERCADESCRIZIONEDESCAUTO")
            cc.condizioneDescAuto = enumData.Current("CONDIZIONEDESCAUTO")
            cc.valoreDescAuto = enumData.Current("VALORIDESCAUTO")
            cc.anno = enumData.Current("ANNO")
            cc.OrdineCodiceParte1 = enumData.Current("ORDINEPARTE1")
            cc.OrdineCodiceParte2 = enumData.Current("ORDINEPARTE2")
            cc.OrdineCodiceParte3 = enumData.Current("ORDINEPARTE3")
            cc.OrdineCodiceParte4 = enumData.Current("ORDINEPARTE4")

            Return cc

        Catch ex As Exception

            ' On any read or conversion failure the whole row is dropped: the caller receives
            ' Nothing and adds it to its list as an entry.
            Utility.LogRecord(ex, Login.Utente)

            Return Nothing

        End Try

    End Function


    ''' <summary>
    ''' Convenience overload that opens its own connection from Login.DBAziendaString for a single
    ''' read, with no transaction; it returns Nothing on failure, so callers must tell Nothing apart
    ''' from an empty list.
    ''' </summary>
    Public Function recuperaConfCodici(ByVal gruppoNumeratore As String, Optional ByVal codNumeratore As String = "", Optional ByVal WhereConditions As List(Of String) = Nothing) As ArrayList

        Dim DBdata As New OdbcConnection

        Try


            ' Apro la connessione
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            ' Recupero configurazione codici

            Dim res = recuperaConfCodici(DBdata, gruppoNumeratore, codNumeratore, WhereConditions)

            ' The connection is closed only on the success path, after the inner overload has
            ' returned.
            DBdata.Close()

            Return res

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

            Return Nothing

        End Try


    End Function

    ''' <summary>
    ''' Same query on a connection the caller already opened; passes Nothing as the transaction.
    ''' </summary>
    Public Function recuperaConfCodici(ByRef dbData As OdbcConnection, ByVal gruppoNumeratore As String, ByVal codNumeratore As String, Optional ByVal WhereConditions As List(Of String) = Nothing) As ArrayList

        Try

            Return recuperaConfCodici(dbData, Nothing, gruppoNumeratore, codNumeratore, WhereConditions)

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

            Return Nothing

        End Try

    End Function

    ''' <summary>
    ''' Core query: returns the numbering parts for one group and code, in the order they are to be
    ''' concatenated.
    ''' </summary>
    Public Function recuperaConfCodici(ByRef dbData As OdbcConnection, ByRef dbDataTran As OdbcTransaction, ByVal gruppoNumeratore As String, ByVal codNumeratore As String, Optional ByVal WhereConditions As List(Of String) = Nothing) As ArrayList

        Try

            Dim listConfCod As New ArrayList

            ' Single quotes in group and code are doubled to keep the literals intact, and a
            ' Nothing value becomes an empty string; rows with a negative ORDINE are left out of
            ' the configuration.
            Dim cmdSQL As String = "SELECT * FROM pw_confcodici WHERE " & _
                Utility.SQL_DittaStato(True, True, "DITTA", "") & _
                " AND GRUPPO='" & If(gruppoNumeratore, "").Replace("'", "''") & "' AND CODICE='" & If(codNumeratore, "").Replace("'", "''") & "' AND ORDINE > -1"
            ' Extra conditions are appended verbatim, each joined with AND; Nothing or blank
            ' entries are skipped, so an empty list changes nothing.
            If WhereConditions IsNot Nothing Then
                For Each Condition As String In WhereConditions
                    If If(Condition, "").Trim <> "" Then
                        cmdSQL &= " AND " & Condition
                    End If
                Next
            End If
            ' Ordering by ORDINE matters because calcolaNumDoc_Contatore and
            ' AggiornaContatoriSubordinati treat list position as part position in the code.
            cmdSQL &= " ORDER BY ORDINE"

            ' A Nothing enumerator is turned into an exception carrying the SQL text, which the
            ' catch below logs.
            Dim enumData As IEnumerator(Of DataRow) = Utility.GetIEnumerator(dbData, dbDataTran, cmdSQL, Nothing)
            If enumData Is Nothing Then
                Throw New Exception("er_GetIEnumerator_" & cmdSQL)
            End If
            While enumData.MoveNext

                ' Each row becomes one entry; a row that fails conversion is added as Nothing
                ' rather than skipped.
                listConfCod.Add(riempiConfCodici(enumData))

            End While

            Return listConfCod

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

            Return Nothing

        End Try

    End Function

    ''' <summary>
    ''' Own-connection overload for the auto-description parts, built the same way as
    ''' recuperaConfCodici but returning a typed list.
    ''' </summary>
    Public Function RecuperaConfCodiciDescrizione(ByVal gruppoNumeratore As String, ByVal codNumeratore As String, Optional ByVal WhereConditions As List(Of String) = Nothing) As List(Of confCodici)

        Dim DBdata As New OdbcConnection
        Try

            ' Apro la connessione
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            ' Recupero configurazione codici

            Dim res = RecuperaConfCodiciDescrizione(DBdata, gruppoNumeratore, codNumeratore, WhereConditions)

            DBdata.Close()

            Return res

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

            Return Nothing

        End Try

    End Function

    ''' <summary>
    ''' Same query on a caller-owned connection, with no transaction.
    ''' </summary>
    Public Function RecuperaConfCodiciDescrizione(ByRef dbData As OdbcConnection, ByVal gruppoNumeratore As String, ByVal codNumeratore As String, Optional ByVal WhereConditions As List(Of String) = Nothing) As List(Of confCodici)

        Try

            Return RecuperaConfCodiciDescrizione(dbData, Nothing, gruppoNumeratore, codNumeratore, WhereConditions)

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

            Return Nothing

        End Try

    End Function

    Public Function RecuperaConfCodiciDescrizione(ByRef dbData As OdbcConnection, ByRef dbDataTran As OdbcTransaction, ByVal gruppoNumeratore As String, ByVal codNumeratore As String, Optional ByVal WhereConditions As List(Of String) = Nothing) As List(Of confCodici)

        Try

            Dim listConfCodDesc As New List(Of confCodici)

            ' Only rows with ORDINEDESCAUTO above zero take part in the auto description, so zero
            ' or negative values leave a part out.
            Dim cmdSQL As String = "SELECT * FROM pw_confcodici WHERE " & _
                Utility.SQL_DittaStato(True, True, "DITTA", "") & _
                " AND GRUPPO='" & If(gruppoNumeratore, "").Replace("'", "''") & "' AND CODICE='" & If(codNumeratore, "").Replace("'", "''") & "' AND ORDINEDESCAUTO > 0"
            If WhereConditions IsNot Nothing Then
                For Each Condition As String In WhereConditions
                    If If(Condition, "").Trim <> "" Then
                        cmdSQL &= " AND " & Condition
                    End If
                Next
            End If
            ' Orders the entries by their description position rather than by their code position.
            cmdSQL &= " ORDER BY ORDINEDESCAUTO"

            Dim enumData As IEnumerator(Of DataRow) = Utility.GetIEnumerator(dbData, dbDataTran, cmdSQL, Nothing)
            If enumData Is Nothing Then
                Throw New Exception("er_GetIEnumerator_" & cmdSQL)
            End If
            While enumData.MoveNext

                listConfCodDesc.Add(riempiConfCodici(enumData))

            End While

            Return listConfCodDesc

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

            Return Nothing

        End Try

    End Function


    ''' <summary>
    ''' Returns the document number to use: the old one when it can be kept, otherwise a freshly
    ''' assembled one. listConfNumDoc is ByRef and is always replaced with the configuration used,
    ''' so the caller can later pass it to AggiornaContatoriSubordinati.
    ''' </summary>
    Public Function calcolaNumDoc(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal documento As String, _
                          ByVal cicloAttPass As FunzioniAnagrafiche.TipoCausale, ByVal tipoCausale As String, ByVal codiceCausale As String, _
                          ByVal dataDOC As String, ByVal oldNumDoc As String, ByVal oldDataDoc As Integer, ByVal oldTipoCausale As String, ByVal oldCausale As String, _
                          ByRef listConfNumDoc As ArrayList, ByVal contatoreDefinitivo As Boolean, Optional ByVal NoSblocco As Boolean = False) As String

        Try

            ' recupero la configurazione dei codici
            Dim hashConfDoc = recuperaConfNumDocDaCausale(DBdata, DBdataTran, documento, cicloAttPass, tipoCausale, codiceCausale)

            ' An empty result means no configuration is linked to this causale, and that is
            ' treated as an error.
            If hashConfDoc.Count <= 0 Then
                Throw New Exception("er_hashConfNumDoc_" & documento)
            End If

            ' Only the first entry of the returned collection is used; its key is what the causale
            ' comparison below works on.
            listConfNumDoc = hashConfDoc.Values(0)
            If listConfNumDoc.Count <= 0 Then
                Throw New Exception("er_listConfNumDoc_" & documento)
            End If

            ' controllo se devo calcolare il codice
            Dim calcola As Boolean = True

            ' The first four characters of dataDOC are read as the year, so a string starting with
            ' "1234" gives 1234; a shorter string throws and ends in the catch.
            Dim annoDoc As Integer = dataDOC.ToString.Substring(0, 4)


            ' An existing number is kept by default, and only two cases force a new one: a change
            ' of year, or a causale whose first configuration key differs.
            If If(oldNumDoc, "").Trim <> "" Then
                ' controllo se l'anno del vecchio documento è uguale a quello del nuovo
                calcola = False
                ' A year change matters only if some part embeds the year (anno) or restarts every
                ' year (numAnnuale); otherwise the old number stays valid.
                If Utility.IsDate(oldDataDoc) Then
                    Dim oldAnno As Integer = oldDataDoc.ToString.Substring(0, 4)
                    If oldAnno <> annoDoc Then
                        For Each confCodice As confCodici In listConfNumDoc
                            If confCodice.tipo = tipoConfCodici.numAnnuale OrElse confCodice.tipo = tipoConfCodici.anno Then
                                calcola = True
                                Exit For
                            End If
                        Next
                    End If
                End If
                ' Checked only when the year did not already force a new number, and only for a
                ' non-empty previous causale that differs from the current one.
                If Not calcola AndAlso If(oldCausale, "").Trim <> "" AndAlso oldCausale <> codiceCausale Then

                    ' prendo la configurazione della causale precedente
                    Dim hashConfDocPrec = recuperaConfNumDocDaCausale(DBdata, DBdataTran, documento, cicloAttPass, oldTipoCausale, oldCausale)
                    If hashConfDocPrec.Count <= 0 Then
                        Throw New Exception("er_hashConfNumDoc_" & documento)
                    End If
                    ' controllo che il primo codice di configurazione delle 2 causali sia lo stesso
                    If hashConfDocPrec.Keys(0) <> hashConfDoc.Keys(0) Then
                        ' Two causali that share the same first configuration key keep the old
                        ' number; a different key means a different numbering scheme.
                        calcola = True
                    End If

                End If
            End If

            Dim newCodD As String = ""


            If calcola Then

                ' sblocco il contatore
                If Not NoSblocco Then
                    ' Unless the caller passes NoSblocco, SbloccaContatore is called before
                    ' numbering, and its failure aborts the whole calculation.
                    If Not SbloccaContatore(DBdata, DBdataTran, False, "SessionID", "") Then
                        Throw New Exception("er_SbloccaContatore_" & documento)
                    End If
                End If

                ' The new year is passed on, so numAnnuale parts draw from that year's counter.
                newCodD = calcolaNumDoc_Contatore(DBdata, DBdataTran, listConfNumDoc, annoDoc, contatoreDefinitivo)

            Else

                ' Keeping the old number means no counter is read or written.
                newCodD = oldNumDoc

            End If

            Return newCodD


        Catch ex As Exception

            ' Unlike the other methods, this catch does not log; callers see only Nothing.
            Return Nothing

        End Try

    End Function

    ''' <summary>
    ''' così com'è non va bene per gestire il tempo col contatore del documento. Dovrebbe estrarre la data dal tmp (NO DBdata) e non è conveniente. 
    ''' </summary>
    ''' <param name="contatoreDefinitivo">se contatore è automatico diviene bloccato, attention it doesn't work with tempData</param>

    Public Function calcolaNumDoc_Contatore(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal listConfCod As ArrayList, ByVal anno As Integer, ByVal contatoreDefinitivo As Boolean) As String
        ' Builds the code by walking the parts in list order and appending each part's text; types
        ' with no Case below contribute nothing.
        Try
            Dim newCodD As String = ""
            For Each confCodice As confCodici In listConfCod
                Select Case confCodice.tipo
                    Case tipoConfCodici.anno
                        ' The length is clamped to 1..4 and the trailing digits are taken: anno
                        ' 1234 with lunghezza 2 gives "34", with 0 gives "4" and with 9 gives
                        ' "1234".
                        Dim lungh As Integer = Math.Min(4, Math.Max(confCodice.lunghezza, 1))
                        newCodD = newCodD & anno.ToString.Substring(4 - lungh, lungh)
                    Case tipoConfCodici.valoreFisso
                        newCodD = newCodD & confCodice.valore
                    Case tipoConfCodici.numAnnuale

                        ' A hidden automatic counter in a trial run stops everything and returns
                        ' the marker "autonascosto" in place of a code, dropping the parts built
                        ' so far and reading no counter.
                        If confCodice.tipoContatore = tipoContatoreConfCod.autoNascosto AndAlso Not contatoreDefinitivo Then
                            ' se calcolo non definitivo o il numero deve essere calcolato alla pressione
                            ' se sto provando il contatore esco senza registrare nulla
                            newCodD = "autonascosto"
                            Return newCodD
                        End If

                        ' recupero il prossimo numero
                        Dim docNum = Utility.GetNextNumber(DBdata, DBdataTran, confCodice.valore, Login.Azienda, True, True, anno, "", confCodice.descrizione)
                        ' A zero or negative counter value is treated as a failure of the counter
                        ' lookup.
                        If docNum <= 0 Then
                            Throw New Exception("er_GetNextNumber_" & confCodice.valore)
                        End If

                        ' The value is written back only for locked counters, or for hidden ones
                        ' when the number is final; for other counter kinds SetNextNumber is not
                        ' called here.
                        If confCodice.tipoContatore = tipoContatoreConfCod.autoBloccato OrElse _
                            (confCodice.tipoContatore = tipoContatoreConfCod.autoNascosto AndAlso contatoreDefinitivo) Then
                            ' lo scrivo nel contatore
                            If Not Utility.SetNextNumber(DBdata, DBdataTran, confCodice.valore, docNum, Login.Azienda, anno, "") Then
                                Throw New Exception("er_SetNextNumber_" & confCodice.valore)
                            End If
                        End If
                        ' Zero-padded to lunghezza: 7 with lunghezza 4 gives "0007"; PadLeft never
                        ' truncates, so 12345 stays "12345".
                        newCodD = newCodD & docNum.ToString.PadLeft(confCodice.lunghezza, "0")
                    ' Same flow as numAnnuale, but with -1 in place of the year, so the counter
                    ' does not depend on the year.
                    Case tipoConfCodici.numProg, tipoConfCodici.SoloNumProg

                        If confCodice.tipoContatore = tipoContatoreConfCod.autoNascosto AndAlso Not contatoreDefinitivo Then
                            ' se calcolo non definitivo o il numero deve essere calcolato alla pressione
                            ' se sto provando il contatore esco senza registrare nulla
                            newCodD = "autonascosto"
                            Return newCodD
                        End If

                        ' recupero il prossimo numero
                        Dim docNum = Utility.GetNextNumber(DBdata, DBdataTran, confCodice.valore, Login.Azienda, True, True, -1, "", confCodice.descrizione)
                        If docNum <= 0 Then
                            Throw New Exception("er_GetNextNumber_" & confCodice.valore)
                        End If

                        If confCodice.tipoContatore = tipoContatoreConfCod.autoBloccato OrElse _
                            (confCodice.tipoContatore = tipoContatoreConfCod.autoNascosto AndAlso contatoreDefinitivo) Then
                            ' lo scrivo nel contatore
                            If Not Utility.SetNextNumber(DBdata, DBdataTran, confCodice.valore, docNum, Login.Azienda, -1, "") Then
                                Throw New Exception("er_SetNextNumber_" & confCodice.valore)
                            End If
                        End If

                        ' SoloNumProg appends the bare number, so 7 stays "7" whatever the length.
                        If confCodice.tipo <> tipoConfCodici.SoloNumProg Then
                            newCodD = newCodD & docNum.ToString.PadLeft(confCodice.lunghezza, "0")
                        Else
                            newCodD = newCodD & docNum
                        End If
                    ' String and unrecognized parts are reserved as blanks of the configured
                    ' length, for the caller to fill later.
                    Case tipoConfCodici.stringa, tipoConfCodici.Altro
                        newCodD = newCodD & "".ToString.PadLeft(confCodice.lunghezza, " ")
                    ' Subordinate counters become X placeholders of the configured length;
                    ' AggiornaContatoriSubordinati later replaces them with real values.
                    Case tipoConfCodici.numSubordinato
                        newCodD = newCodD & "".ToString.PadLeft(confCodice.lunghezza, "X")

                End Select

            Next

            Return newCodD

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

            Return Nothing

        End Try
    End Function


    ''' <summary>
    ''' Second pass over an assembled code: it fills each subordinate counter part using, as counter
    ''' key, the value of another part of the same code. If no part is subordinate, Codice is
    ''' returned unchanged.
    ''' </summary>
    Public Function AggiornaContatoriSubordinati(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal listConfCod As ArrayList, ByVal Codice As String, ByVal contatoreDefinitivo As Boolean) As String

        Try

            ' A Nothing list does not take this shortcut; the later Count access then throws and
            ' the catch returns Nothing.
            If listConfCod IsNot Nothing AndAlso Not listConfCod.Cast(Of confCodici).Any(Function(c) c.tipo = tipoConfCodici.numSubordinato) Then
                Return Codice
            End If
            ' estraggo elementi
            Dim values() As String = EstrapolaValoriDaCodice(listConfCod, Codice)

            ' values is expected to hold one entry per configuration part, in list order,
            ' optionally followed by one extra trailing entry.
            Dim newCodd As String = ""

            For i As Integer = 0 To listConfCod.Count - 1
                Dim conf As confCodici = listConfCod(i)

                Select Case conf.tipo
                    Case tipoConfCodici.numSubordinato

                        Dim elem As String = ""
                        ' elementi holds the index of the part whose value keys this counter, so
                        ' "1" uses values(1); when it is empty or not numeric the key stays empty.
                        If conf.elementi.IsNotEmpty AndAlso Integer.TryParse(conf.elementi, 0) Then
                            elem = values(conf.elementi)
                        End If

                        ' recupero il prossimo numero
                        Dim docNum = Utility.GetNextNumber(DBdata, DBdataTran, conf.valore, Login.Azienda, True, True, -1, elem, conf.descrizione)
                        ' The same key is passed to both GetNextNumber and SetNextNumber, so each
                        ' distinct value of the referenced part has its own sequence.
                        If docNum <= 0 Then
                            Throw New Exception("er_GetNextNumber_" & conf.valore)
                        End If

                        ' Same write-back rule as in calcolaNumDoc_Contatore: only locked
                        ' counters, or hidden ones when the number is final.
                        If conf.tipoContatore = tipoContatoreConfCod.autoBloccato OrElse _
                            (conf.tipoContatore = tipoContatoreConfCod.autoNascosto AndAlso contatoreDefinitivo) Then
                            ' lo scrivo nel contatore
                            If Not Utility.SetNextNumber(DBdata, DBdataTran, conf.valore, docNum, Login.Azienda, -1, elem) Then
                                Throw New Exception("er_SetNextNumber_" & conf.valore)
                            End If

                        End If

                        ' The new value replaces the X placeholder at that position, zero-padded
                        ' to the part length.
                        newCodd &= docNum.ToString.PadLeft(conf.lunghezza, "0")

                    Case Else

                        ' Every non-subordinate part is copied back exactly as it was extracted,
                        ' so those parts of the code do not change.
                        newCodd &= values(i)

                End Select

            Next

            ' aggiungo gli elementi non subordinanti aggiuntivi se presenti

            If values.Count > listConfCod.Count Then
                ' Only the single entry at index Count is appended; any entries beyond it are not
                ' carried over.
                newCodd &= values(listConfCod.Count)
            End If

            Return newCodd

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

            ' A failure anywhere returns Nothing, and any counters written before the failure stay
            ' inside the caller's transaction.
            Return Nothing

        End Try

    End Function


End Class
