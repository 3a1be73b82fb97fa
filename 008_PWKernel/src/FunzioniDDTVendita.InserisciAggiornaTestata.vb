' Creates, validates and updates sales delivery-note headers in dt_ddtven_head, each working on a
' caller-supplied ODBC connection and usually a transaction. Insertion builds one INSERT from the
' arguments and the Login session, then reads back the new key. Number checking runs through a
' chain of overloads that ends in one routine: it reads the numbering setup for the sale reason,
' rejects duplicates within the same year and can hand off to the transport-note check. The header
' update reads the rows and their packaging to recompute weights, parcels and volumes, then writes
' them back. Results come back as a key, a Boolean or a message code rather than as exceptions.
Imports System.Data.Odbc
Imports System.Globalization
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniDDTVendita

    ''' <summary>
    ''' Inserts a new header inside the caller's transaction and returns its CHIAVE, or -1 after
    ''' logging any failure, so callers must test for -1 and roll back themselves.
    ''' </summary>
    Private Function InserisciTestataDDTVendita_Dati( _
                            ByRef DBdata As OdbcConnection, _
                            ByRef DBdataTran As OdbcTransaction, _
                            ByVal NumeroDDT As String, _
                            ByVal DataDDT As Integer, _
                            ByVal Intestatario As String, _
                            ByVal ClienteFatturazione As String, _
                            ByVal IndirizzoAlternativo As String, _
                            ByVal CausaleVendita As String, _
                            ByVal ModalitaPagamento As String, _
                            ByVal Valuta As String, _
                            ByVal AspettoEsterioreDeiBeni1 As String, _
                            ByVal AspettoEsterioreDeiBeni2 As String, _
                            ByVal Magazzino As String, _
                            ByVal ModalitaConsegna As String, _
                            ByVal ModalitaSpedizione As String, _
                            ByVal TotaleColli As Integer, _
                            ByVal Pallet As Integer, _
                            ByVal DataOraSpedizione As Date, _
                            ByVal Vettore As String, _
                            ByVal Vettore2 As String, _
                            ByVal ContattoRifFatturazione As Integer, _
                            ByVal ContattoRifSpedizione As Integer, _
                            ByVal BancaAppoggio As String, _
                            ByVal OrigineMerce As String, _
                            ByVal DettagliRitiro As String, _
                            ByVal ScontoPagamento As Decimal, _
                            ByVal BancaCliente As String, _
                            ByVal TipoSped As String, _
                            ByVal PesoNetto As Decimal, _
                            ByVal PesoLordo As Decimal, _
                            ByVal PesoPallet As Decimal, _
                            ByVal TotaleVolume As Decimal, _
                            ByVal ColliSfusi As Integer, _
                            ByVal DataConsegnaReale As Date, _
                            ByVal TotaleVolumeTeorico As Decimal, _
                            ByVal Rotta As String,
                            ByVal BlkDDTInFat As TipoBloccoMov) As Integer
        Try

            ' The counter code depends on the sale reason, and an empty result aborts before
            ' anything is written.
            Dim CodContatore As String = recuperaCodiceContatore(DBdata, DBdataTran, CausaleVendita)
            If CodContatore = "" Then
                Throw New Exception("er_recuperaCodiceContatore")
            End If

            ' Values are a mix of inline literals and positional "?" markers; the nine markers are
            ' filled in order below, so adding a column means keeping the column list, the VALUES
            ' list and the AddWithValue calls in step.
            Dim Sql As String
            Sql = "INSERT INTO dt_ddtven_head (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,INTESTATARIO,NUMERODDT,"
            Sql = Sql & "DATADDT,CLIENTEFATTURAZIONE,STAMPATO,INVIATO,CAUSALE,INDIRIZZOALTERNATIVO,MODALITAPAGAMENTO,DATACONSEGNA,PESODERIVATO,PESONETTO,PESOLORDO,COLLI,PALLET,PESOPALLET,VALUTA,"
            Sql = Sql & "ASPETTOESTERIOREDEIBENI1,ASPETTOESTERIOREDEIBENI2,AVANZAMENTOFATTURAZIONE,VALOREFATTURAZIONE,DATAFATTURAZIONE,MAGAZZINO,"
            Sql = Sql & "MODALITACONSEGNA,MODALITASPEDIZIONE,DATAORASPEDIZIONE,VETTORE,VETTORE2,NONFATTFORZATO,CONTATTORIFFATTURAZIONE,CONTATTORIFSPEDIZIONE,BANCAAPPOGGIO,ORIGINEMERCE,DETTAGLIRITIRO,"
            Sql = Sql & "SCONTOPAGAMENTO,BANCACLIENTE,TIPOSPED,PREPARATOUSER,PREPARATODATA,USERCREAZIONE,DATACREAZIONE,TOTALEVOLUME,INVIATODOCVETTORE,COLLISFUSI,INVIATOFLUSSO,ANNO,CODCONTATORE,VETTCALC,DATACONSEGNAREALE,TOTALEVOLUMETEORICO,ROTTA,BLKDDTINFAT)"
            ' INUSE is 0 and USERINUSE takes the session ID (first parameter); that session ID is
            ' what the key lookup after the insert filters on.
            Sql = Sql & " VALUES(0,?,'',"
            Sql = Sql & "CURRENT_TIMESTAMP," & _
                        "?," & _
                        "?,"
            ' DITTA comes from the logged-in company and STATO starts empty, which is the "active"
            ' state the number check filters on.
            Sql = Sql & "'" & Utility.ValidateString(Login.Azienda) & "','',"
            'calcolo la chiave
            Sql = Sql & "(SELECT COALESCE(MAX(CHIAVE)+1, 1) FROM dt_ddtven_head AS NEWK),"
            ' A new header starts unprinted (STAMPATO 'false'), not sent (INVIATO 'N'), with
            ' DATACONSEGNA and PESODERIVATO at 0. Decimals are rounded to six places and commas
            ' turned into dots, so 12,5 under an Italian culture becomes the SQL literal 12.5.
            Sql = Sql & "'" & Utility.ValidateString(Intestatario) & "'," & _
                        "'" & Utility.ValidateString(NumeroDDT) & "'," & _
                        DataDDT & "," & _
                        "'" & Utility.ValidateString(ClienteFatturazione) & "'," & _
                        "'" & "false" & "'," & _
                        "'" & "N" & "'," & _
                        "'" & Utility.ValidateString(CausaleVendita) & "'," & _
                        "?,?," & _
                        "0," & _
                        "0," & _
                        Math.Round(PesoNetto, 6).ToString.Replace(",", ".") & "," & Math.Round(PesoLordo, 6).ToString.Replace(",", ".") & "," & TotaleColli & "," & Pallet & "," & Math.Round(PesoPallet, 6).ToString.Replace(",", ".") & "," & _
                        "?," & _
                        "'" & Utility.ValidateString(AspettoEsterioreDeiBeni1) & "','" & Utility.ValidateString(AspettoEsterioreDeiBeni2) & "'," & _
                        "'" & "N" & "',0,0," & _
                        "'" & Utility.ValidateString(Magazzino) & "'," & _
                        "'" & Utility.ValidateString(ModalitaConsegna) & "'," & _
                        "'" & Utility.ValidateString(ModalitaSpedizione) & "',"
            ' An unset Date equals Nothing (the minimum date) and is stored as NULL; any other
            ' value is written as an invariant-culture timestamp string.
            If DataOraSpedizione = Nothing Then Sql = Sql + "NULL," Else Sql = Sql + "'" & DataOraSpedizione.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "',"
            ' The "& """ on the bank and detail fields turns a Nothing string into an empty one
            ' before it is escaped.
            Sql = Sql + "'" & Utility.ValidateString(Vettore) & "'," & _
                        "'" & Utility.ValidateString(Vettore2) & "'," & _
                        0 & "," & _
                        ContattoRifFatturazione & "," & _
                        ContattoRifSpedizione & "," & _
                        "'" & Utility.ValidateString(BancaAppoggio & "") & "'," & _
                        "'" & Utility.ValidateString(OrigineMerce & "") & "'," & _
                        "'" & Utility.ValidateString(DettagliRitiro & "") & "'," & _
                        Math.Round(ScontoPagamento, 6).ToString.Replace(",", ".") & "," & _
                        "'" & Utility.ValidateString(BancaCliente & "") & "'," & _
                        "'" & Utility.ValidateString(TipoSped & "") & "'," & _
                        "?," & _
                        Date.Now.ToString("yyyyMMdd") & "," & _
                        "?," & _
                        "CURRENT_TIMESTAMP,"

            Sql = Sql & Math.Round(TotaleVolume, 6).ToString.Replace(",", ".") & ",0, " & ColliSfusi & "," & "0,"

            ' ANNO is the first four characters of DataDDT, so DataDDT must be an eight-digit
            ' yyyyMMdd integer or Substring throws and the insert fails with -1.
            Sql = Sql + DataDDT.ToString.Substring(0, 4) + ","
            ' CODCONTATORE takes the last parameter and VETTCALC starts at 0.
            Sql = Sql + "?," & 0 & ","

            If DataConsegnaReale = Nothing Then Sql = Sql + "NULL," Else Sql = Sql + "'" & DataConsegnaReale.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "',"

            Sql = Sql & Math.Round(TotaleVolumeTeorico, 6).ToString.Replace(",", ".") & ","

            Sql = Sql & "'" & Utility.ValidateString(Rotta) & "',"

            ' BlkDDTInFat is an enum, and concatenating it writes its numeric value.
            Sql = Sql & BlkDDTInFat
            Sql = Sql & ")"

            Dim DBCommand As New OdbcCommand(Sql, DBdata, DBdataTran)
            ' Parameter order must match the markers: session, user, program, alternative address,
            ' payment terms, currency, preparer, creator, counter code.
            DBCommand.Parameters.AddWithValue("?", Login.SessionID & "")
            DBCommand.Parameters.AddWithValue("?", Login.Utente & "")
            DBCommand.Parameters.AddWithValue("?", Login.ApplicazioneDelTab & "")
            DBCommand.Parameters.AddWithValue("?", IndirizzoAlternativo & "")
            DBCommand.Parameters.AddWithValue("?", ModalitaPagamento & "")
            DBCommand.Parameters.AddWithValue("?", Valuta & "")
            DBCommand.Parameters.AddWithValue("?", Login.Utente & "")
            DBCommand.Parameters.AddWithValue("?", Login.Utente & "")
            DBCommand.Parameters.AddWithValue("?", CodContatore & "")

            ' Exactly one inserted row is required; any other count is treated as a failure.
            If DBCommand.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_InserisciTestataDDTVendita")
            End If


            Dim Chiave As Integer = 1
            Dim StringaChiave As String

            ' The new key is read back as the highest CHIAVE whose USERINUSE equals this session
            ' ID, inside the same transaction, so it sees the row just inserted.
            Sql = "SELECT MAX(CHIAVE) FROM dt_ddtven_head WHERE USERINUSE = ?"
            DBCommand = New OdbcCommand(Sql, DBdata, DBdataTran)
            DBCommand.Parameters.AddWithValue("?", Login.SessionID & "")
            ' Appending "" turns a DBNull or Nothing scalar into an empty string; Chiave then
            ' keeps its default of 1.
            StringaChiave = DBCommand.ExecuteScalar & ""
            If StringaChiave <> "" Then
                Chiave = Integer.Parse(StringaChiave)
            End If

            Return Chiave

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Registers the printed delivery note as a PDF entry in the document archive, linked to header
    ''' kTestata, and returns False after logging if anything fails.
    ''' </summary>
    Private Function CreaTestataDDTVendita_ArchiviaDoc( _
                                    ByRef DBdata As OdbcConnection, _
                                    ByRef DBdataTran As OdbcTransaction, _
                                    ByVal kTestata As Integer, _
                                    ByVal tipoDoc As String, _
                                    ByVal numeroDoc As String, _
                                    ByVal dataDoc As String, _
                                    ByVal tipoRiferimento As String, _
                                    ByVal codeRiferimento As String, _
                                    ByVal EleIntestatario As String _
                                    ) As Boolean
        Try
            Dim chiaveNota As Integer = -1
            Dim estensione As String = "pdf"
            Dim oggettoArchivio As String = ""
            ' The archive subject is in Italian when the session language is IT or blank, and in
            ' English for any other language.
            If (Login.Lingua & "").ToUpper = "IT" OrElse (Login.Lingua & "").Trim = "" Then
                ' dataDoc must be exactly yyyyMMdd; ParseExact throws otherwise, and the catch
                ' turns that into a False return. The subject shows the date as dd/MM/yyyy.
                oggettoArchivio &= "DDT " & numeroDoc & " del " & Date.ParseExact(dataDoc, "yyyyMMdd", New DateTimeFormatInfo()).ToString("dd/MM/yyyy")
            Else
                oggettoArchivio &= "Delivery note " & numeroDoc & " date " & Date.ParseExact(dataDoc, "yyyyMMdd", New DateTimeFormatInfo()).ToString("dd/MM/yyyy")
            End If

            Dim iDoc As New FunzioniDocumentale(Login)
            ' chiaveNota -1 and the PWArchivio path type are passed with the current user and
            ' time; a result of zero or less counts as a failed insert.
            Dim resAInsert As Integer = iDoc.SalvaFile_insert(DBdata, DBdataTran, _
                                                        "",
                                                        kTestata, _
                                                        oggettoArchivio, _
                                                        tipoDoc, numeroDoc, _
                                                        tipoRiferimento, codeRiferimento, _
                                                        Login.Utente, chiaveNota, estensione, dataDoc, FunzioniDocumentale.TipoPercorso.PWArchivio, 0, EleIntestatario, Date.Now, 0)
            If resAInsert <= 0 Then
                Throw New Exception("er_SalvaFile_insert")
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection from the company connection string, runs the check without a
    ''' transaction and closes the connection in every case. It returns "" when the number is
    ''' acceptable, an "at_" code for a validation message, or "er_ControllaNumeroDDTVendita" on
    ''' error.
    ''' </summary>
    Public Function ControllaNumeroDDTVendita(ByVal NumeroDDT As String, _
                                              ByVal DataDDT As Integer, _
                                              ByVal CodiceCausale As String, _
                                              ByVal ChiaveDDT As Integer, _
                                              ByVal ControllaDDTTra As Boolean) As String
        Dim DBdata As New OdbcConnection

        Try

            'Apro il DB
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            'Effettuo la chiamata all'overload principale
            Dim nRet As String = ControllaNumeroDDTVendita(DBdata, NumeroDDT, DataDDT, CodiceCausale, ChiaveDDT, ControllaDDTTra)
            DBdata.Close()

            Return nRet
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "er_ControllaNumeroDDTVendita"
        Finally
            ' Closes the connection when an exception skipped the Close above.
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    'OVERLOAD SENZA TRANSAZIONE
    Public Function ControllaNumeroDDTVendita(ByRef DBdata As OdbcConnection, _
                                              ByVal NumeroDDT As String, _
                                              ByVal DataDDT As Integer, _
                                              ByVal CodiceCausale As String, _
                                              ByVal ChiaveDDT As Integer, _
                                              ByVal ControllaDDTTra As Boolean) As String

        Try
            'Effettuo la chiamata all'overload principale
            Dim nRet As String
            ' Passing Nothing as the transaction makes the main overload build its commands on the
            ' bare connection.
            nRet = ControllaNumeroDDTVendita(DBdata, Nothing, NumeroDDT, DataDDT, CodiceCausale, ChiaveDDT, ControllaDDTTra)

            Return nRet
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "er_ControllaNumeroDDTVendita"

        End Try
    End Function

    'OVERLOAD SENZA TRANSAZIONE PER CHI GIA HA L'OGGETTO CAUSALE
    Public Function ControllaNumeroDDTVendita(ByRef DBdata As OdbcConnection, _
                                              ByVal NumeroDDT As String, _
                                              ByVal DataDDT As Integer, _
                                              ByVal ObjCausale As FunzioniAnagrafiche.CausaleVendita, _
                                              ByVal ChiaveDDT As Integer, _
                                              ByVal ControllaDDTTra As Boolean) As String

        Try
            'Effettuo la chiamata all'overload principale
            Dim nRet As String
            ' Used when the caller already holds the sale-reason object, which avoids another
            ' registry lookup.
            nRet = ControllaNumeroDDTVendita(DBdata, Nothing, NumeroDDT, DataDDT, ObjCausale, ChiaveDDT, ControllaDDTTra)

            Return nRet
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "er_ControllaNumeroDDTVendita"

        End Try
    End Function

    'OVERLOAD CON TRANSAZIONE E CODICE CAUSALE
    Public Function ControllaNumeroDDTVendita(ByRef DBdata As OdbcConnection, _
                                              ByRef DBDataTran As OdbcTransaction, _
                                              ByVal NumeroDDT As String, _
                                              ByVal DataDDT As Integer, _
                                              ByVal CodiceCausale As String, _
                                              ByVal ChiaveDDT As Integer, _
                                              ByVal ControllaDDTTra As Boolean) As String

        Try
            'recupero la causale vendita
            Dim iAnagrafiche As New FunzioniAnagrafiche(Login)
            ' Loads the sale reason by code; an empty Codice means it was not found and becomes an
            ' error result.
            Dim objCausale As FunzioniAnagrafiche.CausaleVendita = iAnagrafiche.RecuperaCausaleVendita(DBdata, DBDataTran, CodiceCausale)
            If objCausale.Codice = "" Then Throw New Exception("er_RecuperaCausaleVendita_" & CodiceCausale)

            'Effettuo la chiamata all'overload principale
            Dim nRet As String
            nRet = ControllaNumeroDDTVendita(DBdata, DBDataTran, NumeroDDT, DataDDT, objCausale, ChiaveDDT, ControllaDDTTra)

            Return nRet
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "er_ControllaNumeroDDTVendita"

        End Try
    End Function

    'OVERLOAD PRINCIPALE
    Public Function ControllaNumeroDDTVendita(ByRef DBdata As OdbcConnection, _
                                              ByRef DBDataTran As OdbcTransaction, _
                                              ByVal NumeroDDT As String, _
                                              ByVal DataDDT As Integer, _
                                              ByVal ObjCausale As FunzioniAnagrafiche.CausaleVendita, _
                                              ByVal ChiaveDDT As Integer, _
                                              ByVal ControllaDDTTra As Boolean) As String

        ' Main check: returns "" when the number is valid or not needed, "at_numeroddt" when a
        ' number is required but missing, "at_numeroddtnonunivoco" for a duplicate, the transport
        ' check's result when that applies, or the er_ code on exception.
        Try

            Dim iPegasoWeb As New FunzioniPegasoWeb(Login)
            ' Only the first entry of the returned numbering configuration is used, and it must
            ' hold at least one counter setting.
            Dim hashConfCodici As Hashtable = iPegasoWeb.recuperaConfNumDocDaCausale(DBdata, DBDataTran, "DDTVEN", FunzioniAnagrafiche.TipoCausale.Vendita, ObjCausale.TipoCausale, ObjCausale.Codice)
            If hashConfCodici.Count <= 0 Then Throw New Exception("er_hashConfNumDoc_DDTVEN")

            Dim listConfCodici As ArrayList = hashConfCodici.Values(0)
            If listConfCodici.Count <= 0 Then Throw New Exception("er_listConfNumDoc_DDTVEN")

            Dim estraiNumDdt As Boolean = True
            Dim codConfNumDocDDT As String = ""
            ' If any counter is of the hidden-automatic type, the loop stops on it and no number
            ' is required. Otherwise codConfNumDocDDT ends as the code of the last setting and is
            ' used later for the transport cross-check.
            For Each valueConfCodiciSoggetto As FunzioniPegasoWeb.confCodici In listConfCodici
                codConfNumDocDDT = valueConfCodiciSoggetto.codice
                If valueConfCodiciSoggetto.tipoContatore = FunzioniPegasoWeb.tipoContatoreConfCod.autoNascosto Then
                    estraiNumDdt = False
                    Exit For
                End If
            Next

            ' With a hidden-automatic counter and no number supplied, all checks are skipped and
            ' "" is returned. A supplied number is always checked.
            If NumeroDDT <> "" OrElse estraiNumDdt = True Then
                If NumeroDDT = "" Then Return "at_numeroddt"

                'Verifico che il numero documento non sia doppio
                Dim Sql As String = "Select NUMERODDT FROM dt_ddtven_head"
                ' Only active rows (empty or NULL STATO) of this company or of no company count as
                ' duplicates.
                Sql &= " WHERE (DITTA Is NULL Or DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='')"
                Sql &= " AND NUMERODDT=?"
                ' Uniqueness is per calendar year: the year of DATADDT is compared with the first
                ' four digits of DataDDT.
                Sql &= " AND YEAR(" & Utility.SQL_IntToDate("DATADDT") & ") = " & DataDDT.ToString.Substring(0, 4)
                ' ChiaveDDT <> Nothing is true for any non-zero key, so when an existing header is
                ' re-checked its own row is excluded. A key of 0 means a new document with no
                ' exclusion.
                If ChiaveDDT <> Nothing Then
                    Sql &= " AND CHIAVE<>" & ChiaveDDT
                End If

                Dim DBCommand As OdbcCommand = Nothing
                If Not DBDataTran Is Nothing Then
                    DBCommand = New OdbcCommand(Sql, DBdata, DBDataTran)
                Else
                    DBCommand = New OdbcCommand(Sql, DBdata)
                End If
                DBCommand.Parameters.AddWithValue("?", Login.Azienda & "")
                DBCommand.Parameters.AddWithValue("?", NumeroDDT)
                ' Any non-empty NUMERODDT found means the number is already taken.
                If (DBCommand.ExecuteScalar & "").Trim <> "" Then
                    Return "at_numeroddtnonunivoco"
                End If

                'Verifico che non ci sia un DDT trasporto con lo stesso numero
                If ControllaDDTTra Then
                    ' Counts accounting reasons whose DDTTRA points to this numbering code,
                    ' meaning sales and transport notes share it.
                    Sql = "SELECT count(*) FROM pw_causcont WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='')"
                    Sql = Sql & " AND DDTTRA=?"

                    If Not DBDataTran Is Nothing Then
                        DBCommand = New OdbcCommand(Sql, DBdata, DBDataTran)
                    Else
                        DBCommand = New OdbcCommand(Sql, DBdata)
                    End If
                    DBCommand.Parameters.AddWithValue("?", Login.Azienda & "")
                    DBCommand.Parameters.AddWithValue("?", codConfNumDocDDT & "")
                    Dim res As Object = DBCommand.ExecuteScalar
                    ' When such a reason exists, the result of the transport-note check becomes
                    ' this method's result. It is called with the last flag False so it does not
                    ' check sales notes in turn.
                    If res IsNot DBNull.Value AndAlso res IsNot Nothing AndAlso Integer.Parse(res) > 0 Then
                        Dim iDDTT As New FunzioniDDTTrasporto(Login)

                        Return iDDTT.ControllaNumeroDDTTrasporto(DBdata, DBDataTran, NumeroDDT, DataDDT, ObjCausale, ChiaveDDT, False)
                    End If

                End If

            End If

            Return ""
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "er_ControllaNumeroDDTVendita"
        End Try
    End Function

    ''' <summary>
    ''' Opens a connection and a transaction, runs the update overload and commits only if it
    ''' succeeds. Otherwise it rolls back, logs the error and returns False.
    ''' </summary>
    Public Function AggiornaTestataDDTVendita(ByVal Chiave As Integer, ByVal RicalcolaAutoPesiColli As Boolean, ByVal aggFlagStampato As Boolean) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try

            'Apro i DB
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            'apro la transazione
            DBDataTran = DBData.BeginTransaction

            If Not AggiornaTestataDDTVendita(DBData, DBDataTran, Chiave, RicalcolaAutoPesiColli, aggFlagStampato) Then
                Throw New Exception("er_AggiornaTestataDDTVendita")
            End If

            'esito posistivo
            DBDataTran.Commit()
            DBData.Close()

            Return True

        Catch ex As Exception
            ' DBDataTran is still Nothing if opening the connection or the transaction failed, so
            ' rollback is skipped.
            If Not DBDataTran Is Nothing Then
                DBDataTran.Rollback()
            End If

            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Recomputes totals from the current rows and writes them to the header, then invalidates
    ''' archived prints and dependent calculations when needed. It returns False after logging on
    ''' any failure and never commits, leaving that to the caller.
    ''' </summary>
    Public Function AggiornaTestataDDTVendita(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveDDT As Integer, ByVal RicalcolaAutoPesiColli As Boolean, ByVal aggFlagStampato As Boolean) As Boolean
        Try
            Dim iProd As New FunzioniProdotti(Login)
            Dim iPackingList As New FunzioniPackingList(Login)

            Dim objTestata As TestataDDTVendita = RecuperaTestataDDTVendita(DBdata, DBdataTran, ChiaveDDT)
            ' A key of zero or less in the returned header means it was not found.
            If objTestata.Chiave <= 0 Then
                Throw New Exception("er_RecuperaTestataDDTVendita")
            End If

            Dim PesoNetto As Decimal = 0
            Dim PesoLordo As Decimal = 0
            Dim Colli As Decimal = 0
            ' The delivery date starts from the header's value and is raised to the latest
            ' row-requested date in the loop below.
            Dim dataConsegna As Integer = objTestata.DataConsegna
            Dim VolumeTeorico As Decimal = 0
            Dim arrRighe As ArrayList = RecuperaRigheDDTVendita(DBdata, DBdataTran, ChiaveDDT, "", False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox, "", 0, "")
            Dim objProd As FunzioniProdotti.Prodotto = Nothing
            Dim hasCache As New Hashtable
            Dim imballi As ArrayList = Nothing
            Dim objProdImball As FunzioniProdotti.Prodotto = Nothing
            Dim pesoUnitImball As Decimal = 0
            ' Row weight counts toward both net and gross weight. Packaging weight is added only
            ' to gross weight. Example: a row weighing 10 with 2 parcels and 3 packages at unit
            ' weight 0.5 gives net 10, gross 11.5 and 2 parcels.
            For Each objRiga As RigaDDT In arrRighe
                PesoNetto += objRiga.Peso
                PesoLordo += objRiga.Peso
                Colli += objRiga.Colli

                'calcolo del volume teorico
                If (objRiga.Prodotto & "").Trim() <> "" AndAlso objRiga.TipoRiga = TipoRigaCicloAttivo.Prodotto Then
                    If hasCache.ContainsKey((objRiga.Prodotto & "").Trim) Then
                        objProd = hasCache((objRiga.Prodotto & "").Trim)
                    Else
                        objProd = iProd.PrelevaProdotto(DBdata, DBdataTran, (objRiga.Prodotto & "").Trim, False, False)
                        hasCache.Add((objRiga.Prodotto & "").Trim, objProd)
                    End If

                    If (objProd.Codice & "").Trim <> "" Then
                        VolumeTeorico += (objProd.Volume * objRiga.Quantita)
                    End If
                End If

                ' Packaging lines with an empty component code are skipped, but a component that
                ' cannot be loaded aborts the update.
                imballi = RecuperaImballiRigaDDT(DBdata, DBdataTran, objRiga.Chiave)
                For Each objImballo As ImballoRigaDDT In imballi
                    If (objImballo.CodiceComponente & "").Trim() <> "" Then
                        objProdImball = iProd.PrelevaProdotto(DBdata, DBdataTran, objImballo.CodiceComponente, False, False)
                        If (objProdImball.Codice & "").Trim() = "" Then
                            Throw New Exception("er_PrelevaProdotto")
                        End If
                        ' The component weight is converted from its own weight unit before it is
                        ' multiplied by the package count. Its volume is added unconverted: 3
                        ' packages of volume 0.1 add 0.3.
                        pesoUnitImball = Utility.ConversionePesoProdotti(DBdata, DBdataTran, objProdImball.UnitaMisuraPeso, objProdImball.Peso)
                        PesoLordo += (objImballo.QuantitaImballi * pesoUnitImball)
                        VolumeTeorico += (objImballo.QuantitaImballi * objProdImball.Volume)
                    End If
                Next

                ' Dates are yyyyMMdd integers, so a plain integer comparison keeps the latest one.
                If dataConsegna < objRiga.DataConsegnaRichiesta Then dataConsegna = objRiga.DataConsegnaRichiesta
            Next

            Dim Sql As String
            Sql = "UPDATE dt_ddtven_head"
            Sql = Sql & " SET PWDATA=CURRENT_TIMESTAMP,"
            Sql = Sql & " PWUTENTE=?,"
            ' DATACONSEGNA is always rewritten. Weights and parcels change only when automatic
            ' recalculation is requested, and PESODERIVATO then gets the net weight.
            Sql = Sql & " DATACONSEGNA=" & dataConsegna & ","
            If RicalcolaAutoPesiColli Then
                Sql = Sql & " PESODERIVATO=" & PesoNetto.ToString.Replace(",", ".") & ","
                Sql = Sql & " PESONETTO=" & PesoNetto.ToString.Replace(",", ".") & ","
                Sql = Sql & " PESOLORDO=" & PesoLordo.ToString.Replace(",", ".") & ","
                Sql = Sql & " COLLI=" & Colli.ToString.Replace(",", ".") & ","
            End If

            ' When a packing list exists for this note, TOTALEVOLUMETEORICO is left unchanged and
            ' the computed volume is not written to it.
            Dim tblPL As FunzioniPackingList.TestataPackingList = iPackingList.RecuperaPackingListDaChiaveDDT(DBdata, DBdataTran, ChiaveDDT, TipoDDT.DDTVendita)
            If tblPL.Chiave <= 0 Then
                Sql = Sql & " TOTALEVOLUMETEORICO=" & VolumeTeorico.ToString.Replace(",", ".") & ","
            End If

            ' TOTALEVOLUME follows the new theoretical volume only while the stored actual and
            ' theoretical volumes are equal; an actual volume that differs is kept.
            If objTestata.TotaleVolume = objTestata.TotaleVolumeTeorico Then
                Sql = Sql & " TOTALEVOLUME=" & VolumeTeorico.ToString.Replace(",", ".") & ","
            End If

            ' Resetting STAMPATO to 'false' marks the note as needing a new print.
            If aggFlagStampato Then
                Sql += " STAMPATO='false',"
            End If

            ' PWPROGRAMMA comes last without a trailing comma, so every optional clause above must
            ' end with one.
            Sql = Sql & " PWPROGRAMMA=?"

            Sql = Sql & " WHERE CHIAVE=" & ChiaveDDT

            Dim DBCommand As New OdbcCommand(Sql, DBdata, DBdataTran)
            DBCommand.Parameters.AddWithValue("?", Login.Utente & "")
            DBCommand.Parameters.AddWithValue("?", Login.ApplicazioneDelTab & "")

            ' Exactly one row must be updated, or the whole operation fails.
            If DBCommand.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_AggiornaTestataDDTVendita")
            End If

            'se lo aggiorno devo settare obsoleto il precedente documento
            If aggFlagStampato AndAlso objTestata.Stampato Then
                Dim iDocumentale As New FunzioniDocumentale(Login)
                If Not iDocumentale.SettaObsoletoTutteVersioni(DBdata, DBdataTran, "DDTVENDITA", ChiaveDDT) Then
                    Throw New Exception("er_SettaObsoletoTutteVersioni_" & ChiaveDDT)
                End If
            End If

            ' Comparing with the values read before the update; the computed gross weight is used
            ' here even when automatic recalculation was off, so it may differ from what was
            ' stored.
            If objTestata.PesoLordo <> PesoLordo OrElse objTestata.TotaleVolumeTeorico <> VolumeTeorico Then
                ' ADR recalculation runs only when the product-management parameter A_PRODOTTI_ADR
                ' is present, non-blank and parses as True. A value Boolean.Parse rejects throws
                ' and fails the update.
                Dim arrPW As Dictionary(Of String, String) = Utility.GetParameters("GestioneProdotti", "", True)
                Dim abilitazioneAdr As Boolean
                If arrPW.ContainsKey("A_PRODOTTI_ADR") AndAlso (arrPW("A_PRODOTTI_ADR") & "").Trim() <> "" Then
                    abilitazioneAdr = Boolean.Parse(arrPW("A_PRODOTTI_ADR"))
                Else
                    abilitazioneAdr = False
                End If

                If abilitazioneAdr Then
                    If Not RicalcolaAdrDDT(DBdata, DBdataTran, objTestata.Chiave) Then
                        Throw New Exception("er_RicalcolaAdrDDT_" & objTestata.Chiave)
                    End If
                End If

                ' A carrier that had been calculated is marked as not calculated, since the weight
                ' or volume it relied on has changed.
                If objTestata.VettCalc = VettoreCalcolato.Si Then
                    If Not AggiornaCalcoloVettore(DBdata, DBdataTran, objTestata.Chiave, VettoreCalcolato.No) Then
                        Throw New Exception("er_AggiornaCalcoloVettore_" & objTestata.Chiave)
                    End If
                End If
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

End Class
