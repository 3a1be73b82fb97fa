' Builds and checks a product code from configured code parts and entered values, releases product
' counters held by a user or session, and wraps product copying in database transactions.
' ControllaCodice walks the configuration in list order and reserves progressive numbers through
' Utility.SetNextNumber. It joins the parts with the configured separator, checks the result is
' unique and fills four sub-codes, reporting failures as message keys in Errore with an empty
' return. SbloccaContatori and CopiaProdotto each come in two forms: one opens and commits its own
' transactions, the other works inside the caller's company connection and transaction and leaves
' committing it to the caller. Each shown method catches exceptions, logs them with
' Utility.LogRecord and Login.Utente, and returns a failure value instead of throwing.
Imports System.Web
Imports TelnoVan
Imports System.Data.Odbc
Imports PWPasswordManager
Imports TelnoVan.Extensions

Partial Public Class FunzioniProdotti

    ''' <summary>
    ''' Returns the full code, or "" with Errore set to a key: "at_vuotocodiceparte" plus the part's
    ''' ordine for an empty entered value, "at_lunghezzacodice" for a fixed-length mismatch,
    ''' "at_codiceunivoco" for a duplicate code, or "er_controllacodice" on any exception.
    ''' ConfigCodice holds confCodici entries, and ListaPartiCodice holds entered values keyed by
    ''' the same ordine. The four sub-codes are reset first, so a failed call leaves them empty
    ''' rather than holding older values.
    ''' </summary>
    Public Function ControllaCodice(ByVal ConfigCodice As ArrayList, ByRef CodiceParte1 As String, ByRef CodiceParte2 As String, ByRef CodiceParte3 As String, ByRef CodiceParte4 As String, ByRef Errore As String, ByVal NomeCodiceProdotto As String, ByVal ListaPartiCodice As SortedList(Of Integer, String)) As String
        Try
            Dim Separatore As String = ""
            CodiceParte1 = ""
            CodiceParte2 = ""
            CodiceParte3 = ""
            CodiceParte4 = ""
            'allungo l'array perchè l'indice dell'array deve essere posizionato 
            'per l'ordine delle parti del codice
            'quindi l'indice va da 1 a Count quindi Count+1
            Dim CodiceParte1Array(ConfigCodice.Count) As String
            ' An OrdineCodiceParte value above ConfigCodice.Count falls outside these arrays, and
            ' the resulting exception is reported as er_controllacodice.
            Dim CodiceParte2Array(ConfigCodice.Count) As String
            Dim CodiceParte3Array(ConfigCodice.Count) As String
            Dim CodiceParte4Array(ConfigCodice.Count) As String
            Dim Codice As String = ""
            Dim StringaParte As String = ""
            Dim ElementoCodice As String = ""
            ' Entries are handled in list order. A Separatore entry only affects parts appended
            ' after it, and a later Separatore entry replaces an earlier one.
            For Each ConfigPartiCodice As FunzioniPegasoWeb.confCodici In ConfigCodice
                If ConfigPartiCodice.ordine = 0 Then
                    'non ci sono altri elementi per lo stesso ordine di elaborazione
                    If ConfigPartiCodice.tipo = FunzioniPegasoWeb.tipoConfCodici.Separatore Then
                        ' Stored as given here, but trimmed wherever it is appended to the main
                        ' code.
                        Separatore = ConfigPartiCodice.valore
                    ElseIf ConfigPartiCodice.tipo = FunzioniPegasoWeb.tipoConfCodici.valoreFisso Then
                        ' Fixed values only go into the sub-code arrays and never into the main
                        ' code StringaParte.
                        If ConfigPartiCodice.OrdineCodiceParte1 > 0 OrElse ConfigPartiCodice.OrdineCodiceParte2 > 0 _
                        OrElse ConfigPartiCodice.OrdineCodiceParte3 > 0 OrElse ConfigPartiCodice.OrdineCodiceParte4 > 0 Then
                            'Aggiungo il valore qua perchè siccome è un un elemento gestito a parte(ordine = 0), 
                            'specificare il numero della parte del codice non significa che controllo la presenza di valore in essa 
                            'ma sono i dati aggiunti in determinate parti del codice
                            If ConfigPartiCodice.OrdineCodiceParte1 > 0 Then
                                CodiceParte1Array(ConfigPartiCodice.OrdineCodiceParte1) = ConfigPartiCodice.valore.Trim()
                            End If
                            If ConfigPartiCodice.OrdineCodiceParte2 > 0 Then
                                CodiceParte2Array(ConfigPartiCodice.OrdineCodiceParte2) = ConfigPartiCodice.valore.Trim()
                            End If
                            If ConfigPartiCodice.OrdineCodiceParte3 > 0 Then
                                CodiceParte3Array(ConfigPartiCodice.OrdineCodiceParte3) = ConfigPartiCodice.valore.Trim()
                            End If
                            If ConfigPartiCodice.OrdineCodiceParte4 > 0 Then
                                CodiceParte4Array(ConfigPartiCodice.OrdineCodiceParte4) = ConfigPartiCodice.valore.Trim()
                            End If
                        End If

                    End If
                Else 'è una parte del codice 
                    ElementoCodice = ""
                    ' When the key is absent, no error is raised: ElementoCodice stays "" and that
                    ' empty value is still written into the sub-code slots below.
                    If ListaPartiCodice.ContainsKey(ConfigPartiCodice.ordine) Then 'metto l'if per asp.net perchè in windows forms se mancano dei campi il dictionary torna vuoto
                        'campo compilato
                        If ListaPartiCodice(ConfigPartiCodice.ordine).IsEmpty() Then
                            ' For example, an empty value entered for ordine 3 gives the key
                            ' "at_vuotocodiceparte3".
                            Errore = "at_vuotocodiceparte" & ConfigPartiCodice.ordine
                            Return ""
                        Else
                            Select Case ConfigPartiCodice.tipo
                                Case FunzioniPegasoWeb.tipoConfCodici.numProg, FunzioniPegasoWeb.tipoConfCodici.SoloNumProg
                                    Dim AnnoContatore As Integer = -1
                                    ' When anno holds its default value, the year passed to
                                    ' SetNextNumber stays -1.
                                    If Not ConfigPartiCodice.anno = Nothing Then
                                        AnnoContatore = ConfigPartiCodice.anno
                                    End If
                                    Dim StringaGenerica As String = ""
                                    If ConfigPartiCodice.elementi.IsNotEmpty Then
                                        StringaGenerica = ConfigPartiCodice.elementi
                                    End If

                                    ' The entered value must convert with CLng, otherwise the
                                    ' exception ends as er_controllacodice. SetNextNumber receives
                                    ' that entered number together with the company, year and
                                    ' elementi string, and a False result is turned into an
                                    ' exception. This runs before the uniqueness check at the end,
                                    ' so it happens even when the code is then rejected as a
                                    ' duplicate.
                                    If Not Utility.SetNextNumber(NomeCodiceProdotto, CLng((If(ListaPartiCodice(ConfigPartiCodice.ordine), "")).Trim()), Login.Azienda, AnnoContatore, StringaGenerica) Then
                                        Throw New Exception("er_SetNextNumber")
                                    End If
                                    ' SoloNumProg keeps the entered number as typed. numProg pads
                                    ' it, so "42" with lunghezza 5 gives "00042". PadLeft never
                                    ' shortens, so "123456" stays six digits.
                                    If ConfigPartiCodice.tipo = FunzioniPegasoWeb.tipoConfCodici.SoloNumProg Then
                                        'nel caso di numercoprogressivo non uso la lunghezza 
                                        ElementoCodice = (If(ListaPartiCodice(ConfigPartiCodice.ordine), "")).Trim()
                                    Else
                                        'padLeft: aggiungo gli zero davanti al numero progressivo in modo da avere un codice della lunghezza richiesta
                                        ElementoCodice = (If(ListaPartiCodice(ConfigPartiCodice.ordine), "")).Trim.PadLeft(ConfigPartiCodice.lunghezza, "0"c)
                                    End If

                                Case FunzioniPegasoWeb.tipoConfCodici.numDipendente
                                    ' For numDipendente, elementi holds the ordine of another
                                    ' part, and that part's entered value becomes the string
                                    ' passed to SetNextNumber. A non-numeric elementi or a missing
                                    ' key throws.
                                    Dim StringaGenerica As String = (If(ListaPartiCodice(CInt(ConfigPartiCodice.elementi)), "")).Trim()
                                    'ConfigPartiCodice.anno mi indica se verificare il contatore annuale o meno
                                    Dim AnnoContatore As Integer = -1
                                    If Not ConfigPartiCodice.anno = Nothing Then
                                        AnnoContatore = ConfigPartiCodice.anno
                                    End If
                                    If Not Utility.SetNextNumber(NomeCodiceProdotto, CLng((If(ListaPartiCodice(ConfigPartiCodice.ordine), "")).Trim()), Login.Azienda, AnnoContatore, StringaGenerica) Then
                                        Throw New Exception("er_SetNextNumber")
                                    End If
                                    'padLeft: aggiungo gli zero davanti al numero progressivo in modo da avere un codice della lunghezza richiesta
                                    ElementoCodice = (If(ListaPartiCodice(ConfigPartiCodice.ordine), "")).Trim.PadLeft(ConfigPartiCodice.lunghezza, "0"c)
                                Case Else 'qua è il valore di campi che sono stringhe di ricerca
                                    ' Example with lunghezza 3: an intero "7" becomes "007" and
                                    ' passes. A text "AB" stays two characters and fails, and an
                                    ' intero "1234" also fails because padding never trims.
                                    If ConfigPartiCodice.lunghezzaFissa Then
                                        'controllo se il campo deve essere riempito con zeri
                                        If ConfigPartiCodice.tipo = FunzioniPegasoWeb.tipoConfCodici.intero Then
                                            ElementoCodice = (If(ListaPartiCodice(ConfigPartiCodice.ordine), "")).Trim.PadLeft(ConfigPartiCodice.lunghezza, "0"c)
                                        Else
                                            ElementoCodice = (If(ListaPartiCodice(ConfigPartiCodice.ordine), "")).Trim
                                        End If
                                        'verifico che abbiano tutti la stessa lungehzza
                                        If ElementoCodice.Length <> Integer.Parse(CStr(ConfigPartiCodice.lunghezza)) Then
                                            Errore = "at_lunghezzacodice"
                                            Return ""
                                        End If
                                    Else
                                        ElementoCodice = (If(ListaPartiCodice(ConfigPartiCodice.ordine), "")).Trim
                                    End If
                            End Select
                            'aggiungi il separatore
                            If If(StringaParte, "").Trim <> "" Then 'non è il primo elemento
                                If If(Separatore, "").Trim <> "" Then 'separatore definito
                                    StringaParte += If(Separatore, "").Trim
                                End If
                            End If
                            StringaParte += If(ElementoCodice, "").Trim
                        End If
                    End If
                    ' The slot is written even when the part was missing (""). A part at the same
                    ' index as an earlier fixed value overwrites it.
                    If ConfigPartiCodice.OrdineCodiceParte1 > 0 Then
                        CodiceParte1Array(ConfigPartiCodice.OrdineCodiceParte1) = ElementoCodice.Trim()
                    End If
                    If ConfigPartiCodice.OrdineCodiceParte2 > 0 Then
                        CodiceParte2Array(ConfigPartiCodice.OrdineCodiceParte2) = ElementoCodice.Trim()
                    End If
                    If ConfigPartiCodice.OrdineCodiceParte3 > 0 Then
                        CodiceParte3Array(ConfigPartiCodice.OrdineCodiceParte3) = ElementoCodice.Trim()
                    End If
                    If ConfigPartiCodice.OrdineCodiceParte4 > 0 Then
                        CodiceParte4Array(ConfigPartiCodice.OrdineCodiceParte4) = ElementoCodice.Trim()
                    End If
                End If
            Next
            ' Uniqueness is checked only on the joined main code, not on the sub-codes.
            If Not ControllaUnivocitaCodiceProdotto(StringaParte) Then
                Errore = "at_codiceunivoco"
                Return ""
            End If
            'controllo di ricostruire il codice nel caso separi in parti
            CodiceParte1 = CodiceParte1Array.Where(Function(f) f.IsNotEmpty).Concat(Separatore)
            ' The array index, not the configuration order, sets where each piece sits in a
            ' sub-code.
            CodiceParte2 = CodiceParte2Array.Where(Function(f) f.IsNotEmpty).Concat(Separatore)
            CodiceParte3 = CodiceParte3Array.Where(Function(f) f.IsNotEmpty).Concat(Separatore)
            CodiceParte4 = CodiceParte4Array.Where(Function(f) f.IsNotEmpty).Concat(Separatore)
            ' The sub-codes are only assigned on this success path, after the uniqueness check.
            Return StringaParte
        Catch ex As Exception
            ' Failures from SetNextNumber, CLng, CInt and array indexes all end here, so the
            ' caller only sees the generic key.
            Utility.LogRecord(ex, Login.Utente)
            Errore = "er_controllacodice"
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Opens its own company connection and transaction around the overload below and commits only
    ''' when it returns True. The default SessionID marker is passed through unchanged, so the
    ''' overload still resolves it to the current session.
    ''' </summary>
    Public Function SbloccaContatori(ByVal SbloccaInteroLogin As Boolean,
                                     Optional ByVal SessionID As String = "SessionID") As Boolean
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction
            ' A False result is turned into an exception so the catch rolls the transaction back.
            If Not SbloccaContatori(DBdata, DBdataTran, SbloccaInteroLogin, SessionID) Then
                Throw New Exception("er_SbloccaContatori")
            End If
            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            If Not DBdataTran Is Nothing Then
                DBdataTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' Runs on both paths. After a successful Close the State check skips a second close.
            If Not DBdata.State = ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Builds the conditions that select counter rows in the table named by
    ''' Utility.TSR("pw_contatori") and hands them to Utility.DBRecordLock on the caller's
    ''' connection and transaction. It never commits, and it returns False after logging on any
    ''' failure.
    ''' </summary>
    Public Function SbloccaContatori(ByRef DBdata As Odbc.OdbcConnection,
                                     ByRef DBdataTran As Odbc.OdbcTransaction,
                                     ByVal SbloccaInteroLogin As Boolean,
                                     Optional ByVal SessionID As String = "SessionID") As Boolean
        Try
            Dim SC As New Specialized.StringCollection
            If SbloccaInteroLogin Then
                ' Matches every USERINUSE value that begins with the login's IDLogin, covering all
                ' of that login's sessions at once.
                SC.Add("USERINUSE LIKE'" & Login.IDLogin & "%'")
            Else
                ' The literal "SessionID" is the default marker for the current Login.SessionID.
                ' Any other value is used as given, with single quotes doubled for the SQL
                ' literal.
                If SessionID = "SessionID" Then
                    SC.Add("USERINUSE='" & Login.SessionID & "'")
                Else
                    SC.Add("USERINUSE='" & Replace(SessionID, "'", "''") & "'")
                End If
            End If
            ' Both conditions go into the same collection, so only counter rows whose CODICE
            ' begins with PRODOTTO are targeted.
            SC.Add("CODICE LIKE 'PRODOTTO%'")
            'NO lock su DB
            If Not Utility.DBRecordLock(DBdata, DBdataTran, Utility.TSR("pw_contatori"), SC, False, "SessionID") Then
                Throw New Exception("er_SbloccaContarori")
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Opens the company and archive connections, each with its own transaction, and delegates to
    ''' the overload that takes both. It passes "" for the argument after NuovoCodiceNoRevisione.
    ''' The Copia flags choose which related data the copy includes.
    ''' </summary>
    Public Function CopiaProdotto(ByVal Codice As String,
                                  ByVal NuovoCodice As String,
                                  ByVal NuovoCodiceParte1 As String,
                                  ByVal NuovoCodiceParte2 As String,
                                  ByVal NuovoCodiceParte3 As String,
                                  ByVal NuovoCodiceParte4 As String,
                                  ByVal NuovoCodiceNoRevisione As String,
                                  ByVal Revisione As Integer,
                                  ByVal MultiLinguaDesc As Boolean,
                                  ByVal MultiLinguaDescBreve As Boolean,
                                  ByVal CopiaCommenti As Boolean,
                                  ByVal CopiaAllegati As Boolean,
                                  ByVal CopiaCategorie As Boolean,
                                  ByVal CopiaProdottiCorrelati As Boolean,
                                  ByVal CopiaDistintaBase As Boolean,
                                  ByVal CopiaParametriAggiuntivi As Boolean,
                                  ByVal CopiaReferenze As Boolean,
                                  ByVal CopiaApprovigionamenti As Boolean,
                                  ByVal CopiaListino As Boolean,
                                  ByVal CopiaCicloProduzione As Boolean,
                                  ByVal CopiaParametriCoQu As Boolean,
                                  ByVal CopiaImballi As Boolean,
                                  ByVal CopiaEtichette As Boolean,
                                  ByVal CopiaPesi As Boolean,
                                  ByVal CopiaDimensioni As Boolean,
                                  ByVal CopiaTavola As Boolean,
                                  ByVal CopiaDescLingua As Boolean) As Boolean
        Dim DBaz As New Odbc.OdbcConnection
        Dim DBazTran As OdbcTransaction = Nothing
        Dim DBArchivio As New Odbc.OdbcConnection
        Dim DBArchivioTran As OdbcTransaction = Nothing
        Try
            DBaz.ConnectionString = Login.DBAziendaString
            DBaz.Open()
            DBazTran = DBaz.BeginTransaction
            DBArchivio.ConnectionString = Login.DBArchivioString
            DBArchivio.Open()
            DBArchivioTran = DBArchivio.BeginTransaction
            If Not CopiaProdotto(DBaz, DBazTran, DBArchivio, DBArchivioTran,
                                    Codice, NuovoCodice, NuovoCodiceParte1, NuovoCodiceParte2, NuovoCodiceParte3, NuovoCodiceParte4, NuovoCodiceNoRevisione, "", Revisione,
                                    MultiLinguaDesc, MultiLinguaDescBreve, CopiaCommenti, CopiaAllegati, CopiaCategorie, CopiaProdottiCorrelati, CopiaDistintaBase, CopiaParametriAggiuntivi,
                                    CopiaReferenze, CopiaApprovigionamenti, CopiaListino, CopiaCicloProduzione, CopiaParametriCoQu, CopiaImballi, CopiaEtichette,
                                    CopiaPesi, CopiaDimensioni, CopiaTavola, CopiaDescLingua) Then
                ' The message carries the source code, for example "er_CopiaProdotto_A100" when
                ' copying A100.
                Throw New Exception("er_CopiaProdotto_" & Codice)
            End If
            DBazTran.Commit()
            ' Cleared right after the commit so that a later failure does not call Rollback on a
            ' committed transaction. The two commits are separate, so a failure committing the
            ' archive leaves the company changes committed.
            DBazTran = Nothing
            DBaz.Close()
            DBArchivioTran.Commit()
            DBArchivio.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Only transactions still pending are rolled back.
            If DBazTran IsNot Nothing Then DBazTran.Rollback()
            If DBArchivioTran IsNot Nothing Then DBArchivioTran.Rollback()
            Return False
        Finally
            If Not DBaz.State = ConnectionState.Closed Then DBaz.Close()
            If Not DBArchivio.State = ConnectionState.Closed Then DBArchivio.Close()
        End Try
    End Function

    ''' <summary>
    ''' Works inside the caller's company connection and transaction, opening only the archive
    ''' connection, and commits only the archive. Committing or rolling back the company transaction
    ''' is left to the caller, including when this returns False.
    ''' </summary>
    Public Function CopiaProdotto(ByRef DBdata As Odbc.OdbcConnection,
                           ByRef DBdataTran As Odbc.OdbcTransaction,
                           ByVal Codice As String,
                           ByVal NuovoCodice As String,
                           ByVal NuovoCodiceParte1 As String,
                           ByVal NuovoCodiceParte2 As String,
                           ByVal NuovoCodiceParte3 As String,
                           ByVal NuovoCodiceParte4 As String,
                           ByVal NuovoCodiceNoRevisione As String,
                           ByVal Revisione As Integer,
                           ByVal MultiLinguaDesc As Boolean,
                           ByVal MultiLinguaDescBreve As Boolean,
                           ByVal CopiaCommenti As Boolean,
                           ByVal CopiaAllegati As Boolean,
                           ByVal CopiaCategorie As Boolean,
                           ByVal CopiaProdottiCorrelati As Boolean,
                           ByVal CopiaDistintaBase As Boolean,
                           ByVal CopiaParametriAggiuntivi As Boolean,
                           ByVal CopiaReferenze As Boolean,
                           ByVal CopiaApprovigionamenti As Boolean,
                           ByVal CopiaListino As Boolean,
                           ByVal CopiaCicloProduzione As Boolean,
                           ByVal CopiaParametriCoQu As Boolean,
                           ByVal CopiaImballi As Boolean,
                           ByVal CopiaEtichette As Boolean,
                           ByVal CopiaPesi As Boolean,
                           ByVal CopiaDimensioni As Boolean,
                           ByVal CopiaTavola As Boolean,
                           ByVal CopiaDescLingua As Boolean) As Boolean
        Dim DBArchivio As New Odbc.OdbcConnection
        Dim DBArchivioTran As OdbcTransaction = Nothing
        Try
            DBArchivio.ConnectionString = Login.DBArchivioString
            DBArchivio.Open()
            DBArchivioTran = DBArchivio.BeginTransaction
            If Not CopiaProdotto(DBdata, DBdataTran, DBArchivio, DBArchivioTran,
                                   Codice, NuovoCodice, NuovoCodiceParte1, NuovoCodiceParte2, NuovoCodiceParte3, NuovoCodiceParte4,
                                   NuovoCodiceNoRevisione, "", Revisione,
                                   MultiLinguaDesc, MultiLinguaDescBreve, CopiaCommenti, CopiaAllegati, CopiaCategorie, CopiaProdottiCorrelati, CopiaDistintaBase, CopiaParametriAggiuntivi,
                                   CopiaReferenze, CopiaApprovigionamenti, CopiaListino, CopiaCicloProduzione, CopiaParametriCoQu, CopiaImballi, CopiaEtichette,
                                   CopiaPesi, CopiaDimensioni, CopiaTavola, CopiaDescLingua) Then
                Throw New Exception("er_CopiaProdotto_" & Codice)
            End If
            ' The archive is committed here, before the caller decides on the company transaction,
            ' so a later rollback by the caller does not undo archive changes.
            DBArchivioTran.Commit()
            DBArchivio.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If Not DBArchivioTran Is Nothing Then
                DBArchivioTran.Rollback()
            End If
            Return False
        Finally
            ' Closes the archive connection on both paths. The caller's connection is left open.
            If Not DBArchivio.State = ConnectionState.Closed Then DBArchivio.Close()
        End Try
    End Function

End Class
