' Helpers for the e-commerce web service. They detect whether incoming customer and address data
' differ from the ERP records, and build the Basic or Bearer header that outgoing HttpClient calls
' use. They authenticate incoming callers in one of two ways: a pair of AES-encrypted timestamps,
' or a Basic credential. They also query the order request queue and the order header table to
' decide whether an order or payment is already queued or registered, and they validate shipping
' data. Most methods catch their own exceptions, log them and return a fallback value (False,
' empty string or -1), and many also send a notification mail outside debug mode;
' CheckEsistenzaOrdine and CheckPresenzaPagamento rethrow after logging, and RecuperaOrdineInCoda
' has no handler at all. The credential fields below are shared state that the authentication and
' header methods read.
Imports System.ServiceModel
Imports System.ServiceModel.Description
Imports System.ServiceModel.Web
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Imports System.Data
Imports PWKernel
Imports TelnoVanWS.eCommerce
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Bson
Imports System.Security.Cryptography
Imports Newtonsoft
Imports System.Net.Http
Imports System.Net.Http.Headers

Partial Public Class eCommerce
#Region "Constants"

    ''' <summary>
    ''' Together with SharedSecret, this forms the Basic credential that CheckAuthenticationTrasgo
    ''' expects from incoming callers, encoded as UTF-8 "Username:SharedSecret" and then Base64.
    ''' </summary>
    Dim Username As String
    ''' <summary>
    ''' This is the AES key text for the first timestamp in CheckAuthentication. Only its first 16
    ''' characters become key bytes, so a shorter value makes decryption fail.
    ''' </summary>
    Dim Password As String
    ''' <summary>
    ''' SharedSecret is used twice: it is the AES key text for the second timestamp, and it is the
    ''' password half of the incoming Basic credential.
    ''' </summary>
    Dim SharedSecret As String
    ''' <summary>
    ''' UserTrasgo and PassTrasgo are used only for outgoing requests, where
    ''' AggiungiHeaderARichiesta encodes them into the Basic header. Incoming checks use Username
    ''' and SharedSecret instead.
    ''' </summary>
    Dim UserTrasgo As String
    Dim PassTrasgo As String

#End Region

#Region "Functions"

    ''' <summary>
    ''' Returns True as soon as the name, surname or tax number differs. RagioneSociale is split on
    ''' single spaces: "Alpha Beta Gamma" gives name "Alpha" and surname "Beta", and every word
    ''' after the second is ignored.
    ''' </summary>
    Private Function VerificaInfoDiverseCliente(ObjCliente As PWKernel.FunzioniElementi.AnagraficaElementi, ClienteMagento As Nominee) As Boolean
        Try
            If ClienteMagento.Name <> ObjCliente.RagioneSociale.Split(" ")(0) Then
                Return True
            End If

            ' A one-word RagioneSociale gives an expected surname of "". Because the split is on
            ' single spaces, a double space such as "Alpha  Beta" also gives an empty second
            ' entry.
            If ClienteMagento.Surname <> If(ObjCliente.RagioneSociale.Split(" ").Length > 1, ObjCliente.RagioneSociale.Split(" ")(1), "") Then
                Return True
            End If

            ' The incoming tax number matches if it equals either the VAT number or the fiscal
            ' code. Only a value that differs from both counts as a difference.
            If ClienteMagento.TAX_VATNumber <> ObjCliente.PartitaIVA Then
                If ClienteMagento.TAX_VATNumber <> ObjCliente.CodiceFiscale Then
                    Return True
                End If
            End If

            Return False
        Catch ex As Exception
            If Not IsDebug Then
                'invio una mail all'utente amministratore
                Utility.SendMail("notify@company.example", "support@vendor.example", "", "", Login.SMTP, Login.SMTPUser,
                                 Login.SMTPPassword, Login.SMTPPort, Login.SMTPSSL, ex.Message, True, "Errore WebService ECommerce")
            End If
            'registro l'errore nel file di log
            Utility.LogRecord(ex, "WebService")

            ' An exception during the comparison is reported as "no difference" after logging, so
            ' a failed check leaves the existing record untouched.
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Compares the fields one at a time and returns True at the first mismatch. Email and Nazione
    ''' come in as separate arguments because they are not read from the incoming address object.
    ''' </summary>
    Private Function VerificaInfoDiverseIndirizzo(ObjIndirizzo As PWKernel.FunzioniElementi.AnagraficaIndirizzo,
                                                  IndirizzoMagento As Address,
                                                  Email As String, Nazione As Integer, IsFatturazione As Boolean) As Boolean
        Try
            If IndirizzoMagento.Address <> ObjIndirizzo.Via Then
                Return True
            End If
            If IndirizzoMagento.City <> ObjIndirizzo.Localita Then
                Return True
            End If
            ' A billing address must carry Predefinito "S" and a shipping address must not. If
            ' only the default flag is wrong, the address still counts as different.
            If IsFatturazione Then
                If ObjIndirizzo.Predefinito <> "S" Then
                    Return True
                End If
            Else
                If ObjIndirizzo.Predefinito = "S" Then
                    Return True
                End If
            End If
            If Email <> ObjIndirizzo.EMail Then
                Return True
            End If
            If Nazione <> ObjIndirizzo.Nazione Then
                Return True
            End If
            If IndirizzoMagento.Phone <> ObjIndirizzo.Telefono Then
                Return True
            End If
            If IndirizzoMagento.Province <> ObjIndirizzo.Provincia Then
                Return True
            End If
            If IndirizzoMagento.ZipCode <> ObjIndirizzo.CAP Then
                Return True
            End If

            Return False
        Catch ex As Exception
            If Not IsDebug Then
                'invio una mail all'utente amministratore
                Utility.SendMail("notify@company.example", "support@vendor.example", "", "", Login.SMTP, Login.SMTPUser,
                                 Login.SMTPPassword, Login.SMTPPort, Login.SMTPSSL, ex.Message, True, "Errore WebService ECommerce")
            End If
            'registro l'errore nel file di log
            Utility.LogRecord(ex, "WebService")

            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds an HTTP Basic header from UTF-8 "UserTrasgo:PassTrasgo" encoded as Base64. For
    ''' example, user "u" and password "p" give "u:p" and then "dTpw". The header is set on
    ''' DefaultRequestHeaders, so every later request on the same client carries it.
    ''' </summary>
    Private Sub AggiungiHeaderARichiesta(ByRef client As HttpClient)
        Try
            'Seguono le varie operazioni da effettuare per generare l'header di autenticazione di base HTTP
            Dim byteArray() As Byte = Encoding.UTF8.GetBytes(UserTrasgo + ":" + PassTrasgo)
            Dim credentials As String = Convert.ToBase64String(byteArray)
            ' Clearing Accept drops any accept types left on a reused client. Assigning
            ' Authorization replaces any earlier scheme instead of adding a second one.
            client.DefaultRequestHeaders.Accept.Clear()

            client.DefaultRequestHeaders.Authorization =
              New System.Net.Http.Headers.AuthenticationHeaderValue("Basic", credentials)
        Catch ex As Exception
            If Not IsDebug Then
                'invio una mail all'utente amministratore
                Utility.SendMail("notify@company.example", "support@vendor.example", "", "", Login.SMTP, Login.SMTPUser,
                                 Login.SMTPPassword, Login.SMTPPort, Login.SMTPSSL, ex.Message, True, "Errore WebService ECommerce")
            End If
            'registro l'errore nel file di log
            Utility.LogRecord(ex, "WebService")
        End Try
    End Sub

    ''' <summary>
    ''' The Bearer variant: the token is placed into the header exactly as given, with no encoding
    ''' or trimming.
    ''' </summary>
    Private Sub AggiungiHeaderMagentoARichiesta(ByRef client As HttpClient, ByVal token As String)
        Try
            client.DefaultRequestHeaders.Accept.Clear()

            client.DefaultRequestHeaders.Authorization =
              New System.Net.Http.Headers.AuthenticationHeaderValue("Bearer", token)
        Catch ex As Exception
            If Not IsDebug Then
                'invio una mail all'utente amministratore
                Utility.SendMail("notify@company.example", "support@vendor.example", "", "", Login.SMTP, Login.SMTPUser,
                                 Login.SMTPPassword, Login.SMTPPort, Login.SMTPSSL, ex.Message, True, "Errore WebService ECommerce")
            End If
            'registro l'errore nel file di log
            Utility.LogRecord(ex, "WebService")
        End Try
    End Sub

    ''' <summary>
    ''' A request passes only if both timestamps decrypt, each with its own key, to the same
    ''' non-blank string. That string must parse in the exact format, and the time must be no more
    ''' than one minute old. In debug mode every check is skipped. Any failure is logged and gives
    ''' False, and no mail is sent from this method.
    ''' </summary>
    Private Function CheckAuthentication(CryptedTimeStamp1 As String, CryptedTimeStamp2 As String) As Boolean
        Try
            If (IsDebug) Then
                Return True
            End If
            'leggo il timestamp criptato e-commerce e convalido con la password autorizzata
            CryptedTimeStamp1 = AES_Decrypt(CryptedTimeStamp1, Password)
            ' AES_Decrypt returns "" on any failure, so a blank result here means the first key
            ' did not decrypt the value.
            If ((CryptedTimeStamp1 & "").Trim = "") Then
                'ritorno che il controllo non è andato a buon fine
                Throw New Exception("er_AES_Decrypt_round1")
            End If
            'leggo il timestamp magento criptato e-commerce e convalido con la password condivisa
            CryptedTimeStamp2 = AES_Decrypt(CryptedTimeStamp2, SharedSecret)
            If ((CryptedTimeStamp2 & "").Trim = "") Then
                'ritorno che il controllo non è andato a buon fine
                Throw New Exception("er_AES_Decrypt_round2")
            End If
            ' Matching plaintexts show that the caller encrypted the same value with both keys.
            If (CryptedTimeStamp1 = CryptedTimeStamp2) Then
                'i due timestamp sono uguali
                '    quindi converto la stringa nel formato originale
                Dim TimeStamp As New DateTime()
                ' The format requires a literal T, three-digit milliseconds and a literal Z. A
                ' value without milliseconds fails the parse. The parsed value is not marked as
                ' UTC but is compared against UtcNow, so it is read as UTC.
                If (Not DateTime.TryParseExact(CryptedTimeStamp2, "yyyy-MM-dd'T'HH:mm:ss.fff'Z'", New Globalization.DateTimeFormatInfo, Globalization.DateTimeStyles.None, TimeStamp)) Then
                    Throw New Exception("er_timestampconfertion_" + CryptedTimeStamp2)
                End If
                '     e controllo che il timestamp sia al massimo vecchio di 60 secondi
                If (DateTime.Compare(TimeStamp.AddMinutes(1), System.DateTime.UtcNow) < 0) Then
                    Throw New Exception("er_timestamp_too_old_" + CryptedTimeStamp1)
                End If
                Return True
            Else
                'ritorno che il controllo non è andato a buon fine
                Return False
            End If
        Catch ex As Exception
            'registro l'errore nel file di log
            Utility.LogRecord(ex, "WebService")
            'ritorno che il controllo non è andato a buon fine
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Splits the header object into scheme and parameter and passes them to the string overload. A
    ''' Nothing header throws inside the Try block and ends as False.
    ''' </summary>
    Private Function CheckAuthenticationTrasgo(userpwd As AuthenticationHeaderValue) As Boolean
        Try
            Return CheckAuthenticationTrasgo(userpwd.Scheme, userpwd.Parameter)
        Catch ex As Exception
            If Not IsDebug Then
                'invio una mail all'utente amministratore
                Utility.SendMail("notify@company.example", "support@vendor.example", "", "", Login.SMTP, Login.SMTPUser,
                                 Login.SMTPPassword, Login.SMTPPort, Login.SMTPSSL, ex.Message, True, "Errore WebService ECommerce")
            End If
            'registro l'errore nel file di log
            Utility.LogRecord(ex, "WebService")

            Return False
        End Try
    End Function

    ''' <summary>
    ''' Parses raw header text of the form "Scheme Parameter". "Basic dTpw" gives "Basic" and
    ''' "dTpw". Text with no space leaves both parts empty, so the check fails unless debug mode is
    ''' on. Tokens after the second are ignored.
    ''' </summary>
    Private Function CheckAuthenticationTrasgo(userpwd As String) As Boolean
        Try
            'effettuo il controllo di autenticazione
            Dim Scheme As String = ""
            Dim Parameter As String = ""
            If Not (userpwd & "").Trim = "" Then
                If (userpwd.IndexOf(" ") <> -1) Then
                    Scheme = (userpwd.Split(" ")(0) & "").Trim
                    Parameter = (userpwd.Split(" ")(1) & "").Trim
                End If
            End If
            Return CheckAuthenticationTrasgo(Scheme, Parameter)
        Catch ex As Exception
            If Not IsDebug Then
                'invio una mail all'utente amministratore
                Utility.SendMail("notify@company.example", "support@vendor.example", "", "", Login.SMTP, Login.SMTPUser,
                                 Login.SMTPPassword, Login.SMTPPort, Login.SMTPSSL, ex.Message, True, "Errore WebService ECommerce")
            End If
            'registro l'errore nel file di log
            Utility.LogRecord(ex, "WebService")

            Return False
        End Try
    End Function
    ''' <summary>
    ''' The scheme must be exactly "Basic" after trimming, and the comparison is case-sensitive. The
    ''' parameter must equal Base64 of UTF-8 "Username:SharedSecret". A mismatch throws a coded
    ''' message, which is mailed and logged before the method returns False.
    ''' </summary>
    Private Function CheckAuthenticationTrasgo(scheme As String, userpwd As String) As Boolean
        Try
            If (IsDebug) Then
                Return True
            End If
            If ((scheme & "").Trim <> "Basic") Then
                Throw New Exception("er_Scheme_" & scheme)
            End If
            Dim byteArray() As Byte = Encoding.UTF8.GetBytes(Username + ":" + SharedSecret)
            Dim credentials As String = Convert.ToBase64String(byteArray)

            If ((userpwd & "").Trim <> (credentials & "").Trim) Then
                Throw New Exception("er_Parameter")
            End If

            Return True
        Catch ex As Exception
            If Not IsDebug Then
                'invio una mail all'utente amministratore
                Utility.SendMail("notify@company.example", "support@vendor.example", "", "", Login.SMTP, Login.SMTPUser,
                                 Login.SMTPPassword, Login.SMTPPort, Login.SMTPSSL, ex.Message, True, "Errore WebService ECommerce")
            End If
            'registro l'errore nel file di log
            Utility.LogRecord(ex, "WebService")

            Return False
        End Try
    End Function

    ''' <summary>
    ''' The key is the ASCII bytes of the first 16 characters of pass, which makes a 128-bit key.
    ''' Encryption uses ECB mode with the provider's default padding. The input is encoded as ASCII,
    ''' so characters outside ASCII do not round-trip. The output is Base64, and any failure gives
    ''' "".
    ''' </summary>
    Private Function AES_Encrypt(ByVal input As String, ByVal pass As String) As String

        Dim AES As New RijndaelManaged
        Dim MD5 As New MD5CryptoServiceProvider
        Try
            Dim tmp(15) As Byte
            ' A pass shorter than 16 characters makes Substring throw, and the method returns "".
            Dim bpass() As Byte = System.Text.Encoding.ASCII.GetBytes(pass.Substring(0, 16))
            Array.Copy(bpass, 0, tmp, 0, 16)
            AES.Key = tmp
            AES.Mode = CipherMode.ECB
            Dim DESEncrypter As ICryptoTransform = AES.CreateEncryptor
            Dim Buffer As Byte() = System.Text.Encoding.ASCII.GetBytes(input)
            Return Convert.ToBase64String(DESEncrypter.TransformFinalBlock(Buffer, 0, Buffer.Length))
        Catch ex As Exception
            If Not IsDebug Then
                'invio una mail all'utente amministratore
                Utility.SendMail("notify@company.example", "support@vendor.example", "", "", Login.SMTP, Login.SMTPUser,
                                 Login.SMTPPassword, Login.SMTPPort, Login.SMTPSSL, ex.Message, True, "Errore WebService ECommerce")
            End If
            'registro l'errore nel file di log
            Utility.LogRecord(ex, "WebService")

            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Mirrors AES_Encrypt with the same key derivation and mode. The input must be valid Base64.
    ''' Bad Base64, a short key or a padding failure each throws inside the Try block and yields "",
    ''' which is the blank value that CheckAuthentication tests for.
    ''' </summary>
    Private Function AES_Decrypt(ByVal input As String, ByVal pass As String) As String
        Dim AES As New RijndaelManaged
        Dim MD5 As New MD5CryptoServiceProvider
        Try
            Dim tmp(15) As Byte
            Dim bpass() As Byte = System.Text.Encoding.ASCII.GetBytes(pass.Substring(0, 16))
            Array.Copy(bpass, 0, tmp, 0, 16)
            AES.Key = tmp
            AES.Mode = CipherMode.ECB
            Dim DESDecrypter As ICryptoTransform = AES.CreateDecryptor
            Dim Buffer As Byte() = Convert.FromBase64String(input)
            Return System.Text.Encoding.ASCII.GetString(DESDecrypter.TransformFinalBlock(Buffer, 0, Buffer.Length))
        Catch ex As Exception
            If Not IsDebug Then
                'invio una mail all'utente amministratore
                Utility.SendMail("notify@company.example", "support@vendor.example", "", "", Login.SMTP, Login.SMTPUser,
                                 Login.SMTPPassword, Login.SMTPPort, Login.SMTPSSL, ex.Message, True, "Errore WebService ECommerce")
            End If
            'registro l'errore nel file di log
            Utility.LogRecord(ex, "WebService")

            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Loads the JSON of a queued SendClientOrder request and deserializes it into an order header.
    ''' Rows with a blank or NULL company also match. The date and customer filters are added only
    ''' when those values are usable. There is no handler here, so database and parse errors reach
    ''' the caller.
    ''' </summary>
    Private Function RecuperaOrdineInCoda(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, NumeroOrdine As String, DataOrdine As String, CodCliente As String) As OrderHeaderInsert
        Dim SqlQuery As String = "SELECT JSON FROM ws_ordven_ric_queue"
        SqlQuery &= " WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "')"
        SqlQuery &= " AND METODO = 'SendClientOrder'"
        SqlQuery &= " AND NUMEROORDINE = '" & Utility.ValidateString(NumeroOrdine, MatchType.NoPunctuaction) & "'"
        If Utility.IsDate(DataOrdine) Then
            ' The date is appended without quotes, so it is compared as a literal value and not as
            ' text.
            SqlQuery &= " AND DATAORDINE = " & DataOrdine
        End If
        If Not (CodCliente & "").Trim = "" Then
            SqlQuery &= " AND INTESTATARIO = '" & Utility.ValidateString(CodCliente, MatchType.NoPunctuaction) & "'"
        End If

        Dim DBComm As New Odbc.OdbcCommand(SqlQuery, DBData, DBDataTran)
        ' With no matching row, ExecuteScalar returns Nothing, and concatenating "" turns that
        ' into an empty string.
        Dim documento As String = (DBComm.ExecuteScalar() & "").Trim
        Dim MobjData As OrderHeaderInsert = Nothing
        If Not Json_ReadToObject(documento, MobjData) Then
            Throw New Exception("er_ReadToObject_JSON " & documento)
        End If

        Return MobjData
    End Function

    ''' <summary>
    ''' Checks the queue first and then the order header table, so an order found in both places
    ''' reports InCoda. Queue rows match whatever their processing state. Errors are logged under
    ''' the current user and rethrown.
    ''' </summary>
    Private Function CheckEsistenzaOrdine(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, NumeroOrdine As String,
                                          DataOrdine As String, CodCliente As String) As EsistenzaOrdine
        Try
            Dim SqlQuery As String = "SELECT COUNT(*) FROM ws_ordven_ric_queue"
            SqlQuery &= " WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "')"
            SqlQuery &= " AND METODO = 'SendClientOrder'"
            SqlQuery &= " AND NUMEROORDINE = '" & Utility.ValidateString(NumeroOrdine, MatchType.NoPunctuaction) & "'"
            If Utility.IsDate(DataOrdine) Then
                SqlQuery &= " AND DATAORDINE = " & DataOrdine
            End If
            If Not (CodCliente & "").Trim = "" Then
                SqlQuery &= " AND INTESTATARIO = '" & Utility.ValidateString(CodCliente, MatchType.NoPunctuaction) & "'"
            End If

            Dim Comando As Odbc.OdbcCommand = Nothing
            ' The command is bound to the transaction only when one is passed, so this method
            ' works both inside and outside a transaction.
            If DBDataTran Is Nothing Then
                Comando = New Odbc.OdbcCommand(SqlQuery, DBData)
            Else
                Comando = New Odbc.OdbcCommand(SqlQuery, DBData, DBDataTran)
            End If
            ' The COUNT result is compared with 0, so any number of matching rows gives the same
            ' answer.
            If Comando.ExecuteScalar() <> 0 Then
                Return EsistenzaOrdine.InCoda 'InCoda
            End If

            ' The header table is filtered the same way as the queue, but without the METODO
            ' condition.
            SqlQuery = "SELECT COUNT(*) FROM dt_ordven_head"
            SqlQuery &= " WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "')"
            SqlQuery &= " AND NUMEROORDINE = '" & Utility.ValidateString(NumeroOrdine, MatchType.NoPunctuaction) & "'"
            If Utility.IsDate(DataOrdine) Then
                SqlQuery &= " AND DATAORDINE = " & DataOrdine
            End If
            If Not (CodCliente & "").Trim = "" Then
                SqlQuery &= " AND INTESTATARIO = '" & Utility.ValidateString(CodCliente, MatchType.NoPunctuaction) & "'"
            End If

            If DBDataTran Is Nothing Then
                Comando = New Odbc.OdbcCommand(SqlQuery, DBData)
            Else
                Comando = New Odbc.OdbcCommand(SqlQuery, DBData, DBDataTran)
            End If
            If Comando.ExecuteScalar() <> 0 Then
                Return EsistenzaOrdine.Registrato 'Registrato
            End If

            Return EsistenzaOrdine.NonEsiste 'NonEsiste
        Catch ex As Exception
            If Not IsDebug Then
                'invio una mail all'utente amministratore
                Utility.SendMail("notify@company.example", "support@vendor.example", "", "", Login.SMTP, Login.SMTPUser,
                                 Login.SMTPPassword, Login.SMTPPort, Login.SMTPSSL, ex.Message, True, "Errore WebService ECommerce")
            End If
            'registro l'errore nel file di log
            Utility.LogRecord(ex, Login.Utente)

            Throw
        End Try

    End Function

    ''' <summary>
    ''' Despite the name, this method returns an EsistenzaOrdine value. An unprocessed
    ''' SendPaymentNotify row (ELABORATO 0) gives InCoda, and a processed one (ELABORATO 1) gives
    ''' Registrato. Unprocessed rows are checked first, rows with other ELABORATO values count as
    ''' neither, and only the order number is used as a filter.
    ''' </summary>
    Private Function CheckPresenzaPagamento(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, NumeroOrdine As String) As EsistenzaOrdine
        Try
            Dim SqlQuery As String = "SELECT COUNT(*) FROM ws_ordven_ric_queue"
            SqlQuery &= " WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "')"
            SqlQuery &= " AND METODO = 'SendPaymentNotify'"
            SqlQuery &= " AND NUMEROORDINE = '" & Utility.ValidateString(NumeroOrdine, MatchType.NoPunctuaction) & "'"
            SqlQuery &= " AND ELABORATO = 0"

            Dim Comando As Odbc.OdbcCommand = Nothing
            If DBDataTran Is Nothing Then
                Comando = New Odbc.OdbcCommand(SqlQuery, DBData)
            Else
                Comando = New Odbc.OdbcCommand(SqlQuery, DBData, DBDataTran)
            End If
            If Comando.ExecuteScalar() <> 0 Then
                Return EsistenzaOrdine.InCoda 'InCoda
            End If

            SqlQuery = "SELECT COUNT(*) FROM ws_ordven_ric_queue"
            SqlQuery &= " WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "')"
            SqlQuery &= " AND METODO = 'SendPaymentNotify'"
            SqlQuery &= " AND NUMEROORDINE = '" & Utility.ValidateString(NumeroOrdine, MatchType.NoPunctuaction) & "'"
            SqlQuery &= " AND ELABORATO = 1"

            If DBDataTran Is Nothing Then
                Comando = New Odbc.OdbcCommand(SqlQuery, DBData)
            Else
                Comando = New Odbc.OdbcCommand(SqlQuery, DBData, DBDataTran)
            End If
            If Comando.ExecuteScalar() <> 0 Then
                Return EsistenzaOrdine.Registrato 'Registrato
            End If

            Return EsistenzaOrdine.NonEsiste 'NonEsiste
        Catch ex As Exception
            If Not IsDebug Then
                'invio una mail all'utente amministratore
                Utility.SendMail("notify@company.example", "support@vendor.example", "", "", Login.SMTP, Login.SMTPUser,
                                 Login.SMTPPassword, Login.SMTPPort, Login.SMTPSSL, ex.Message, True, "Errore WebService ECommerce")
            End If
            'registro l'errore nel file di log
            Utility.LogRecord(ex, Login.Utente)

            Throw
        End Try

    End Function

    ''' <summary>
    ''' Counts the open rows (STATO blank or NULL) in the given preparation that belong to other
    ''' orders. For example, if preparation 7 holds open rows for orders 3 and 5 and the call passes
    ''' order 3, only the rows of order 5 are counted. A result of 0 means the order is alone in the
    ''' preparation.
    ''' </summary>
    Private Function CheckUnicoOrdineInAllestimento(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ChiaveOrdine As Integer, ChiaveAllestimento As Integer) As Integer
        Try
            Dim SqlQuery As String = "SELECT COUNT(*) FROM dt_allven_rows WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND (STATO IS NULL OR STATO = '')"
            SqlQuery &= " AND CHIAVEALLESTIMENTO = " & ChiaveAllestimento
            SqlQuery &= " AND CHIAVEORDINE <> " & ChiaveOrdine

            Dim DBRead As New Odbc.OdbcCommand(SqlQuery, DBData, DBDataTran)
            Dim Risult As Integer = Integer.Parse(DBRead.ExecuteScalar)
            ' A COUNT cannot be negative, so -1 is left free to signal an error to callers.
            If Risult < 0 Then Throw New Exception("er_CheckUnicoOrdineInAllestimento")
            Return Risult
        Catch ex As Exception
            If Not IsDebug Then
                'invio una mail all'utente amministratore
                Utility.SendMail("notify@company.example", "support@vendor.example", "", "", Login.SMTP, Login.SMTPUser,
                                 Login.SMTPPassword, Login.SMTPPort, Login.SMTPSSL, ex.Message, True, "Errore WebService ECommerce")
            End If
            'registro l'errore nel file di log
            Utility.LogRecord(ex, "WebService")

            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Returns "" when the data is valid, or otherwise the code of the first failed check, in the
    ''' order written. Each measure may be 0 individually, but all five at 0 gives
    ''' er_MissingShippingData. For example, 0 packages, 0 pallets, net weight 12.5 and the rest 0
    ''' passes that check. An exception returns a code and never "".
    ''' </summary>
    Private Function CheckCampiObbligatoriShippingDetails(ObjShipDet As TelnoVanWS.eCommerce.ShippingPreparationHead) As String
        Try
            'controllo che numero preparazione sia valorizzato
            If (ObjShipDet.PreparationNumber & "").Trim = "" Then
                Return "er_PreparationNumber"
            End If
            'controllo che numero ddt sia valorizzato
            If (ObjShipDet.DDTNumber & "").Trim = "" Then
                Return "er_DDTNumber"
            End If
            'controllo che data ddt sia valorizzata
            If Not Utility.IsDate((ObjShipDet.DDTDate & "").Trim) Then
                Return "er_DDTDate"
            End If
            'controllo che numero packages sia valorizzato
            If ObjShipDet.PackagesNumber < 0 Then
                Return "er_PackagesNumber"
            End If
            'controllo che numero pallet sia valorizzato
            If ObjShipDet.PalletNumber < 0 Then
                Return "er_PalletNumber"
            End If
            'controllo che peso netto sia valorizzato
            If ObjShipDet.NetWeight < 0 Then
                Return "er_NetWeight"
            End If
            'controllo che peso lordo sia valorizzato
            If ObjShipDet.GrossWeight < 0 Then
                Return "er_GrossWeight"
            End If
            'controllo che cubatura sia valorizzato
            If ObjShipDet.Volume < 0 Then
                Return "er_Volume"
            End If

            'controllo che almeno uno dei campi di spedizione sia stato valorizzato
            If ObjShipDet.PackagesNumber = 0 AndAlso ObjShipDet.PalletNumber = 0 AndAlso ObjShipDet.NetWeight = 0 AndAlso ObjShipDet.GrossWeight = 0 AndAlso ObjShipDet.Volume = 0 Then
                Return "er_MissingShippingData"
            End If
            ' OrElse stops evaluation when Rows is Nothing, so Count is never read on a missing
            ' list.
            If ObjShipDet.Rows Is Nothing OrElse Not ObjShipDet.Rows.Count > 0 Then
                Return "er_NoRows"
            End If

            Return ""
        Catch ex As Exception
            'registro l'errore nel file di log
            Utility.LogRecord(ex, "WebService")

            Return "er_CheckCampiObbligatoriShippingDetails"
        End Try

    End Function

#End Region

End Class
