' Maintains product master records: updating dimension and weight figures, setting a part code,
' generating unique EAN-13 barcodes, and cancelling, restoring or deleting a product together with
' its dependent rows. Several operations come in pairs. A public overload opens its own connection
' to the company database, and except for the uniqueness check also a transaction, then calls the
' overload that takes an open connection. On success it commits; on failure it logs, rolls back
' and returns False. The connection-taking overloads never commit and report failure by returning
' False, Nothing or -1 after logging, so their caller decides what to roll back. Deletion also
' spans an archive database with its own transaction, and the user, company and connection strings
' are all read from the shared Login object.
Imports System.Data.Odbc
Imports System.IO

Partial Public Class FunzioniProdotti

    ''' <summary>
    ''' Rewrites the dimension, area, volume and weight columns of the an_prod row with the given
    ''' code inside the caller's transaction, and stamps the current time, user and application into
    ''' the PW audit columns. Each decimal is rounded to six places and any comma is turned into a
    ''' dot, so the literal parses as SQL under any culture; for example 12,5 under an Italian
    ''' culture becomes 12.5. The method returns True only when exactly one row changed. Any other
    ''' outcome is logged and gives False, with the rollback left to the caller.
    ''' </summary>
    Public Function ModificaDimensioniArticoli(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Codice As String, ByVal Dimensioni As String, ByVal Lunghezza As Decimal,
                                ByVal Larghezza As Decimal, ByVal Altezza As Decimal, ByVal AreaIngombro As Decimal, ByVal Volume As Decimal, ByVal VolumeIngombro As Decimal,
                                ByVal Peso As Decimal, ByVal PesoConai As Decimal) As Boolean
        Dim Cmd As OdbcCommand
        Dim Tmp As String

        Try
            Tmp = " UPDATE an_prod"
            Tmp &= " SET PWDATA=CURRENT_TIMESTAMP,"
            Tmp &= " PWUTENTE='" & Login.Utente & "',"
            Tmp &= " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            Tmp &= " DIMENSIONI='" & Utility.ValidateString(Dimensioni & "", TelnoVan.TelnoVan.MatchType.SQL) & "',"
            Tmp &= " DIMENSIONILUN=" & Math.Round(Lunghezza, 6).ToString.Replace(",", ".") & ","
            Tmp &= " DIMENSIONILAR=" & Math.Round(Larghezza, 6).ToString.Replace(",", ".") & ","
            Tmp &= " DIMENSIONIALT=" & Math.Round(Altezza, 6).ToString.Replace(",", ".") & ","
            ' Unlike the other numeric fields, these two use away-from-zero midpoint rounding.
            Tmp &= " AREAINGOMBRO=" & Math.Round(AreaIngombro, 6, MidpointRounding.AwayFromZero).ToString.Replace(",", ".") & ","
            Tmp &= " VOLUME=" & Math.Round(Volume, 6).ToString.Replace(",", ".") & ","
            ' Worked example of the midpoint difference: 0.0000025 becomes 0.000003 here, while
            ' the default to-even rounding used for VOLUME gives 0.000002.
            Tmp &= " VOLUMEINGOMBRO=" & Math.Round(VolumeIngombro, 6, MidpointRounding.AwayFromZero).ToString.Replace(",", ".") & ","
            Tmp &= " PESO=" & Math.Round(Peso, 6).ToString.Replace(",", ".") & ","
            Tmp &= " PESOCONAI=" & Math.Round(PesoConai, 6).ToString.Replace(",", ".")
            ' Only the product key and the dimension text pass through ValidateString; every
            ' numeric field is written from a Decimal formatted above.
            Tmp &= " WHERE CODICE='" & Utility.ValidateString(Codice, TelnoVan.TelnoVan.MatchType.SQL) & "'"

            Cmd = New OdbcCommand(Tmp, DBData, DBDataTran)
            ' Zero matching rows (unknown code) and more than one matching row both raise the
            ' error, so True means the update landed on exactly one product.
            If Cmd.ExecuteNonQuery() <> 1 Then Throw New Exception("er_ModificaProdotto_" & Codice)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs the transactional overload in a transaction of its own. It opens a company-database
    ''' connection, begins the transaction, commits only when the overload returns True, and
    ''' otherwise logs, rolls back and returns False.
    ''' </summary>
    Public Function ModificaCodiceParte(ByVal CodiceProdotto As String, CodiceParte1 As String) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            ' *** Apro le connessioni
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction
            ' *** Richiamo la funzione
            If Not ModificaCodiceParte(DBData, DBDataTran, CodiceProdotto, CodiceParte1) Then Throw New Exception("er_ModificaCodiceParte_" & CodiceProdotto & "_" & CodiceParte1)
            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' DBDataTran is still Nothing when Open or BeginTransaction threw, so in that case
            ' there is nothing to roll back.
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            ' Closing here covers the paths where an exception left the connection open after Open
            ' succeeded.
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Writes CodiceParte1 into the CODICEPARTE1 column of an_prod through Utility.SetFlag, passing
    ''' the product-code condition as a one-item collection. Any result other than 1 is treated as
    ''' failure, and the caller's transaction is left for the caller to commit or roll back.
    ''' </summary>
    Public Function ModificaCodiceParte(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal CodiceProdotto As String, CodiceParte1 As String) As Boolean
        Try
            If Not Utility.SetFlag(DBData, DBDataTran, "an_prod", CodiceParte1, "CODICEPARTE1", New Collections.Specialized.StringCollection From {"CODICE='" & Utility.ValidateSQL(CodiceProdotto) & "'"}) = 1 Then Throw New Exception("er_ModificaCodiceParte_" & CodiceProdotto & "_" & CodiceParte1)
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Builds a 13-digit EAN-13 from the 7-character prefix, a 5-digit value drawn from the "EAN13"
    ''' number series of the current company, and a check digit. For example, prefix 1234567 with
    ''' counter 89012 gives 123456789012, whose check digit 8 yields 1234567890128. On any failure
    ''' it logs and returns Nothing.
    ''' </summary>
    Public Function CalcolaEan13(ByVal dbData As OdbcConnection, ByVal dbDataTran As OdbcTransaction, ByVal PrimaParte7 As String) As String
        Dim tmp As String = Nothing
        Dim tmpcd As String = Nothing
        Dim tmpNum As Integer
        Dim cmd As OdbcCommand
        Dim tmpCp As Integer

        Try
            If PrimaParte7.Length <> 7 Then Throw New Exception("er_PrimaParte7")
            tmp = PrimaParte7
            ' The series value is read and then stored back through SetNextNumber inside the
            ' caller's transaction; a value of zero or below, or a failed store, aborts with
            ' Nothing.
            tmpNum = CInt(Utility.GetNextNumber(dbData, dbDataTran, "EAN13", Login.Azienda, True, False, -1, "", "Funzioni Prodotti"))
            If tmpNum <= 0 Then Throw New Exception("er_GetNextNumber_EAN13")
            If Not Utility.SetNextNumber(dbData, dbDataTran, "EAN13", tmpNum, Login.Azienda, -1, "") Then Throw New Exception("er_SetNextNumber_EAN13")
            ' PadLeft only pads and never truncates: counter 42 becomes 00042, but a counter above
            ' 99999 stays six digits long. That produces a code longer than 13 characters, which
            ' the length check below rejects.
            tmp += tmpNum.ToString.PadLeft(5, "0"c)
            tmpCp = CalcolaEan13_checkDigit(tmp)
            If tmpCp < 0 Then Throw New Exception("er_CalcolaEan13_checkDigit_" & tmp)
            tmpcd = tmp & tmpCp
            If tmpcd.Length <> 13 Then Throw New Exception("er_codEna13")

            ' *** Controllo unicità 
            tmp = "SELECT COUNT(*) FROM an_prod WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND EAN13='" & tmpcd & "'"
            cmd = New OdbcCommand(tmp, dbData, dbDataTran)
            tmpNum = CInt(cmd.ExecuteScalar)
            ' On a clash the method calls itself, drawing a fresh series value each time, so it
            ' repeats until an unused code turns up or a step fails. A Nothing from the inner call
            ' becomes an error here, so the failure propagates as Nothing.
            If tmpNum > 0 Then
                ' *** Se codice trovato richiamo la funzione
                tmpcd = CalcolaEan13(dbData, dbDataTran, PrimaParte7)
                If (tmpcd Is Nothing) Then Throw New Exception("er_CodEan13_NO")
            End If
            Return tmpcd
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Computes the EAN-13 check digit of a 12-digit string. Digits at odd positions count once and
    ''' those at even positions count three times, and the result is whatever lifts the sum to the
    ''' next multiple of ten. For 123456789012 the odd digits sum to 26 and the even ones to 22,
    ''' tripled to 66, for a total of 92, so the result is 10 - 2 = 8. When the length is not 12 or
    ''' a character is not a digit, the method logs and returns -1.
    ''' </summary>
    Public Function CalcolaEan13_checkDigit(ByVal PrimaParte12 As String) As Integer
        Dim Somma As Integer
        Dim Cp As Integer

        Try
            If PrimaParte12.Length <> 12 Then Throw New Exception("er_PrimaParte12")

            PrimaParte12 = PrimaParte12.Trim

            For I As Integer = 1 To Len(PrimaParte12) Step 2
                Somma += CInt(Mid(PrimaParte12, I, 1))
            Next

            For I As Integer = 2 To Len(PrimaParte12) Step 2
                Somma += (CInt(Mid(PrimaParte12, I, 1)) * 3)
            Next

            ' Right(Somma, 1) takes the last decimal digit of the sum. A sum ending in 0 maps to
            ' 10, so the result is 0 rather than 10 and always stays a single digit; a sum of 92
            ' gives 10 - 2 = 8.
            Cp = 10 - IIf(Right(Somma, 1) = 0, 10, Right(Somma, 1))
            Return Cp
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try

    End Function

    ''' <summary>
    ''' Runs the transactional restore in a company-database transaction of its own: it commits when
    ''' the overload returns True, and otherwise logs, rolls back and returns False.
    ''' </summary>
    Public Function RipristinaProdotto(ByVal Codice As String, ByVal RipristinaNote As Boolean, ByVal RipristinaCategorie As Boolean, ByVal RipristinaProdottiCorrelati As Boolean, ByVal RipristinaParametriAggiuntivi As Boolean, ByVal MultiLinguaDesc As Boolean, ByVal MultiLinguaDescBreve As Boolean) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            ' *** Apro le connessioni
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            ' *** Richiamo la funzione
            If Not RipristinaProdotto(DBData, DBDataTran, Codice, RipristinaNote, RipristinaCategorie, RipristinaProdottiCorrelati, RipristinaParametriAggiuntivi, MultiLinguaDesc, MultiLinguaDescBreve) Then Throw New Exception("er_RipristinaProdotto_" & Codice)

            DBDataTran.Commit()
            DBData.Close()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Clears the STATO flag (sets it to the empty string) on the product row and, for each
    ''' requested option, on its notes, category links, product links and additional parameters. It
    ''' then restores the multilingual descriptions when asked and always restores the units of
    ''' measure, all inside the caller's transaction. It mirrors AnnullaProdotto, which sets the
    ''' same flags to "A".
    ''' </summary>
    Public Function RipristinaProdotto(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Codice As String, ByVal RipristinaNote As Boolean, ByVal RipristinaCategorie As Boolean, ByVal RipristinaProdottiCorrelati As Boolean, ByVal RipristinaParametriAggiuntivi As Boolean, ByVal MultiLinguaDesc As Boolean, ByVal MultiLinguaDescBreve As Boolean) As Boolean
        Dim Flds As Collections.Specialized.StringCollection

        Try
            ' *** Prodotto
            Flds = New Collections.Specialized.StringCollection
            Flds.Add("CODICE='" & Utility.ValidateSQL(Codice) & "'")
            ' Any positive count is accepted here, whereas AnnullaProdotto demands exactly one
            ' row; zero means no product with this code was found.
            If Utility.SetFlag(DBdata, DBdataTran, "an_prod", "", "STATO", Flds) <= 0 Then Throw New Exception("er_ripristinaprodotto")

            ' *** Note
            If (RipristinaNote) Then
                Flds = New Collections.Specialized.StringCollection
                Flds.Add("CODICEPRODOTTO='" & Utility.ValidateSQL(Codice) & "'")
                ' The results of the dependent-table updates are ignored, so a product with no
                ' notes, categories, links or parameters still restores successfully.
                Utility.SetFlag(DBdata, DBdataTran, "an_prod_note", "", "STATO", Flds)
            End If

            ' *** Categorie
            If (RipristinaCategorie) Then
                Flds = New Collections.Specialized.StringCollection
                Flds.Add("CODICEPRODOTTO='" & Utility.ValidateSQL(Codice) & "'")
                Utility.SetFlag(DBdata, DBdataTran, "an_prod_lcate", "", "STATO", Flds)
            End If

            ' *** Prodotti Correlati
            If (RipristinaProdottiCorrelati) Then
                ' *** Figlio
                Flds = New Collections.Specialized.StringCollection
                ' The product is matched once as child and once as parent, so links in both
                ' directions are restored, and only links whose two ends are both products are
                ' touched.
                Flds.Add("FIGLIO='" & Utility.ValidateSQL(Codice) & "'")
                Flds.Add("TIPOFIGLIO='PRODOTTO'")
                Flds.Add("TIPOPADRE='PRODOTTO'")
                Utility.SetFlag(DBdata, DBdataTran, "an_prod_coll", "", "STATO", Flds)

                ' *** Padre
                Flds = New Collections.Specialized.StringCollection
                Flds.Add("PADRE='" & Utility.ValidateSQL(Codice) & "'")
                Flds.Add("TIPOFIGLIO='PRODOTTO'")
                Flds.Add("TIPOPADRE='PRODOTTO'")
                Utility.SetFlag(DBdata, DBdataTran, "an_prod_coll", "", "STATO", Flds)
            End If

            ' *** Parametri aggiuntivi
            If (RipristinaParametriAggiuntivi) Then
                Flds = New Collections.Specialized.StringCollection
                Flds.Add("CODICEPRODOTTO='" & Utility.ValidateSQL(Codice) & "'")
                Utility.SetFlag(DBdata, DBdataTran, "an_prod_pagg", "", "STATO", Flds)
            End If

            ' *** Ripristino la descrizione in tutte le lingue
            If MultiLinguaDesc Then If Not RipristinaDescrizione(DBdata, DBdataTran, "an_prod_desc", Codice, "") Then Throw New Exception("er_RipristinaDescrizione_" & Codice)
            If MultiLinguaDescBreve Then If Not RipristinaDescrizione(DBdata, DBdataTran, "an_prod_desb", Codice, "") Then Throw New Exception("er_RipristinaDescrizioneBreve_" & Codice)

            ' The unit-of-measure restore runs whatever the options are, and its failure aborts
            ' the whole restore.
            If Not RipristinaUMProdottoDaCodProd(DBdata, DBdataTran, Codice) Then Throw New Exception("er_RipristinaUMProdottoDaCodProd_" & Codice)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs the transactional cancellation in a company-database transaction of its own: it commits
    ''' on success, and otherwise logs, rolls back and returns False.
    ''' </summary>
    Public Function AnnullaProdotto(ByVal Codice As String, ByVal AnnullaNote As Boolean, ByVal AnnullaCategorie As Boolean, ByVal AnnullaProdottiCorrelati As Boolean, ByVal AnnullaParametriAggiuntivi As Boolean, ByVal MultiLinguaDesc As Boolean, ByVal MultiLinguaDescBreve As Boolean) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            ' *** Richiamo la funzione
            If Not AnnullaProdotto(DBData, DBDataTran, Codice, AnnullaNote, AnnullaCategorie, AnnullaProdottiCorrelati, AnnullaParametriAggiuntivi, MultiLinguaDesc, MultiLinguaDescBreve) Then Throw New Exception("er_AnnullaProdotto_" & Codice)

            DBDataTran.Commit()
            DBData.Close()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Marks the product as cancelled by setting STATO to "A". The optional dependent tables get
    ''' the same flag, then descriptions are cancelled as requested and units of measure in every
    ''' case, all inside the caller's transaction.
    ''' </summary>
    Public Function AnnullaProdotto(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Codice As String, ByVal AnnullaNote As Boolean, ByVal AnnullaCategorie As Boolean, ByVal AnnullaProdottiCorrelati As Boolean, ByVal AnnullaParametriAggiuntivi As Boolean, ByVal MultiLinguaDesc As Boolean, ByVal MultiLinguaDescBreve As Boolean) As Boolean
        Dim Flds As Collections.Specialized.StringCollection

        Try
            ' *** Prodotto
            Flds = New Collections.Specialized.StringCollection
            Flds.Add("CODICE='" & Utility.ValidateSQL(Codice) & "'")
            ' Exactly one product row must be flagged. No match or several matches abort before
            ' any dependent table is touched.
            If Utility.SetFlag(DBdata, DBdataTran, "an_prod", "A", "STATO", Flds) <> 1 Then Throw New Exception("er_AnnullaProdotto")

            ' *** Note
            If (AnnullaNote) Then
                Flds = New Collections.Specialized.StringCollection
                Flds.Add("CODICEPRODOTTO='" & Utility.ValidateSQL(Codice) & "'")
                ' Like the other dependent flag updates, this result is ignored, so a missing
                ' dependent row is not an error.
                Utility.SetFlag(DBdata, DBdataTran, "an_prod_note", "A", "STATO", Flds)
            End If

            ' *** Categorie
            If (AnnullaCategorie) Then
                Flds = New Collections.Specialized.StringCollection
                Flds.Add("CODICEPRODOTTO='" & Utility.ValidateSQL(Codice) & "'")
                Utility.SetFlag(DBdata, DBdataTran, "an_prod_lcate", "A", "STATO", Flds)
            End If

            ' *** Prodotti Correlati
            If (AnnullaProdottiCorrelati) Then
                ' *** Figlio
                Flds = New Collections.Specialized.StringCollection
                Flds.Add("FIGLIO='" & Utility.ValidateSQL(Codice) & "'")
                Flds.Add("TIPOFIGLIO='PRODOTTO'")
                Flds.Add("TIPOPADRE='PRODOTTO'")
                Utility.SetFlag(DBdata, DBdataTran, "an_prod_coll", "A", "STATO", Flds)

                ' *** Padre
                Flds = New Collections.Specialized.StringCollection
                Flds.Add("PADRE='" & Utility.ValidateSQL(Codice) & "'")
                Flds.Add("TIPOFIGLIO='PRODOTTO'")
                Flds.Add("TIPOPADRE='PRODOTTO'")
                Utility.SetFlag(DBdata, DBdataTran, "an_prod_coll", "A", "STATO", Flds)
            End If

            ' *** Parametri aggiuntivi
            If (AnnullaParametriAggiuntivi) Then
                Flds = New Collections.Specialized.StringCollection
                Flds.Add("CODICEPRODOTTO='" & Utility.ValidateSQL(Codice) & "'")
                Utility.SetFlag(DBdata, DBdataTran, "an_prod_pagg", "A", "STATO", Flds)
            End If

            ' *** Aannullo la descrizione in tutte le lingue
            If MultiLinguaDesc Then
                ' Unlike the flag updates above, a failed description cancellation aborts the
                ' whole operation.
                If Not AnnullaDescrizione(DBdata, DBdataTran, "an_prod_desc", Codice, "") Then Throw New Exception("er_AnnullaDescrizione_" & Codice)
            End If

            If MultiLinguaDescBreve Then
                If Not AnnullaDescrizione(DBdata, DBdataTran, "an_prod_desb", Codice, "") Then Throw New Exception("er_AnnullaDescrizioneBreve_" & Codice)
            End If

            If Not AnnullaUMProdottoDaCodProd(DBdata, DBdataTran, Codice) Then Throw New Exception("er_AnnullaUMProdottoDaCodProd_" & Codice)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes a product across two databases, the company database and the archive database, each
    ''' with its own transaction. Both are committed only after the inner overload succeeds, and any
    ''' failure rolls back whichever transaction is still pending.
    ''' </summary>
    Public Function EliminaProdotto(ByVal Codice As String, ByVal EliminaAllegati As Boolean, ByVal EliminaNote As Boolean, ByVal EliminaCategorie As Boolean, ByVal EliminaProdottiCorrelati As Boolean, ByVal EliminaParametriAggiuntivi As Boolean, ByVal MultiLinguaDesc As Boolean, ByVal MultiLinguaDescBreve As Boolean) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Dim DBArchivio As New OdbcConnection
        Dim DBArchivioTran As OdbcTransaction = Nothing

        Try
            ' *** Apro le connessioni
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            DBArchivio.ConnectionString = Login.DBArchivioString
            DBArchivio.Open()
            DBArchivioTran = DBArchivio.BeginTransaction


            ' *** Richiamo la funzione
            If Not EliminaProdotto(DBData, DBDataTran, DBArchivio, DBArchivioTran, Codice, EliminaAllegati, EliminaNote, EliminaCategorie, EliminaProdottiCorrelati, EliminaParametriAggiuntivi, MultiLinguaDesc, MultiLinguaDescBreve) Then Throw New Exception("er_EliminaProdotto")

            DBDataTran.Commit()
            ' Clearing the reference after the first commit stops the catch block from calling
            ' Rollback on a committed transaction if the archive commit throws. In that case only
            ' the archive transaction is rolled back and the company-data deletion stays
            ' committed.
            DBDataTran = Nothing
            DBArchivioTran.Commit()
            DBData.Close()
            DBArchivio.Close()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            If DBArchivioTran IsNot Nothing Then DBArchivioTran.Rollback()
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
            If DBArchivio.State <> ConnectionState.Closed Then DBArchivio.Close()
        End Try
    End Function
    ''' <summary>
    ''' Deletes the product row and, as requested, its attachments, notes, category links, product
    ''' links, descriptions and additional parameters, then always its units of measure. The product
    ''' row is matched for the current company or for rows with no company, while notes, categories
    ''' and links match the current company only. Attachment removal also uses the archive
    ''' connection and transaction.
    ''' </summary>
    Public Function EliminaProdotto(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef DBArchivio As OdbcConnection, ByRef DBArchivioTran As OdbcTransaction, ByVal Codice As String, ByVal EliminaAllegati As Boolean, ByVal EliminaNote As Boolean, ByVal EliminaCategorie As Boolean, ByVal EliminaProdottiCorrelati As Boolean, ByVal IfEliminaParametriAggiuntivi As Boolean, ByVal MultiLinguaDesc As Boolean, ByVal MultiLinguaDescBreve As Boolean) As Boolean
        Dim Flds As Collections.Specialized.StringCollection
        Dim LstDesc As ArrayList
        Dim PWFunzioniParAggiuntivi As FunzioniParametriAggiuntivi

        Try
            ' *** Prodotto
            Flds = New Collections.Specialized.StringCollection
            Flds.Add("(DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')")
            Flds.Add("CODICE='" & Utility.ValidateSQL(Codice) & "'")
            ' DeleteRecord must report a positive result. Because the product row goes first, a
            ' code that matches nothing stops the method before any dependent data is removed.
            If Utility.DeleteRecord(DBdata, DBdataTran, "an_prod", Flds, True) <= 0 Then Throw New Exception("er_eliminaprodotto")

            ' *** Allegati
            If (EliminaAllegati) Then
                ' *** Leggo tutti gli allegati dal database
                Dim LstAllegati As New ArrayList
                ' ODBC placeholders are positional, so the parameters must be added in the order
                ' DITTA then CODICEPRODOTTO. Appending "" turns a Nothing value into an empty
                ' string.
                Dim tmp As String = "SELECT CHIAVE FROM an_prod_all WHERE DITTA=? AND CODICEPRODOTTO=?"
                Dim Cmd As New OdbcCommand(tmp, DBdata, DBdataTran)
                Cmd.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
                Cmd.Parameters.AddWithValue("@CODICEPRODOTTO", Codice & "")
                Dim Dtr As OdbcDataReader = Cmd.ExecuteReader

                Dim s As String = ""
                Dim sBase As String = ""
                ' All keys are collected and the reader is closed before any attachment is
                ' deleted, so no further command runs on this connection while the reader is still
                ' open.
                While Dtr.Read
                    LstAllegati.Add(Dtr("CHIAVE"))
                End While
                Dtr.Close()

                For Each ChiaveAllegato As String In LstAllegati
                    ' A single attachment that fails to delete aborts the whole product deletion.
                    If Not EliminaAllegato(DBdata, DBdataTran, DBArchivio, DBArchivioTran, ChiaveAllegato, MultiLinguaDesc, False) Then Throw New Exception("er_eliminaprodotto_EliminaAllegato")
                Next
            End If

            ' *** Note
            If (EliminaNote) Then
                Flds = New Collections.Specialized.StringCollection
                Flds.Add("DITTA='" & Login.Azienda & "'")
                Flds.Add("CODICEPRODOTTO='" & Utility.ValidateSQL(Codice) & "'")
                ' As with categories and links below, the delete result is ignored, so a product
                ' without such rows is still deleted.
                Utility.DeleteRecord(DBdata, DBdataTran, "an_prod_note", Flds, True)
            End If

            ' *** Categorie
            If (EliminaCategorie) Then
                Flds = New Collections.Specialized.StringCollection
                Flds.Add("DITTA='" & Login.Azienda & "'")
                Flds.Add("CODICEPRODOTTO='" & Utility.ValidateSQL(Codice) & "'")
                Utility.DeleteRecord(DBdata, DBdataTran, "an_prod_lcate", Flds, True)
            End If

            ' *** Prodotti Correlati
            If (EliminaProdottiCorrelati) Then
                ' *** Figlio
                Flds = New Collections.Specialized.StringCollection
                Flds.Add("DITTA='" & Login.Azienda & "'")
                Flds.Add("FIGLIO='" & Utility.ValidateSQL(Codice) & "'")
                Flds.Add("TIPOFIGLIO='PRODOTTO'")
                Flds.Add("TIPOPADRE='PRODOTTO'")
                Utility.DeleteRecord(DBdata, DBdataTran, "an_prod_coll", Flds, True)

                ' *** Padre
                Flds = New Collections.Specialized.StringCollection
                Flds.Add("DITTA='" & Login.Azienda & "'")
                Flds.Add("PADRE='" & Utility.ValidateSQL(Codice) & "'")
                Flds.Add("TIPOFIGLIO='PRODOTTO'")
                Flds.Add("TIPOPADRE='PRODOTTO'")
                Utility.DeleteRecord(DBdata, DBdataTran, "an_prod_coll", Flds, True)
            End If

            ' *** Descrizione
            LstDesc = Nothing
            If MultiLinguaDesc Then
                ' The stored language entries are listed first, and each one is then deleted by
                ' its code, language and description type. An empty or missing list simply skips
                ' the loop, but any failed delete aborts.
                LstDesc = RecuperaListaDescrizioneLingue(DBdata, DBdataTran, "an_prod_desc", Codice, "")
                If LstDesc IsNot Nothing AndAlso LstDesc IsNot DBNull.Value AndAlso LstDesc.Count > 0 Then
                    For Each ListItm As DescrizioneProdotto In LstDesc
                        If Not EliminaDescrizione(DBdata, DBdataTran, "an_prod_desc", ListItm.Codice, ListItm.Lingua, ListItm.TipoDescrizione) Then Throw New Exception("er_EliminaDescrizione_" & Codice)
                    Next
                End If
            End If

            If MultiLinguaDescBreve Then
                LstDesc = RecuperaListaDescrizioneLingue(DBdata, DBdataTran, "an_prod_desb", Codice, "")
                If LstDesc IsNot Nothing AndAlso LstDesc IsNot DBNull.Value AndAlso LstDesc.Count > 0 Then
                    For Each ListItm As DescrizioneProdotto In LstDesc
                        If Not EliminaDescrizione(DBdata, DBdataTran, "an_prod_desb", ListItm.Codice, ListItm.Lingua, ListItm.TipoDescrizione) Then Throw New Exception("er_EliminaDescrizione_" & Codice)
                    Next
                End If
            End If

            If IfEliminaParametriAggiuntivi Then
            ' Eliminazione generica dei Parametri Aggiuntivi
            PWFunzioniParAggiuntivi = New FunzioniParametriAggiuntivi(Login)
            ' Rows in an_prod_pa keyed by product code are removed first, and then the separate
            ' EliminaParametriAggiuntivi step runs; if either one fails, the deletion is aborted.
            If Not PWFunzioniParAggiuntivi.EliminaParametriAgg(DBdata, DBdataTran, "an_prod_pa", FunzioniParametriAggiuntivi.keyType.CODICE, Codice, 1) Then Throw New Exception("er_EliminaParametriAgg_" & Codice)

            ' Eliminazione specifica della prima tabella non modificabile
            If Not EliminaParametriAggiuntivi(DBdata, DBdataTran, Codice) Then Throw New Exception("er_EliminaParametriAggiuntivi_" & Codice)
            End If

            ' Units of measure are deleted even when every option is False, and a failure here
            ' aborts the deletion.
            If Not EliminaUMProdottoDaCodProd(DBdata, DBdataTran, Codice) Then Throw New Exception("er_EliminaUMProdottoDaCodProd_" & Codice)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Opens a company-database connection without a transaction and assigns the overload's result
    ''' to the function name. Exit Function then lets Finally close the connection. A connection
    ''' failure also yields False, so False can mean either that the code is already taken or that
    ''' the check itself failed.
    ''' </summary>
    Public Function ControllaUnivocitaCodiceProdotto(ByVal codice As String) As Boolean
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            ControllaUnivocitaCodiceProdotto = ControllaUnivocitaCodiceProdotto(DBData, codice)

            DBData.Close()

            Exit Function
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Returns True when no row at revision 0 with this code exists for the current company or for
    ''' rows with no company. For example, a code present only at revision 1 is still reported as
    ''' unique. The query runs on the given connection without a transaction.
    ''' </summary>
    Public Function ControllaUnivocitaCodiceProdotto(ByRef DBdata As OdbcConnection, ByVal codice As String) As Boolean
        Try
            Dim tmp As String = "SELECT COUNT(*) FROM an_prod " & _
                                 "WHERE CODICE=? " & _
                                 "AND REVISIONE=0 " & _
                                 "AND (DITTA=? OR DITTA='' OR DITTA IS NULL)"

            Dim Cmd As New OdbcCommand(tmp, DBdata)
            Cmd.Parameters.AddWithValue("@CODICE", codice & "")
            Cmd.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            Dim Val As Object = Cmd.ExecuteScalar

            ' A null scalar counts as no match. A count of 1 or more means the code is taken, and
            ' any exception also yields False after being logged.
            If (Val IsNot Nothing AndAlso Val IsNot DBNull.Value) Then If Integer.Parse(CStr(Val)) > 0 Then Return False

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function


End Class
