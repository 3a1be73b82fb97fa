' Copies production cycles for products and families, and recalculates formula-driven
' specifications in the temporary cycle tables. The product copy reads every phase of a source
' product and recreates it under a new product code. For each phase it also copies the phase's
' specifications, attachments (duplicating the stored document through the document functions) and
' notes, all inside caller-supplied transactions. The family copy writes into the temporary phase
' and specification tables. Before it copies a phase it checks that phase's inheritance condition
' with a SQL count built from a bracketed condition string. Failures are logged and turned into a
' False or Nothing result, so callers check the return value and decide whether to roll back.
Imports System.Data.Odbc
Imports System.IO
Imports System.Text.RegularExpressions
Imports TelnoVan.Extensions

Partial Public Class FunzioniCicliProduzione

    ''' <summary>
    ''' Standalone entry point: it opens its own company and archive connections, each with its own
    ''' transaction, runs the transactional overload and commits only if every step succeeded,
    ''' returning False after rolling back otherwise.
    ''' </summary>
    Public Function CopiaCicloDiProduzioneProdotto(
                            ByVal CodiceProdottoOrigine As String,
                            ByVal NuovoCodiceProdotto As String
                        ) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Dim DBArchivio As New OdbcConnection
        Dim DBArchivioTran As OdbcTransaction = Nothing
        Try
            'Apro la connessione al DataBase
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            ' Both transactions stay open for the whole copy because document copies write to the
            ' archive database while phase rows write to the company database.
            DBDataTran = DBData.BeginTransaction

            DBArchivio.ConnectionString = Login.DBArchivioString
            DBArchivio.Open()
            DBArchivioTran = DBArchivio.BeginTransaction

            ' The overload logs its own errors and only returns False, so a False result is turned
            ' into an exception here to reach the rollback in the Catch block.
            If Not CopiaCicloDiProduzioneProdotto(DBData, DBDataTran, DBArchivio, DBArchivioTran, CodiceProdottoOrigine, NuovoCodiceProdotto) Then Throw New Exception("er_CopiaCicloDiProduzioneProdotto")

            ' The archive transaction is committed first and then cleared, so a failure after this
            ' point rolls back only the company transaction in the Catch block.
            DBArchivioTran.Commit()
            DBArchivioTran = Nothing
            DBArchivio.Close()

            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            ' Each transaction is rolled back only if it was started, so a failure while opening
            ' either connection still reaches the log call below.
            If Not DBDataTran Is Nothing Then DBDataTran.Rollback()
            If Not DBArchivioTran Is Nothing Then DBArchivioTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' Connections left open by an exception are closed here; the normal path has already
            ' closed them.
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
            If DBArchivio.State <> ConnectionState.Closed Then DBArchivio.Close()
        End Try
    End Function

    ''' <summary>
    ''' Transactional copy: it recreates each phase of the source product under the new product code
    ''' and re-points its specifications, attachments and notes at the new phase key. It never
    ''' commits or rolls back; any failed step throws, is logged, and the method returns False so
    ''' the caller can undo the whole copy.
    ''' </summary>
    Public Function CopiaCicloDiProduzioneProdotto(
                            ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction,
                            ByRef DBArchivio As OdbcConnection, ByRef DBArchivioTran As OdbcTransaction,
                            ByVal CodiceProdottoOrigine As String,
                            ByVal NuovoCodiceProdotto As String
                        ) As Boolean
        Try
            Dim DocFunction As New FunzioniDocumentale(Login)
            ' Reads the phases of the source product with the same connection and transaction, so
            ' the reads see the caller's uncommitted state.
            Dim ListaFasiCiclo As ArrayList = RecuperaCicloProdotto(DBdata, DBdataTran, CodiceProdottoOrigine, "")

            For Each Fase As FunzioniCicliProduzione.FaseCicloProduzione In ListaFasiCiclo

                ' Every field of the source phase is passed through unchanged, including Master.
                ' Only the product code differs, and the returned key identifies the new phase for
                ' all the child copies below.
                Dim ChiaveFaseNew As Int32 = InserisciFaseCiclo_Dati(
                                DBdata, DBdataTran, NuovoCodiceProdotto, Fase.FaseProduzione, Fase.CentroDiLavoro,
                                Fase.TempoAttrezzaggio, Fase.TempoManodopera, Fase.NumeroAddetti,
                                Fase.TempoMacchina, Fase.NumeroMacchine, Fase.QuantitaBase,
                                Fase.TempoSovrapposizione, Fase.OperazioneEsterna, Fase.CodiceAttrezzo,
                                Fase.DataInizio, Fase.DataFine, Fase.Sequenza,
                                Fase.MagazzinoPrelievo, Fase.MagazzinoVersamento,
                                Fase.SoggettaRilevazione, Fase.AutoProgramma, Fase.Famiglia, Fase.Master)

                ' A key of zero or less means the insert failed, and continuing would attach
                ' children to a nonexistent phase.
                If ChiaveFaseNew <= 0 Then Throw New Exception("er_InserisciFaseCiclo_Dati")

                '--- Copia delle specifiche tecniche associate a ogni fase
                Dim ListaSpecifiche As List(Of FunzioniCicliProduzione.SpecificaCicloProduzione) = RecuperaSpecificheDaFase(DBdata, DBdataTran, Fase.Chiave)
                ' A Nothing list signals a read failure, unlike an empty list, which simply means
                ' the phase has no specifications to copy.
                If ListaSpecifiche Is Nothing Then Throw New Exception("er_RecuperaSpecificheDaFase_" & Fase.Chiave)
                For Each Specifica As FunzioniCicliProduzione.SpecificaCicloProduzione In ListaSpecifiche
                    Dim ChiaveSpecificaCicloNew As Int32 = AggiungiSpecificaCiclo(DBdata, DBdataTran, ChiaveFaseNew, Specifica.CodiceSpecifica, Specifica.Formula, Specifica.Valore, Specifica.Sequenza, Specifica.Master)
                    If ChiaveSpecificaCicloNew <= 0 Then Throw New Exception("er_AggiungiSpecificaCiclo_" & Specifica.Chiave)
                Next

                '--- Recupera gli allegati associati alla fase
                Dim ListaAllegatiFase As ArrayList = RecuperaAllegatiFaseCiclo(DBdata, DBdataTran, Fase.Chiave, Nothing, Nothing)
                ' Each attachment refers to a document record. The document is duplicated rather
                ' than shared, so the new phase owns its own copy, and ChiaveFaseNew is passed as
                ' the document's reference.
                For Each Allegato As FunzioniCicliProduzione.AllegatoFaseCiclo In ListaAllegatiFase
                    Dim DocProperty As FunzioniDocumentale.DocumentProperty = DocFunction.ProprietaDocumento(DBdata, DBdataTran, Allegato.CodiceDocumento)
                    ' A document code of zero or less means the properties could not be read for
                    ' this attachment.
                    If DocProperty.Codice <= 0 Then Throw New Exception("er_ProprietaDocumento")

                    ' The copied document's code is later written into the new attachment row.
                    Dim CodiceDocumentoCopia As Long = 0
                    Select Case DocProperty.TipoPercorso
                        Case FunzioniDocumentale.TipoPercorso.Assoluto
                            ' Absolute path: the existing file path is passed as both the
                            ' destination and the source.
                            CodiceDocumentoCopia = DocFunction.SalvaFile(DBdata, DBdataTran, DBArchivio, DBArchivioTran, DocProperty.File, DocProperty.File, DocProperty.AliasCodice, DocProperty.Descrizione, DocProperty.TipoDocumento, DocProperty.Numero, DocProperty.TipoRiferimento, ChiaveFaseNew, Login.Utente, DocProperty.Versione, DocProperty.Mime, DateTime.Today.ToString("yyyyMMdd"), DocProperty.TipoPercorso, DocProperty.Comunicazione, DocProperty.EleIntestatario, 0)
                            If CodiceDocumentoCopia = 0 Then Throw New Exception("er_copiaallegato")

                        Case FunzioniDocumentale.TipoPercorso.Relativo
                            ' Relative path: a new file name is built under the document folder
                            ' for this document type. The timestamp plus a GUID in "N" format (32
                            ' hex digits) keeps names unique even for several copies made in the
                            ' same second, and the MIME value is used as the extension.
                            Dim NuovoFile As String = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.Document, DocProperty.TipoDocumento, "", "", 0, "") & "Allegato_" & System.DateTime.Now.ToString("yyyyMMddHHmmss") & "_" & Guid.NewGuid.ToString("N") & "." & DocProperty.Mime
                            CodiceDocumentoCopia = DocFunction.SalvaFile(DBdata, DBdataTran, DBArchivio, DBArchivioTran, NuovoFile, DocProperty.File, DocProperty.AliasCodice, DocProperty.Descrizione, DocProperty.TipoDocumento, DocProperty.Numero, DocProperty.TipoRiferimento, ChiaveFaseNew, Login.Utente, DocProperty.Versione, DocProperty.Mime, DateTime.Today.ToString("yyyyMMdd"), DocProperty.TipoPercorso, DocProperty.Comunicazione, DocProperty.EleIntestatario, 0)
                            If CodiceDocumentoCopia = 0 Then Throw New Exception("er_copiaallegato")

                        Case FunzioniDocumentale.TipoPercorso.Database
                            ' Database storage: the stored content is first written to a uniquely
                            ' named file under the database path. SalvaFile then reads it as the
                            ' source, and the file is removed once saved.
                            Dim NuovoFile As String = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.DataBase, "GENERIC", "", "", 0, "") & "Allegato_" & System.DateTime.Now.ToString("yyyyMMddHHmmss") & "_" & Guid.NewGuid.ToString("N") & "." & DocProperty.Mime
                            Dim Result As Boolean = DocFunction.RecuperaFileFromDatabase(DBArchivio, DBArchivioTran, DocProperty.Codice, NuovoFile)
                            If Result = False Then Throw New Exception("er_RecuperaFileFromDatabase")

                            CodiceDocumentoCopia = DocFunction.SalvaFile(DBdata, DBdataTran, DBArchivio, DBArchivioTran, DocProperty.File, NuovoFile, DocProperty.AliasCodice, DocProperty.Descrizione, DocProperty.TipoDocumento, DocProperty.Numero, DocProperty.TipoRiferimento, ChiaveFaseNew, Login.Utente, DocProperty.Versione, DocProperty.Mime, DateTime.Today.ToString("yyyyMMdd"), DocProperty.TipoPercorso, DocProperty.Comunicazione, DocProperty.EleIntestatario, 0)
                            If CodiceDocumentoCopia = 0 Then Throw New Exception("er_copiaallegato")
                            ' The extracted file is only a transfer copy; the saved document now
                            ' holds the content.
                            File.Delete(NuovoFile)

                        Case FunzioniDocumentale.TipoPercorso.PWArchivio
                            ' Archive storage: the retrieval returns a local file path. A Nothing
                            ' result is turned into an empty string so the test below covers both
                            ' cases.
                            Dim NuovoFile As String = If(DocFunction.RecuperaFileFromPWArchivio(DocProperty), "")

                            ' An empty path means retrieval failed, which aborts the whole copy
                            ' instead of creating an attachment without content.
                            If If(NuovoFile, "").Trim <> "" Then

                                CodiceDocumentoCopia = DocFunction.SalvaFile(DBdata, DBdataTran, DBArchivio, DBArchivioTran, "", NuovoFile, DocProperty.AliasCodice, DocProperty.Descrizione, DocProperty.TipoDocumento, DocProperty.Numero, DocProperty.TipoRiferimento, ChiaveFaseNew, Login.Utente, DocProperty.Versione, DocProperty.Mime, DateTime.Today.ToString("yyyyMMdd"), DocProperty.TipoPercorso, DocProperty.Comunicazione, DocProperty.EleIntestatario, 0)
                                If CodiceDocumentoCopia = 0 Then Throw New Exception("er_copiaallegato")
                                File.Delete(NuovoFile)
                            Else
                                Throw New Exception("er_RecuperaFileFromPWArchivio_" & DocProperty.Codice)
                            End If

                    End Select

                    ' Links the copied document to the new phase, keeping the source attachment's
                    ' description, default flag and type values.
                    Dim Chiave As Int32 = InserisciAllegatoFaseCiclo_Dati(DBdata, DBdataTran, ChiaveFaseNew, CodiceDocumentoCopia, Allegato.Descrizione, Allegato.Predefinito, Allegato.TipoDocumento, Allegato.TipoImmagine)
                    If Chiave <= 0 Then Throw New Exception("er_copiaallegato")
                Next

                ' Notes are read in TextBox mode, and each note's pa value is inserted unchanged
                ' on the new phase.
                Dim ListaNote As ArrayList = RecuperaNoteFaseCiclo(DBdata, DBdataTran, Fase.Chiave, FunzioniCommenti.ModalitaRestituzioneNota.TextBox)
                For Each Nota As FunzioniCommenti.Nota In ListaNote
                    If Not InserisciNotaFaseCiclo(DBdata, DBdataTran, ChiaveFaseNew, Nota.pa) Then Throw New Exception("er_InserisciNotaFaseCiclo")
                Next

            Next

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Opens its own company connection without a transaction and delegates to the full overload.
    ''' There is no Catch, so errors from the query reach the caller after the Finally block closes
    ''' the connection.
    ''' </summary>
    Public Function ControllaEriditarietaFasi(
                            ByVal ObjFase As FaseCicloProduzione,
                            ByVal ObjAnagraficaSpecifica As FunzioniAnagrafiche.SpecificaTecnica,
                            ByVal CodiceProdotto As String
                        ) As Boolean
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim Result As Boolean = ControllaEriditarietaFasi(DBData, Nothing, ObjFase, ObjAnagraficaSpecifica, CodiceProdotto)

            DBData.Close()

            Return Result
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Convenience overload for callers that hold a connection but no transaction.
    ''' </summary>
    Public Function ControllaEriditarietaFasi(
                            ByRef DBdata As OdbcConnection,
                            ByVal ObjFase As FaseCicloProduzione,
                            ByVal ObjAnagraficaSpecifica As FunzioniAnagrafiche.SpecificaTecnica,
                            ByVal CodiceProdotto As String
                        ) As Boolean
        Return ControllaEriditarietaFasi(DBdata, Nothing, ObjFase, ObjAnagraficaSpecifica, CodiceProdotto)
    End Function
    ''' <summary>
    ''' Returns True when at least one product in dt_prz_cicli has the given phase and matches the
    ''' target product on the fields named in the phase's CondizioneEreditato, plus the value
    ''' filters that condition sets. Errors are not caught here and propagate to the caller.
    ''' </summary>
    Public Function ControllaEriditarietaFasi(
                            ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction,
                            ByVal ObjFase As FaseCicloProduzione,
                            ByVal ObjAnagraficaSpecifica As FunzioniAnagrafiche.SpecificaTecnica,
                            ByVal CodiceProdotto As String
                        ) As Boolean
        '--- La condizione deve avere sintassi
        '--- AP.CODICEGRUPPO[IN{45,46}]+PAD.CODICENUMERICO[<>{56,58}]+...

        Dim CondizioniWhere As String = ""
        ' The join fragment keeps its trailing AND on purpose, because the fixed "IO.CODICE = ?"
        ' clause always follows it in the query.
        Dim CondizioniJoin As String = ""
        ' Group 1 is an optional prefix including its dot, group 2 the field, group 3 the operator
        ' (IN or up to two of = < >), and group 4 the values between braces. For example,
        ' AP.CODICEGRUPPO[IN{45,46}] gives "AP.", "CODICEGRUPPO", "IN" and "45,46". Text between
        ' items, such as the + signs, is not matched and is ignored.
        Dim Matches As MatchCollection = Regex.Matches(ObjFase.CondizioneEreditato, "\[?([A-Za-z0-9_]+\.){0,1}([A-Za-z0-9]+)\[?(IN|[=<>]{0,2})?(?:\{([^{}]*)\}){0,1}\]")
        If Matches Is Nothing Then Throw New Exception("er_no_match_" & ObjAnagraficaSpecifica.Codice)

        For Each M As Match In Matches
            Dim Tabella As String = M.Groups(1).Value
            Dim Campo As String = M.Groups(2).Value
            Dim Operatore As String = M.Groups(3).Value
            Dim Valore As String = M.Groups(4).Value

            '--- Creazione delle condizioni costruite sui match trovati
            CondizioniJoin = CondizioniJoin & "PA." & Campo & " = IO." & Campo & " AND "

            ' Every matched field adds a PA = IO join term, but only IN, ><, <> and = add a WHERE
            ' filter. Other operators, or none, only require equality with the target product. The
            ' prefix and field are joined without a separator because the prefix already ends with
            ' a dot, so the example above yields "AP.CODICEGRUPPO IN (45,46)".
            Select Case Operatore
                Case "><", "IN"
                    ' The brace content is inserted as written, so a list like 45,46 becomes IN
                    ' (45,46).
                    CondizioniWhere = CondizioniWhere & " " & Tabella & Campo & " IN (" & Valore & ") AND "

                Case "<>"
                    ' <> is read as exclusion from the listed values, so it produces NOT IN rather
                    ' than a single inequality.
                    CondizioniWhere = CondizioniWhere & " " & Tabella & Campo & " NOT IN (" & Valore & ") AND "

                Case "="
                    ' Produces a plain equality with the brace content as written, for example
                    ' CODICENUMERICO = 56.
                    CondizioniWhere = CondizioniWhere & " " & Tabella & Campo & " = " & Valore & " AND "

            End Select
        Next

        '--- Rimozione dell'ultimo AND
        If CondizioniWhere.EndsWith(" AND ") Then CondizioniWhere = CondizioniWhere.Substring(0, CondizioniWhere.Length - " AND ".Length)
        '--- query di verifica del controllo eriditarietà
        Dim QueryVerificaControlloEriditarieta As String = "SELECT COUNT(*) FROM dt_prz_cicli WHERE CODICEPRODOTTO IN (
                                                    SELECT PA.CODICE 
                                                    FROM vl_prod_pa as PA
                                                    INNER JOIN vl_prod_pa AS IO ON 
                                                        " & If(If(CondizioniJoin, "").Trim <> "", CondizioniJoin, "") & "
                                                        IO.CODICE = ? 
                                                    " & If(If(CondizioniWhere, "").Trim <> "", "WHERE " & CondizioniWhere, "") & "
                                                    )
                                             AND FASEPRODUZIONE = ?"

        ' With no matches, both fragments are empty and the join reduces to IO.CODICE = ?, so the
        ' count covers every product that has this phase.
        Dim CmdControllaEriditarieta As New OdbcCommand(QueryVerificaControlloEriditarieta, DBdata, DBdataTran)
        ' ODBC binds the ? markers by position, so the product code must be added before the phase
        ' code; the parameter names are ignored.
        CmdControllaEriditarieta.Parameters.AddWithValue("@CodiceProdotto", If(CodiceProdotto, ""))
        CmdControllaEriditarieta.Parameters.AddWithValue("@FaseProduzione", If(ObjFase.FaseProduzione, ""))
        ' The result is True only for a positive count; any count above zero is enough.
        If CmdControllaEriditarieta.ExecuteScalar > 0 Then Return True Else Return False

    End Function


    ''' <summary>
    ''' Copies a family's phases and their specifications into the temporary cycle tables for one
    ''' product, skipping phases whose inheritance condition the product does not meet. Inheritable
    ''' specification values are recomputed for the product. It works inside the caller's
    ''' transaction and returns False after logging on the first failure.
    ''' </summary>
    Public Function CopiaCicloFaseSuProdotto_Fase1(
                            ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction,
                            ByVal CodiceFamiglia As String,
                            ByVal CodiceProdotto As String
                            ) As Boolean
        ' A second connection outside the caller's transaction is used only to read specification
        ' master data, which the copy itself does not modify.
        Dim conn As New OdbcConnection
        Try
            Dim FunctionAnagrafiche As New FunzioniAnagrafiche(Login)
            Dim ListaSpecificaTecnica As New Dictionary(Of String, FunzioniAnagrafiche.SpecificaTecnica)
            Dim ObjAnagraficaSpecifica As New FunzioniAnagrafiche.SpecificaTecnica
            Dim Errore As String = ""
            Dim CmdUpd As OdbcCommand = Nothing

            conn.ConnectionString = Login.DBAziendaString
            conn.Open()

            '--- Ciclo sulla fasi della famiglia
            Dim ListaFasi As ArrayList = RecuperaCicloFamiglia(DBdata, DBdataTran, CodiceFamiglia, "")
            ' Nothing signals a failed read of the family cycle, as opposed to a family that has
            ' no phases.
            If ListaFasi Is Nothing Then Throw New Exception("er_ListaFasiOrigine_" & CodiceFamiglia)

            For Each ObjFaseOrigine As FunzioniCicliProduzione.FaseCicloProduzione In ListaFasi
                '--- Verifica che la fase possa essere copiata
                Dim ControlloEreditarietaFase As Boolean = False
                ' A phase with no inheritance condition is always copied.
                If If(ObjFaseOrigine.CondizioneEreditato, "").Trim = "" Then
                    ControlloEreditarietaFase = True
                Else
                    ' ObjAnagraficaSpecifica is passed only as context. At this point it still
                    ' holds the master record from the previous phase's last specification, or an
                    ' empty one for the first phase.
                    ControlloEreditarietaFase = ControllaEriditarietaFasi(DBdata, DBdataTran, ObjFaseOrigine, ObjAnagraficaSpecifica, CodiceProdotto)
                End If


                ' Phases that fail the check are skipped without an error.
                If ControlloEreditarietaFase Then
                    '--- Inserimento della fase nella tabella temporanea
                    Dim ChiaveFase As Int32 = InserisciFaseCicloTemp(
                                DBdata, DBdataTran, CodiceProdotto, ObjFaseOrigine.FaseProduzione,
                                 ObjFaseOrigine.CentroDiLavoro,
                                ObjFaseOrigine.TempoAttrezzaggio, ObjFaseOrigine.TempoManodopera, ObjFaseOrigine.NumeroAddetti,
                                ObjFaseOrigine.TempoMacchina, ObjFaseOrigine.NumeroMacchine, ObjFaseOrigine.QuantitaBase,
                                ObjFaseOrigine.TempoSovrapposizione, ObjFaseOrigine.OperazioneEsterna, ObjFaseOrigine.CodiceAttrezzo,
                                ObjFaseOrigine.DataInizio, ObjFaseOrigine.DataFine, ObjFaseOrigine.Sequenza,
                                ObjFaseOrigine.MagazzinoPrelievo, ObjFaseOrigine.MagazzinoVersamento,
                                ObjFaseOrigine.SoggettaRilevazione, ObjFaseOrigine.AutoProgramma, ObjFaseOrigine.Famiglia, False)
                    ' Temporary phases are inserted with Master set to False, unlike the product
                    ' copy, which keeps the source value.
                    If ChiaveFase <= 0 Then Throw New Exception("er_InserisciFaseCicloTemp_" & ObjFaseOrigine.Chiave)

                    '--- Copia delle specifiche tecniche associate a ogni fase
                    Dim ListaSpecificheFase As List(Of FunzioniCicliProduzione.SpecificaCicloProduzione) = RecuperaSpecificheDaFase(DBdata, DBdataTran, ObjFaseOrigine.Chiave)
                    If ListaSpecificheFase Is Nothing Then Throw New Exception("er_RecuperaSpecificheDaFase_" & ObjFaseOrigine.Chiave)
                    For Each ObjSpecifica As FunzioniCicliProduzione.SpecificaCicloProduzione In ListaSpecificheFase
                        '--- Lettura dell'anagrafica della specifica
                        If Not ListaSpecificaTecnica.TryGetValue(ObjSpecifica.CodiceSpecifica, ObjAnagraficaSpecifica) Then
                            ' The master record is fetched once per specification code and cached
                            ' in the dictionary, so repeated codes across phases cost one read.
                            ' TryGetValue also reloads a cached entry into ObjAnagraficaSpecifica.
                            ObjAnagraficaSpecifica = FunctionAnagrafiche.RecuperaSpecificaTecnica(conn, ObjSpecifica.CodiceSpecifica)
                            If If(ObjAnagraficaSpecifica.Codice, "").Trim = "" Then Throw New Exception("er_RecuperaSpecificaTecnica_" & ObjSpecifica.CodiceSpecifica)
                            ' Caching happens only after the empty-code check, so a failed lookup
                            ' is never stored.
                            ListaSpecificaTecnica.Add(ObjSpecifica.CodiceSpecifica, ObjAnagraficaSpecifica)
                        End If

                        '--- Se la specifica non è calcolata e ha una condizione di ereditarietà allora se ne calcola il valore ereditato
                        Dim ValoreCampo As String = ObjSpecifica.Valore
                        ' Only specifications that are not of the calculated type and have an
                        ' inheritance condition get an inherited value. All others keep the source
                        ' value in ValoreCampo.
                        If ObjAnagraficaSpecifica.Tipo <> FunzioniAnagrafiche.TipoSpecificaTecnica.Calcolato AndAlso ObjAnagraficaSpecifica.CondizioneEreditato <> "" Then
                            If Not CalcolaValoreSpecificaEreditata(DBdata, DBdataTran, ObjFaseOrigine, ObjAnagraficaSpecifica, CodiceProdotto, ValoreCampo) Then
                                Throw New Exception("er_CalcolaValoreSpecificaEreditata_" & ObjAnagraficaSpecifica.Codice)
                            End If
                        End If

                        '--- Inserimento delle specifiche tecniche sulla fase in argomento
                        Dim ChiaveSpecificaCiclo As Int32 = AggiungiSpecificaCicloTemp(DBdata, DBdataTran, ChiaveFase, ObjAnagraficaSpecifica.Codice, ObjSpecifica.Formula, ValoreCampo, ObjSpecifica.Sequenza, False)
                        ' Any failed specification insert aborts the method, leaving the caller's
                        ' transaction to decide what happens to the rows already written.
                        If ChiaveSpecificaCiclo <= 0 Then Throw New Exception("er_AggiungiSpecificaCicloTemp_" & ObjSpecifica.CodiceSpecifica)
                    Next
                End If
            Next
            ' Closes the lookup connection on success; the Finally block closes it after a
            ' failure.
            conn.Close()

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If conn.State <> ConnectionState.Closed Then conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Evaluates one temporary specification's formula as a SQL scalar query after substituting its
    ''' placeholders. It then stores the result, or a flag describing a mismatch or error, through
    ''' ModificaSpecificaCicloTemp. An empty formula changes nothing and returns True.
    ''' </summary>
    Public Function CalcolaSpecificaTemp(
                            ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction,
                            ByVal CodiceProdotto As String,
                            ByVal ObjSpecifica As SpecificaCicloProduzioneTemp,
                            ByVal ObjAnagraficaSpecifica As FunzioniAnagrafiche.SpecificaTecnica
                        ) As Boolean
        Try
            Dim Operatore As String = ""
            Dim Formula As String = ObjSpecifica.Formula
            Dim Segnalazione As String = ObjSpecifica.Segnalazione

            ' Without a formula there is nothing to compute and nothing is saved.
            If Formula.IsNotEmpty Then

                ' The placeholders have the form [kind:name] with an optional prefix and braces.
                ' Group 1 gives the kind and group 3 the name used for lookup, while the prefix
                ' and braces are matched but not used. Only the local copy of the formula is
                ' rewritten, so the stored formula keeps its placeholders.
                Dim Matches As MatchCollection = Regex.Matches(
                        Formula, "\[(spec|query|param):([A-Za-z0-9_]+\.){0,1}([A-Za-z0-9]+)(\{[^\[\]]*\}){0,1}\]")
                If Matches Is Nothing Then Throw New Exception("er_no_match_" & ObjAnagraficaSpecifica.Codice)

                For Each M As Match In Matches
                    Dim TipoNodo As String = M.Groups(1).Value  '--- spec o param
                    Select Case TipoNodo
                        Case "spec"
                            '--- leggo il contenuto della specifica
                            Dim ValoreSpecifica As String = ""

                            ' The referenced specification is read from the same product's
                            ' temporary specifications, using the caller's connection and
                            ' transaction.
                            If Not RecuperaValoreSpecificaTempDaCodiceSpecifica(
                                DBdata, DBdataTran, M.Groups(3).Value, CodiceProdotto, ValoreSpecifica) Then _
                                Throw New Exception("er_RecuperaValoreSpecificaTempDaCodiceSpecifica__" & ObjSpecifica.CodiceSpecifica)

                            '--- Formattazione dei numeri
                            Dim ValoreNumerico As Decimal = 0
                            ' Dots are swapped for commas before parsing and commas back to dots
                            ' after, so a numeric value ends up with a dot as its decimal
                            ' separator in the SQL. For example, "1.50" becomes "1,50", is parsed,
                            ' and is written back as "1.50" when the current culture uses a comma
                            ' separator. Text that does not parse is left as is.
                            If Decimal.TryParse(ValoreSpecifica.Replace(".", ","), ValoreNumerico) Then
                                ValoreSpecifica = ValoreNumerico.ToString.Replace(",", ".")
                            End If

                            '--- Raddoppio degli apici per l'inserimento del valore come letterale nella formula
                            ValoreSpecifica = If(ValoreSpecifica, "").Replace("'", "''")

                            '--- sostituisco il valore letto dalla specificia con il parametro di ricerca indicato
                            '--- nella formula della specifica padre x es. '[<spec>CODICEFORNITORE]' cambia in 'FO000004'
                            If If(ValoreSpecifica, "").Trim = "" Then ValoreSpecifica = "''"
                            ' Replace substitutes every occurrence of the same placeholder. An
                            ' empty value becomes '', so a placeholder written inside quotes,
                            ' '[spec:X]', first becomes '''' and is then collapsed back to an
                            ' empty literal ''.
                            Formula = Formula.Replace(M.Value, ValoreSpecifica).Replace("''''", "''")

                        Case "param"
                            '--- Recupero il parametro
                            Dim ValoreParam As String = Utility.GetParameter(M.Groups(3).Value, "", "GestioneCicliProduzione", True)
                            ' Commas in the parameter become ',' so a value A,B placed inside
                            ' quotes in the formula yields the list 'A','B'. The parameter is read
                            ' from the GestioneCicliProduzione section.
                            Formula = Formula.Replace(M.Value, If(ValoreParam, "").Trim.Replace(",", "','"))

                        ' Any other kind, including query, which the pattern accepts, aborts the
                        ' calculation with an er_non_implementato error.
                        Case Else
                            Throw New Exception("er_non_implementato_" & M.Groups(1).Value)

                    End Select
                Next

                '--- calcolo della specifica
                Try
                    ' The substituted formula runs as a SQL statement, and only the first column
                    ' of the first row is read.
                    Dim CmdCalc As New OdbcCommand(Formula, DBdata, DBdataTran)
                    ' A formula may return a text starting with er_ to report its own error, which
                    ' is stored as the flag with an empty value.
                    Dim Result As String = CmdCalc.ExecuteScalar

                    '--- gestione del ritorno del calcolo
                    If Result.StartsWith("er_") Then
                        '--- L'utente ha scritto un messaggio di er_ nella formula
                        ObjSpecifica.Segnalazione = Result
                        ObjSpecifica.Valore = ""

                    Else
                        '--- Segnalazione per valore diverso tra risultato e segnalazione esistente
                        If ObjAnagraficaSpecifica.Tipo = PWKernel.FunzioniAnagrafiche.TipoSpecificaTecnica.Forzato AndAlso ObjSpecifica.Valore <> "" Then
                            ' A forced specification that already has a value keeps it. Only the
                            ' flag changes, to show whether the new result differs from that
                            ' value.
                            Select Case ObjAnagraficaSpecifica.TipoDatoEreditato
                                Case FunzioniAnagrafiche.TipoDatoEreditato.Numerico
                                    '--- trasformo il Result in un decimal
                                    Dim ValoreEsistente As String = Decimal.Parse(ObjSpecifica.Valore.Replace(".", ",")).ToString("N" & ObjAnagraficaSpecifica.Decimali)
                                    Dim ValoreCalcolato As String = Decimal.Parse(Result.Replace(".", ",")).ToString("N" & ObjAnagraficaSpecifica.Decimali)
                                    ' A first mismatch sets er_valoredifferente. A mismatch that
                                    ' is already flagged with er_ or at_ becomes
                                    ' at_valoredifferente, and the new result is appended in both
                                    ' cases.
                                    If ValoreEsistente <> ValoreCalcolato AndAlso (ObjSpecifica.Segnalazione.Contains("er_valoredifferente") OrElse ObjSpecifica.Segnalazione.Contains("at_valoredifferente")) Then
                                        '--- Errore nel determinare la condizione di gestione dei valori
                                        ObjSpecifica.Segnalazione = "at_valoredifferente " & Result
                                    ElseIf ValoreEsistente <> ValoreCalcolato Then
                                        '--- Warning Specifica con valori coingruenti da segnalare in caso di errore
                                        ObjSpecifica.Segnalazione = "er_valoredifferente " & Result
                                    Else
                                        '--- Il valore aggiornato della specifica nel padre coincide con la precedente specifica ereditata
                                        '--- modificata da utente, nessuna segnalazione da inviare.
                                        ObjSpecifica.Segnalazione = ""
                                    End If
                                Case Else
                                    ' For non-numeric values the comparison is on trimmed text,
                                    ' and the escalation to at_ happens only when the existing
                                    ' flag contains er_valoredifferente.
                                    If ObjSpecifica.Valore.Trim <> Result.Trim AndAlso ObjSpecifica.Segnalazione.Contains("er_valoredifferente") Then
                                        '--- Errore nel determinare la condizione di gestione dei valori
                                        ObjSpecifica.Segnalazione = "at_valoredifferente " & Result
                                    ElseIf ObjSpecifica.Valore.Trim <> Result.Trim Then
                                        '--- Warning Specifica con valori coingruenti da segnalare in caso di errore
                                        ObjSpecifica.Segnalazione = "er_valoredifferente " & Result
                                    Else
                                        '--- Il valore aggiornato della specifica nel padre coincide con la precedente specifica ereditata
                                        '--- modificata da utente, nessuna segnalazione da inviare.
                                        ObjSpecifica.Segnalazione = ""
                                    End If
                            End Select
                        Else
                            ' A specification that is not forced, or is forced but still empty,
                            ' takes the computed result and loses any earlier flag.
                            ObjSpecifica.Valore = Result
                            ObjSpecifica.Segnalazione = ""
                        End If
                    End If

                Catch ex As Exception
                    ' Any failure while running or comparing leaves an empty value flagged
                    ' er_calcolo. The failure is logged here, and the outer flow continues so that
                    ' the flag is still saved.
                    ObjSpecifica.Valore = ""
                    ObjSpecifica.Segnalazione = "er_calcolo"
                    Utility.LogRecord(ex, Login.Utente)
                End Try

                ' The original formula is saved with the new value and flag, and Master is set to
                ' False. This call receives no connection or transaction from this method.
                If Not ModificaSpecificaCicloTemp(ObjSpecifica.Chiave, ObjSpecifica.CodiceSpecifica, ObjSpecifica.Formula, ObjSpecifica.Valore, ObjSpecifica.Sequenza, False, ObjSpecifica.Segnalazione) Then Throw New Exception("er_ModificaSpecificaCicloTemp_" & ObjSpecifica.Chiave)
            End If
            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Maps the current reader row onto an attachment structure. PREDEFINITO defaults to False and
    ''' is parsed only when it holds non-blank text. Any conversion error is logged and the method
    ''' returns Nothing.
    ''' </summary>
    Private Function RiempiStrutturaAllegatoFaseCiclo(ByRef DBRead As IDataReader) As FunzioniCicliProduzione.AllegatoFaseCiclo
        Try
            Dim Allegato As FunzioniCicliProduzione.AllegatoFaseCiclo

            Allegato.Chiave = DBRead("CHIAVE")
            Allegato.ChiaveCiclo = DBRead("CHIAVECICLO")
            Allegato.CodiceDocumento = DBRead("CODICEDOCUMENTO")
            Allegato.Descrizione = DBRead("DESCRIZIONE")
            Allegato.Predefinito = False
            ' Appending an empty string lets a null column compare as empty text, and
            ' Boolean.Parse accepts only True or False in any letter case.
            If (DBRead("PREDEFINITO") & "").trim <> "" Then Allegato.Predefinito = Boolean.Parse(DBRead("PREDEFINITO"))
            Allegato.TipoDocumento = DBRead("TIPODOCUMENTO")
            Allegato.TipoImmagine = DBRead("TIPOIMMAGINE")
            Return Allegato

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens its own company connection, reads one attachment by key without a transaction, and
    ''' returns Nothing after logging if the read fails.
    ''' </summary>
    Public Function RecuperaAllegatoFaseCiclo(Chiave As Int32) As FunzioniCicliProduzione.AllegatoFaseCiclo
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            ' The connection is closed here on success; the Finally block covers the error path.
            Dim result As FunzioniCicliProduzione.AllegatoFaseCiclo = RecuperaAllegatoFaseCiclo(DBdata, Nothing, Chiave)
            DBdata.Close()
            Return result

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

End Class
