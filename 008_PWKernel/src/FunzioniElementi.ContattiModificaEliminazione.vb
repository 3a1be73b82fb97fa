' Updates, cancels, restores and deletes contacts in an_enti_cont, attaches a card image to a
' contact, and reads exemption declarations from an_enti_dicesen. Most public operations come in
' two forms. One form opens its own connection from the Login connection strings and begins a
' transaction. It then delegates to the form that takes the caller's connection and transaction,
' and commits only when that returns True. The Login object also supplies the current user, the
' company code and the license flag. Errors are logged through Utility.LogRecord and reported as
' False or Nothing; they are not propagated.
Imports TelnoVan


Partial Public Class FunzioniElementi

#Region " Modifica del contatto"

   ''' <summary>
   ''' Public entry for updating a contact. It runs ModificaContatto_Dati in the caller's
   ''' transaction and turns a False result into an exception, so the failure is logged here too. It
   ''' neither commits nor rolls back, so the caller decides the outcome of the transaction.
   ''' </summary>
   Public Function ModificaContatto(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction,
                                 ByVal Codice As Integer,
                                 ByVal Descrizione As String,
                                 ByVal Sesso As String,
                                 ByVal DataNascita As Integer,
                                 ByVal LocNascita As String,
                                 ByVal ProvNascita As String,
                                 ByVal NazNascita As String,
                                 ByVal Telefono As String,
                                 ByVal Cellulare As String,
                                 ByVal Fax As String,
                                 ByVal Email As String,
                                 ByVal Ruolo As String,
                                 ByVal Ufficio As String,
                                 ByVal DocumentiAssegnati As String,
                                 ByVal DimensioniMassimeMail As Integer) As Boolean

       Try
           If ModificaContatto_Dati(DBdata, DBdataTran, Codice, Descrizione, Sesso, DataNascita, LocNascita, ProvNascita, NazNascita, Telefono, Cellulare, Fax, Email, Ruolo, Ufficio, DocumentiAssegnati, DimensioniMassimeMail) = False Then
               Throw New Exception("er_ModificaContatto_Dati")
           End If
           Return True
       Catch caught As Exception
           Utility.LogRecord(caught, Login.Utente)
           Return False
       End Try
   End Function

   ''' <summary>
   ''' Builds one UPDATE for the an_enti_cont row whose CODICE equals Codice. It overwrites every
   ''' editable column and the audit columns PWUTENTE, PWDATA and PWPROGRAMMA. Text values pass
   ''' through Utility.ValidateString with MatchType.TextValue and are placed between quotes.
   ''' DataNascita and DimensioniMassimeMail are inlined as numbers. After logging, it returns False
   ''' when the license flag is off, when the command fails or when no row matches.
   ''' </summary>
   Private Function ModificaContatto_Dati(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction,
                               Codice As Integer,
                                ByVal Descrizione As String,
                                 ByVal Sesso As String,
                                 ByVal DataNascita As Integer,
                                 ByVal LocNascita As String,
                                 ByVal ProvNascita As String,
                                 ByVal NazNascita As String,
                                 ByVal Telefono As String,
                                 ByVal Cellulare As String,
                                 ByVal Fax As String,
                                 ByVal Email As String,
                                 ByVal Ruolo As String,
                                 ByVal Ufficio As String,
                                 ByVal DocumentiAssegnati As String,
                                 ByVal DimensioniMassimeMail As Integer) As Boolean
       Try
           ' The license check comes before any SQL is built, so an unlicensed session leaves the
           ' database untouched.
           If Login.validLicense = False Then
               Throw New Exception("er_validLicence")

           End If
           Dim SQLString As String = "UPDATE an_enti_cont"

           ' Appending "" to a String turns Nothing into an empty string before validation. Sesso,
           ' LocNascita, ProvNascita and NazNascita are passed without it.
           SQLString &= " SET PWUTENTE='" & Utility.ValidateString(Login.Utente & "", TelnoVan.TelnoVan.MatchType.TextValue) & "',"
           ' PWDATA takes the database server's clock, not the client's.
           SQLString &= " PWDATA=CURRENT_TIMESTAMP,"
           SQLString &= " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
           SQLString &= " DESCRIZIONE='" & Utility.ValidateString(Descrizione & "", TelnoVan.TelnoVan.MatchType.TextValue) & "',"
           SQLString &= " SESSO='" & Utility.ValidateString(Sesso, TelnoVan.TelnoVan.MatchType.TextValue) & "',"
           SQLString &= " DATANASCITA=" & DataNascita & ","
           SQLString &= " LOCNASCITA='" & Utility.ValidateString(LocNascita, TelnoVan.TelnoVan.MatchType.TextValue) & "',"
           SQLString &= " PROVNASCITA='" & Utility.ValidateString(ProvNascita, TelnoVan.TelnoVan.MatchType.TextValue) & "',"
           SQLString &= " NAZNASCITA='" & Utility.ValidateString(NazNascita, TelnoVan.TelnoVan.MatchType.TextValue) & "',"

           SQLString &= " TELEFONO='" & Utility.ValidateString(Telefono & "", TelnoVan.TelnoVan.MatchType.TextValue) & "',"
           SQLString &= " CELLULARE='" & Utility.ValidateString(Cellulare & "", TelnoVan.TelnoVan.MatchType.TextValue) & "',"
           SQLString &= " FAX='" & Utility.ValidateString(Fax & "", TelnoVan.TelnoVan.MatchType.TextValue) & "',"
           SQLString &= " EMAIL='" & Utility.ValidateString(Email & "", TelnoVan.TelnoVan.MatchType.TextValue) & "',"
           SQLString &= " RUOLO='" & Utility.ValidateString(Ruolo & "", TelnoVan.TelnoVan.MatchType.TextValue) & "',"
           SQLString &= " UFFICIO='" & Utility.ValidateString(Ufficio & "", TelnoVan.TelnoVan.MatchType.TextValue) & "',"
           SQLString &= " DOCUMENTIASSEGNATI='" & Utility.ValidateString(DocumentiAssegnati & "", TelnoVan.TelnoVan.MatchType.TextValue) & "',"
           ' Zero and negative sizes are both stored as 0, so -5 becomes DIMENSIONIMASSIMEMAIL=0.
           If DimensioniMassimeMail > 0 Then
               SQLString &= " DIMENSIONIMASSIMEMAIL=" & DimensioniMassimeMail & ","
           Else
               SQLString &= " DIMENSIONIMASSIMEMAIL=0,"
           End If
           ' Every SET clause ends with a comma, and the DIMENSIONIMASSIMEMAIL clause is always
           ' the last one. This step strips that trailing comma before WHERE is appended, so
           ' "...DIMENSIONIMASSIMEMAIL=0," becomes "...DIMENSIONIMASSIMEMAIL=0".
           If SQLString.EndsWith(",") = True Then SQLString = SQLString.Remove(SQLString.Length - 1, 1)
           SQLString &= " WHERE CODICE=" & Codice

           ' The command runs on the caller's connection and transaction, so whoever opened them
           ' commits or rolls back the change.
           Dim dbCommand As New Odbc.OdbcCommand(SQLString, DBdata, DBdataTran)
           Dim Conta As Integer = dbCommand.ExecuteNonQuery()

           ' ExecuteNonQuery returns the number of affected rows. A result of 0 means no contact
           ' has that CODICE, and this is treated as a failure rather than a silent no-op.
           If Conta <= 0 Then Throw New Exception("er_ModificaContatto_Dati")

           Return True
       Catch caught As Exception
           Utility.LogRecord(caught, Login.Utente)
           Return False
       End Try

   End Function

#End Region


   ''' <summary>
   ''' Opens the company database and the archive database, each with its own transaction, and runs
   ''' the transactional overload against both. It then commits the two transactions one after the
   ''' other.
   ''' </summary>
   Public Function SalvaImmagine(Codice As Integer, ByVal TipoElemento As String, ByVal Elemento As String, TabellaContatti As String, OriginalUpLoadedFile As String, TempFileCriptato As String, NumeroImmagine As Integer) As Boolean
       Dim DBData As New Odbc.OdbcConnection
       Dim DBDataTran As Odbc.OdbcTransaction = Nothing

       Dim DBArchivio As New Odbc.OdbcConnection
       Dim DbArchivioTran As Odbc.OdbcTransaction = Nothing

       Try
           DBData.ConnectionString = Login.DBAziendaString
           DBData.Open()
           DBDataTran = DBData.BeginTransaction

           DBArchivio.ConnectionString = Login.DBArchivioString
           DBArchivio.Open()
           DbArchivioTran = DBArchivio.BeginTransaction

           ' A False from the worker becomes an exception, so the catch block rolls both
           ' transactions back.
           If SalvaImmagine(DBData, DBDataTran, DBArchivio, DbArchivioTran, Codice, TipoElemento, Elemento, TabellaContatti, OriginalUpLoadedFile, TempFileCriptato, NumeroImmagine) = False Then
               Throw New Exception("er_SalvaImmagine_" & Elemento)
           End If

           DBDataTran.Commit()
           ' Clearing DBDataTran after its commit stops the catch block from calling Rollback on
           ' an already committed transaction if the archive commit then throws.
           DBDataTran = Nothing
           DbArchivioTran.Commit()

           DBData.Close()
           DBArchivio.Close()
           Return True
       Catch ex As Exception
           Utility.LogRecord(ex, Login.Utente)
           ' Only transactions that were actually begun are rolled back. If opening the archive
           ' failed, DbArchivioTran is still Nothing and only the company transaction is undone.
           If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
           If DbArchivioTran IsNot Nothing Then DbArchivioTran.Rollback()
           Return False
       Finally
           ' Closes whichever connection is still open, on both the failure path and any exception
           ' raised after the commits.
           If DBData.State <> ConnectionState.Closed Then DBData.Close()
           If DBArchivio.State <> ConnectionState.Closed Then DBArchivio.Close()
       End Try
   End Function

   ''' <summary>
   ''' Attaches an uploaded card image to a contact. The decrypted temporary file is stored through
   ''' FunzioniDocumentale, and the previous document is replaced when NumeroImmagine is not zero.
   ''' The new document number is then written into the IMMAGINE column of TabellaContatti. All of
   ''' this runs inside both caller transactions, so nothing is final until the caller commits.
   ''' </summary>
   Public Function SalvaImmagine(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction,
                                 ByRef DBArchivio As Odbc.OdbcConnection, ByRef DBArchivioTran As Odbc.OdbcTransaction,
                                 Codice As Integer,
                                 ByVal TipoElemento As String, ByVal Elemento As String,
                                 TabellaContatti As String,
                                 OriginalUpLoadedFile As String,
                                 TempFileCriptato As String,
                                 NumeroImmagine As Integer) As Boolean

       Try
           ' When the uploaded file name is Nothing or empty, nothing is written and the method
           ' still returns True, so callers can invoke it unconditionally.
           If OriginalUpLoadedFile & "" <> "" Then
               ' The extension runs from the last dot and keeps the dot, so "card.front.jpg"
               ' gives ".jpg". A name with no dot after the last backslash gets an empty extension.
               Dim Estensione As String = If(OriginalUpLoadedFile.LastIndexOf(".") > OriginalUpLoadedFile.LastIndexOf("\"), OriginalUpLoadedFile.Substring(OriginalUpLoadedFile.LastIndexOf("."), OriginalUpLoadedFile.Length - OriginalUpLoadedFile.LastIndexOf(".")), "")
               ' The target name is the path from Utility.CreatePath for the element, followed by
               ' "Tessera_", the contact code and the extension. Codice 42 with ".jpg" gives a
               ' name ending in "Tessera_42.jpg".
               Dim FileName As String = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.typeElementi, "IMMAGINE", TipoElemento & "", Elemento & "", 0, "") & "Tessera_" & Codice & Estensione.ToString
               ' TempFileCriptato holds the temporary file's location in encrypted form.
               ' Utility.DecryptData gives the path that SalvaFile reads from.
               Dim FileTempDelinked As String = Utility.DecryptData(TempFileCriptato)
               Dim Documentale As New FunzioniDocumentale(Login)
               Dim NumeroDocumento As Long = 0
               ' A NumeroImmagine of 0 means the contact has no stored image yet. Otherwise the
               ' old document is deleted first, in the same transactions, so a later failure also
               ' rolls back the deletion.
               If NumeroImmagine = 0 Then
                   ' The extension is passed without its dot, so ".jpg" becomes "jpg". Today's
                   ' date is passed as an integer in yyyyMMdd form. This call is otherwise
                   ' identical to the one in the replacement branch.
                   NumeroDocumento = Documentale.SalvaFile(DBdata, DBdataTran, DBArchivio, DBArchivioTran, FileName, FileTempDelinked, 0, "Tessera Elemento",
                                                                      "IMMAGINE", "", TipoElemento & "", Elemento & "", Login.Utente, 0, Estensione.Replace(".", ""),
                                                                      CInt(Date.Today.ToString("yyyyMMdd")), FunzioniDocumentale.TipoPercorso.Relativo, 0, "", 0)
               Else
                   ' If the old document cannot be deleted, the new one is never saved.
                   Dim okDeleted As Boolean = Documentale.EliminaFile(DBdata, DBdataTran, DBArchivio, DBArchivioTran, NumeroImmagine)
                   If okDeleted = False Then Throw New Exception("er_salvaimmagine")

                   NumeroDocumento = Documentale.SalvaFile(DBdata, DBdataTran,
                                                           DBArchivio, DBArchivioTran,
                                                           FileName, FileTempDelinked, 0, "Tessera Elemento",
                                                           "IMMAGINE", "", TipoElemento & "",
                                                           Elemento & "", Login.Utente, 0, Estensione.Replace(".", ""),
                                                           CInt(Date.Today.ToString("yyyyMMdd")), FunzioniDocumentale.TipoPercorso.Relativo, 0, "", 0)

               End If

               ' SalvaFile signals failure with a document number of 0, and in that case the
               ' contact row is not updated.
               If NumeroDocumento = 0 Then
                   Throw New Exception("er_salvaimmagine")
               End If

               ' The row is matched on company, element type, element and contact code together,
               ' so the code alone does not select it.
               Dim whereCampi As New System.Collections.Specialized.StringCollection
               whereCampi.Add("DITTA='" & Login.Azienda & "'")
               whereCampi.Add("TIPOELEMENTO='" & Utility.ValidateString(TipoElemento & "", TelnoVan.TelnoVan.MatchType.TextValue) & "'")
               whereCampi.Add("ELEMENTO='" & Utility.ValidateString(Elemento & "", TelnoVan.TelnoVan.MatchType.TextValue) & "'")
               whereCampi.Add("CODICE=" & Codice)

               ' SetFlag receives the table name, the new document number, the IMMAGINE column
               ' name and these conditions. A result of 0 or less counts as no row updated and
               ' fails the whole operation.
               If Utility.SetFlag(DBdata, DBdataTran, TabellaContatti, NumeroDocumento, "IMMAGINE", whereCampi) <= 0 Then
                   Throw New Exception("er_salvaimmagine")
               End If

           End If
           Return True
       Catch caught As Exception
           Utility.LogRecord(caught, Login.Utente)
           Return False
       End Try

   End Function

#Region " Annullamento del contatto"

   ''' <summary>
   ''' Opens its own connection to the company database and begins a transaction, then delegates to
   ''' the transactional overload. It commits only when that overload returns True; any failure is
   ''' logged and rolled back.
   ''' </summary>
   Public Function AnnullaContatto(ByVal Codice As Integer) As Boolean

       Dim DBdata As New Odbc.OdbcConnection
       Dim DBdataTran As Odbc.OdbcTransaction = Nothing

       Try
           DBdata.ConnectionString = Login.DBAziendaString
           DBdata.Open()
           DBdataTran = DBdata.BeginTransaction


           If AnnullaContatto(DBdata, DBdataTran, Codice) = False Then
               Throw New Exception("er_AnnullaContatto_" & Codice)
           End If

           DBdataTran.Commit()
           DBdata.Close()

           Return True
       Catch caught As Exception
           Utility.LogRecord(caught, Login.Utente)
           If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
           Return False
       Finally
           If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
       End Try
   End Function

   ''' <summary>
   ''' Cancels a contact without deleting it, by setting STATO to "A" on the row for the current
   ''' company and Codice. RipristinaContatto reverses this by writing an empty STATO.
   ''' </summary>
   Public Function AnnullaContatto(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, _
                                    ByVal Codice As Integer) As Boolean
       Try
           ' The license check runs first, so an unlicensed session changes nothing.
           If Login.validLicense = False Then Throw New Exception("er_validLicence")
           Dim whereCampi As New System.Collections.Specialized.StringCollection
           whereCampi.Add("DITTA='" & Login.Azienda & "'")
           whereCampi.Add("CODICE=" & Codice)

           ' A result of 0 or less is a failure, for example when the current company has no
           ' contact with that code.
           If Utility.SetFlag(DBdata, DBdataTran, "an_enti_cont", "A", "STATO", whereCampi) <= 0 Then
               Throw New Exception("er_RipristinaContatto")
           End If

           Return True
       Catch caught As Exception
           Utility.LogRecord(caught, Login.Utente)
           Return False
       End Try
   End Function

#End Region

#Region " Ripristina del contatto"

   ''' <summary>
   ''' Uses the same connection-and-transaction wrapper as AnnullaContatto, this time around the
   ''' restore.
   ''' </summary>
   Public Function RipristinaContatto(ByVal Codice As Integer) As Boolean

       Dim DBdata As New Odbc.OdbcConnection
       Dim DBdataTran As Odbc.OdbcTransaction = Nothing

       Try
           DBdata.ConnectionString = Login.DBAziendaString
           DBdata.Open()

           DBdataTran = DBdata.BeginTransaction

           If RipristinaContatto(DBdata, DBdataTran, Codice) = False Then
               Throw New Exception("er_RipristinaContatto_" & Codice)
           End If

           DBdataTran.Commit()
           DBdata.Close()

           Return True
       Catch caught As Exception
           Utility.LogRecord(caught, Login.Utente)
           If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
           Return False
       Finally
           If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
       End Try
   End Function

   ''' <summary>
   ''' Restores a cancelled contact by writing an empty STATO on the row for the current company and
   ''' Codice.
   ''' </summary>
   Public Function RipristinaContatto(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, _
                                    ByVal Codice As Integer) As Boolean
       Try
           If Login.validLicense = False Then Throw New Exception("er_validLicence")
           Dim whereCampi As New System.Collections.Specialized.StringCollection
           whereCampi.Add("DITTA='" & Login.Azienda & "'")
           whereCampi.Add("CODICE=" & Codice)

           ' The empty string passed as the value is what clears the "A" set by AnnullaContatto.
           If Utility.SetFlag(DBdata, DBdataTran, "an_enti_cont", "", "STATO", whereCampi) <= 0 Then
               Throw New Exception("er_RipristinaContatto")
           End If

           Return True
       Catch caught As Exception
           Utility.LogRecord(caught, Login.Utente)
           Return False
       End Try
   End Function

#End Region

#Region " Elimina del contatto"

   ''' <summary>
   ''' Uses the same wrapper pattern, this time around the physical delete.
   ''' </summary>
   Public Function EliminaContatto(ByVal Codice As Integer) As Boolean

       Dim DBdata As New Odbc.OdbcConnection
       Dim DBdataTran As Odbc.OdbcTransaction = Nothing

       Try
           DBdata.ConnectionString = Login.DBAziendaString
           DBdata.Open()
           DBdataTran = DBdata.BeginTransaction

           If EliminaContatto(DBdata, DBdataTran, Codice) = False Then
               Throw New Exception("er_EliminaContatto_" & Codice)
           End If

           DBdataTran.Commit()
           DBdata.Close()

           Return True
       Catch caught As Exception
           Utility.LogRecord(caught, Login.Utente)
           If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
           Return False
       Finally
           If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
       End Try
   End Function

   ''' <summary>
   ''' Removes the an_enti_cont row for the current company and Codice through Utility.DeleteRecord,
   ''' on the caller's transaction.
   ''' </summary>
   Public Function EliminaContatto(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, _
                                    ByVal Codice As Integer) As Boolean
       Try
           Dim whereCampi As New System.Collections.Specialized.StringCollection
           whereCampi.Add("DITTA='" & Login.Azienda & "'")
           whereCampi.Add("CODICE=" & Codice)

           ' Zero or fewer deleted rows means the current company has no such contact, which is
           ' reported as a failure.
           If Utility.DeleteRecord(DBdata, DBdataTran, "an_enti_cont", whereCampi, True) <= 0 Then
               Throw New Exception("er_EliminaContatto")
           End If

           Return True
       Catch caught As Exception
           Utility.LogRecord(caught, Login.Utente)
           Return False
       End Try
   End Function

#End Region

#Region " Dichiarazione di Esenzione "


   ''' <summary>
   ''' Copies the enumerator's current row, column by column, into a new DichiarazioneEsenzione.
   ''' Several names differ: ELEMENTO fills Intestatario, TIPOELEMENTO fills TipoIntestatario,
   ''' RILASCIATO fills RilasciatoDa and ASSOGGETTAMENTIFISCALI fills AssoggettamentoFiscale. The
   ''' caller must already have advanced the enumerator with MoveNext. If any assignment throws, the
   ''' error is logged and Nothing is returned instead of a partly filled object.
   ''' </summary>
   Private Function RiempiStrutturaDichiarazioneEsenzione(RigheDati As System.Collections.IEnumerator) As DichiarazioneEsenzione
       Try
           Return New DichiarazioneEsenzione With {
           .Inuse = RigheDati.Current("INUSE"),
           .UserInuse = RigheDati.Current("USERINUSE"),
           .PrgInuse = RigheDati.Current("PRGINUSE"),
           .PWData = RigheDati.Current("PWDATA"),
           .PWUtente = RigheDati.Current("PWUTENTE"),
           .PWProgramma = RigheDati.Current("PWPROGRAMMA"),
           .Stato = RigheDati.Current("STATO"),
           .AssoggettamentoFiscale = RigheDati.Current("ASSOGGETTAMENTIFISCALI"),
           .Codice = RigheDati.Current("CODICE"),
           .DataFine = RigheDati.Current("DATAFINE"),
           .DataInizio = RigheDati.Current("DATAINIZIO"),
           .Intestatario = RigheDati.Current("ELEMENTO"),
           .Nota = RigheDati.Current("NOTE"),
           .NumeroEsenzione = RigheDati.Current("NUMEROESENZIONE"),
           .Protocollo = RigheDati.Current("PROTOCOLLO"),
           .RilasciatoDa = RigheDati.Current("RILASCIATO"),
           .TipoIntestatario = RigheDati.Current("TIPOELEMENTO"),
           .ValorePlafond = RigheDati.Current("VALOREPLAFOND"),
           .ValoreUtilizzato = RigheDati.Current("VALOREUTILIZZATO"),
           .DataRilascio = RigheDati.Current("DATARILASCIO")
   }
       Catch caught As Exception
           Utility.LogRecord(caught, Login.Utente)
           Return Nothing
       End Try


   End Function

   ''' <summary>
   ''' Opens a connection without a transaction, delegates, and closes it. It returns Nothing on
   ''' error, so callers must distinguish Nothing (failure) from an empty list (no declarations).
   ''' </summary>
   Public Function PrelevaDichiarazioniEsenzioneElemento(Elemento As String) As ArrayList
       Dim DbSolaLettura As New Odbc.OdbcConnection
       Try
           DbSolaLettura.ConnectionString = Login.DBAziendaString
           DbSolaLettura.Open()

           Dim Arm As ArrayList = PrelevaDichiarazioniEsenzioneElemento(DbSolaLettura, Nothing, Elemento)

           DbSolaLettura.Close()
           Return Arm

       Catch ex As Exception
           Utility.LogRecord(ex, Login.Utente)
           Return Nothing

       Finally
           If DbSolaLettura.State <> ConnectionState.Closed Then DbSolaLettura.Close()

       End Try

   End Function

   ''' <summary>
   ''' Overload for a connection the caller already holds open, with no transaction.
   ''' </summary>
   Public Function PrelevaDichiarazioniEsenzioneElemento(ByRef DBdata As Odbc.OdbcConnection, Elemento As String) As ArrayList
       Try
           Return PrelevaDichiarazioniEsenzioneElemento(DBdata, Nothing, Elemento)
       Catch caught As Exception
           Utility.LogRecord(caught, Login.Utente)
           Return Nothing
       End Try
   End Function

   ''' <summary>
   ''' Loads every exemption declaration of Elemento that belongs to the current company or to no
   ''' company, with the latest DATAFINE first.
   ''' </summary>
   Public Function PrelevaDichiarazioniEsenzioneElemento(ByRef DBdata As Odbc.OdbcConnection,
                                                     ByRef DBdataTran As Odbc.OdbcTransaction, Elemento As String) As ArrayList
       Try

           Dim ArrDichiarazioniEsenzione As New ArrayList

           ' Rows with an empty or NULL DITTA are shared by all companies and come back alongside
           ' the current company's own rows.
           Dim SQLString As String = "SELECT * FROM an_enti_dicesen" _
               & " WHERE (DITTA='' OR DITTA IS NULL OR DITTA=?) AND ELEMENTO = ?" _
              & "  ORDER BY DATAFINE DESC"

           Dim deLEGGI As Odbc.OdbcCommand = Nothing
           ' The transaction is attached only when one is given, so the same read works on a bare
           ' connection or inside a caller's open transaction.
           If DBdataTran Is Nothing Then
               deLEGGI = New Odbc.OdbcCommand(SQLString, DBdata)
           Else
               deLEGGI = New Odbc.OdbcCommand(SQLString, DBdata, DBdataTran)
           End If
           ' ODBC placeholders are positional, so these values bind to the two "?" markers in the
           ' order they are added, not by name. Appending "" keeps Nothing from being sent as a
           ' value.
           deLEGGI.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
           deLEGGI.Parameters.AddWithValue("@ELEMENTO", Elemento & "")

           Dim da As New Odbc.OdbcDataAdapter(deLEGGI)
           Dim dt As New DataTable
           da.Fill(dt)

           Dim rec As IEnumerator = dt.Rows.GetEnumerator

           While rec.MoveNext
               ' A row that fails mapping adds Nothing to the list, so entries can be Nothing.
               ArrDichiarazioniEsenzione.Add(RiempiStrutturaDichiarazioneEsenzione(rec))
           End While


           Return ArrDichiarazioniEsenzione

       Catch caught As Exception
           Utility.LogRecord(caught, Login.Utente)
           Return Nothing
       End Try
   End Function

   ''' <summary>
   ''' A read-only wrapper like the list variant, here for a single declaration identified by
   ''' CODICE.
   ''' </summary>
   Public Function PrelevaDichiarazioneEsenzione(CodiceDichiarazione As Integer) As DichiarazioneEsenzione
       Dim DbSolaLettura As New Odbc.OdbcConnection
       Try
           DbSolaLettura.ConnectionString = Login.DBAziendaString
           DbSolaLettura.Open()

           Dim Stato As DichiarazioneEsenzione = PrelevaDichiarazioneEsenzione(DbSolaLettura, Nothing, CodiceDichiarazione)

           DbSolaLettura.Close()

           Return Stato

       Catch ex As Exception
           Utility.LogRecord(ex, Login.Utente)
           Return Nothing

       Finally
           If DbSolaLettura.State <> ConnectionState.Closed Then DbSolaLettura.Close()

       End Try

   End Function

   ''' <summary>
   ''' Overload for a caller's open connection, with no transaction.
   ''' </summary>
   Public Function PrelevaDichiarazioneEsenzione(ByRef DBdata As Odbc.OdbcConnection,
                                           CodiceDichiarazione As Integer) As DichiarazioneEsenzione
       Try
           Return PrelevaDichiarazioneEsenzione(DBdata, Nothing, CodiceDichiarazione)
       Catch caught As Exception
           Utility.LogRecord(caught, Login.Utente)
           Return Nothing
       End Try
   End Function

   ''' <summary>
   ''' Looks up one declaration by its CODICE. If no row matches, the freshly constructed empty
   ''' DichiarazioneEsenzione is returned, not Nothing. If several rows matched, the last one read
   ''' would win.
   ''' </summary>
   Public Function PrelevaDichiarazioneEsenzione(ByRef DBdata As Odbc.OdbcConnection,
                                            ByRef DBdataTran As Odbc.OdbcTransaction,
                                            CodiceDichiarazione As Integer) As DichiarazioneEsenzione
       Try

           Dim DichiarazioneEsenzione As New DichiarazioneEsenzione

           ' CodiceDichiarazione is an Integer, so it is inlined as a plain number with no quotes.
           Dim SQLString As String = "SELECT * FROM an_enti_dicesen" _
               & " WHERE CODICE=" & CodiceDichiarazione

           Dim deLEGGI As Odbc.OdbcCommand = Nothing
           If DBdataTran Is Nothing Then
               deLEGGI = New Odbc.OdbcCommand(SQLString, DBdata)
           Else
               deLEGGI = New Odbc.OdbcCommand(SQLString, DBdata, DBdataTran)
           End If

           Dim da As New Odbc.OdbcDataAdapter(deLEGGI)
           Dim dt As New DataTable
           da.Fill(dt)

           Dim rec As IEnumerator = dt.Rows.GetEnumerator

           While rec.MoveNext
               DichiarazioneEsenzione = RiempiStrutturaDichiarazioneEsenzione(rec)
           End While
           Return DichiarazioneEsenzione

       Catch caught As Exception
           Utility.LogRecord(caught, Login.Utente)
           Return Nothing
       End Try
   End Function

   ''' <summary>
   ''' Opens a read-only connection and forwards the element, date, value, causal code and cycle to
   ''' the overload that takes a transaction, passing Nothing for it. Nothing is returned on any
   ''' error.
   ''' </summary>
   Public Function RecuperaDichiarazioniEsenzioniDisponibili(CodiceElemento As String,
                                                             Data As Integer,
                                                             Valore As Decimal, CodCausale As String,
                                                             Ciclo As FunzioniAnagrafiche.TipoCausale) As ArrayList
       Dim DbSolaLettura As New Odbc.OdbcConnection
       Try
           DbSolaLettura.ConnectionString = Login.DBAziendaString
           DbSolaLettura.Open()

           Dim clas As ArrayList = RecuperaDichiarazioniEsenzioniDisponibili(DbSolaLettura, Nothing, CodiceElemento, Data, Valore, CodCausale, Ciclo)

           DbSolaLettura.Close()

           Return clas

       Catch ex As Exception
           Utility.LogRecord(ex, Login.Utente)
           Return Nothing

       Finally
           If DbSolaLettura.State <> ConnectionState.Closed Then DbSolaLettura.Close()

       End Try
   End Function

   ''' <summary>
   ''' Forwards to that same overload with no transaction, on a connection the caller keeps open and
   ''' closes.
   ''' </summary>
   Public Function RecuperaDichiarazioniEsenzioniDisponibili(ByRef DBdata As Odbc.OdbcConnection, CodiceElemento As String,
                                                             Data As Integer,
                                                             Valore As Decimal, CodCausale As String,
                                                             Ciclo As FunzioniAnagrafiche.TipoCausale) As ArrayList
       Try
           Return RecuperaDichiarazioniEsenzioniDisponibili(DBdata, Nothing, CodiceElemento, Data, Valore, CodCausale, Ciclo)
       Catch caught As Exception
           Utility.LogRecord(caught, Login.Utente)
           Return Nothing
       End Try
   End Function

#End Region


End Class
