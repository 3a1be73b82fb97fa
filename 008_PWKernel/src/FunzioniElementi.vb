' Looks up rows of the an_enti table for the current company and turns them into
' AnagraficaElementi structures, found by code, by VAT number or by business name. Related data
' (addresses, contacts, financial parameters, exemption declarations, flows, fiscal
' representative, CONAI exemptions) is attached only when the caller's flags ask for it. Each
' public lookup has three overloads. One opens and closes its own connection from
' Login.DBAziendaString, one takes an open connection, and one also takes a transaction. The first
' two delegate to the third. Failures are logged through Utility and returned as an empty
' structure or stResult.Errore, so callers get no exception.
Imports TelnoVan.TelnoVan
Imports System.IO
Imports PWKernel.FunzioniCASSE
Imports System.IO.File

Partial Public Class FunzioniElementi
    ''' <summary>
    ''' Session data set once in the constructor. It supplies the connection string, the company
    ''' code used in every DITTA filter, and the user name written with each logged error.
    ''' </summary>
    Dim Login As TelnoVan.TelnoVan.StrutturaLogin
    ''' <summary>
    ''' Helper built from the same Login. Every method here uses it to sanitise values put into SQL
    ''' text and to log errors, so the constructor must run before any lookup.
    ''' </summary>
    Dim Utility As TelnoVan.TelnoVan

    Public Sub New(ByVal LoginValue As TelnoVan.TelnoVan.StrutturaLogin)
        Login = LoginValue
        Utility = New TelnoVan.TelnoVan(Login)
    End Sub

    ''' <summary>
    ''' Copies the row the enumerator currently points at into a new structure, so the caller must
    ''' already have called MoveNext successfully. The lists are attached as ArrayList.Clone copies,
    ''' which are shallow. The three structure arguments are attached only when their key is
    ''' positive, so a default instance passed in with key 0 leaves that field as the new
    ''' structure's default. Any failure, such as a missing column, is logged and yields an empty
    ''' structure.
    ''' </summary>
    Private Function RiempiStrutturaAnagraficaElementi(ByVal RigheDati As System.Collections.IEnumerator, ByVal Indirizzi As ArrayList, ByVal Contatti As ArrayList, ByVal AttributiFinanziari As ParametriFinanziari, ByVal DichiarazioniEsenzione As ArrayList, ByVal ParametriFlussi As ParametriFlussi, ByVal RappresentanteFiscale As RappresentanteFiscale, ByVal EsenzioniCONAI As ArrayList) As AnagraficaElementi

        Try
            Dim Temp As New AnagraficaElementi
            Temp.Inuse = RigheDati.Current("INUSE")
            Temp.UserInuse = RigheDati.Current("USERINUSE")
            Temp.PrgInuse = RigheDati.Current("PRGINUSE")
            Temp.PWData = RigheDati.Current("PWDATA")
            Temp.PWUtente = RigheDati.Current("PWUTENTE")
            Temp.PWProgramma = RigheDati.Current("PWPROGRAMMA")
            Temp.Stato = RigheDati.Current("STATO")

            Temp.Codice = RigheDati.Current("CODICE")
            Temp.AliasCodice = RigheDati.Current("ALIASCODICE")
            Temp.CodiceFiscale = RigheDati.Current("CODICEFISCALE")
            Temp.Legame = RigheDati.Current("ELEMENTO")
            Temp.Lingua = RigheDati.Current("LINGUA")
            Temp.PartitaIVA = RigheDati.Current("PARTITAIVA")
            Temp.Persona = RigheDati.Current("PERSONA")
            Temp.RagioneSociale = RigheDati.Current("RAGIONE")
            Temp.Tipo = RigheDati.Current("TIPO")
            Temp.Valuta = RigheDati.Current("VALUTA")
            Temp.CategoriaAppartenenza = RigheDati.Current("CATEGORIAAPPARTENENZA")
            Temp.BarCode = RigheDati.Current("BARCODE")

            Temp.Nazione = RigheDati.Current("NAZIONE")
            ' Concatenating with an empty string turns a null ZONA column into "" before the
            ' assignment.
            Temp.Zona = RigheDati.Current("ZONA") & ""
            Temp.ClienteFatturazione = RigheDati.Current("CLIENTEFATTURAZIONE")
            Temp.Capozona = RigheDati.Current("CAPOZONA")
            Temp.Agente = RigheDati.Current("AGENTE")

            Temp.Associazione = RigheDati.Current("ASSOCIAZIONE")
            Temp.Consorzio = RigheDati.Current("CONSORZIO")
            Temp.Negozio = RigheDati.Current("NEGOZIO")
            Temp.AreaManager = RigheDati.Current("AREAMANAGER")
            Temp.Sigla = RigheDati.Current("SIGLA")
            Temp.ClasseISIC = RigheDati.Current("CLASSEISIC")
            Temp.Fascia = RigheDati.Current("FASCIA")


            If Not Indirizzi Is Nothing Then
                Temp.Indirizzi = Indirizzi.Clone
            End If

            If Not Contatti Is Nothing Then
                Temp.Contatti = Contatti.Clone
            End If

            ' A ParametriFinanziari built with New and never filled has Codice 0, which is how a
            ' skipped or unmatched financial lookup is kept out of the result.
            If AttributiFinanziari.Codice > 0 Then
                Temp.AttributiFinanziari = AttributiFinanziari
            End If

            If Not DichiarazioniEsenzione Is Nothing Then
                Temp.DichiarazioniEsenzione2 = DichiarazioniEsenzione.Clone
            End If

            If ParametriFlussi.Codice > 0 Then
                Temp.ParametriFlussi = ParametriFlussi
            End If

            If RappresentanteFiscale.Chiave > 0 Then
                Temp.RappresentanteFiscale = RappresentanteFiscale
            End If


            If Not EsenzioniCONAI Is Nothing Then
                Temp.EsenzioniCONAI = EsenzioniCONAI.Clone
            End If

            Temp.PWInUser = RigheDati.Current("PWINUSER")
            ' PWINDATE is copied only when the column is not null, so a null date leaves the
            ' structure's default value in place.
            If RigheDati.Current("PWINDATE") IsNot DBNull.Value Then Temp.PWInDate = RigheDati.Current("PWINDATE")



            Return Temp


        Catch w As Exception
            ' Any exception while copying ends here, and the caller receives a blank structure,
            ' the same as when no row was found.
            Utility.LogRecord(w, Login.Utente)
            Return New AnagraficaElementi
        End Try
    End Function


    ''' <summary>
    ''' Opens a private connection, runs the transaction-taking overload with no transaction, and
    ''' closes the connection again. Errors during open or query are logged and reported as
    ''' stResult.Errore.
    ''' </summary>
    Public Function EsisteElementoConCodice(Codice As String, Optional SoloAttivi As Boolean = True) As stResult
        Dim DBconnection As New Odbc.OdbcConnection
        Dim Ris As stResult
        Try
            DBconnection.ConnectionString = Login.DBAziendaString
            DBconnection.Open()
            Ris = EsisteElementoConCodice(DBconnection, Nothing, Codice, SoloAttivi)
            DBconnection.Close()
            Return Ris
        Catch w As Exception
            Utility.LogRecord(w, Login.Utente)
            Return stResult.Errore
        Finally
            ' Runs after both a normal return and a caught error, so a connection left open by a
            ' failed query is still closed.
            If DBconnection.State <> ConnectionState.Closed Then DBconnection.Close()
        End Try
    End Function


    ''' <summary>
    ''' Variant for callers that already own an open connection, with no transaction. The connection
    ''' is left open for the caller.
    ''' </summary>
    Public Function EsisteElementoConCodice(DBdata As Odbc.OdbcConnection, Codice As String, Optional SoloAttivi As Boolean = True) As stResult
        Try
            Return EsisteElementoConCodice(DBdata, Nothing, Codice, SoloAttivi)
        Catch w As Exception
            Utility.LogRecord(w, Login.Utente)
            Return stResult.Errore
        End Try
    End Function


    ''' <summary>
    ''' Core existence check. It counts an_enti rows that pass Utility.SQL_DittaStato with
    ''' SoloAttivi and whose CODICE equals the sanitised code. A count above zero gives Presente,
    ''' zero gives NonPresente, and a failed query gives Errore. The command is built with
    ''' DBdataTran, which may be Nothing when no transaction is in use.
    ''' </summary>
    Public Function EsisteElementoConCodice(DBdata As Odbc.OdbcConnection, DBdataTran As Odbc.OdbcTransaction, Codice As String, Optional SoloAttivi As Boolean = True) As stResult

        Try
            Dim StrS1 As String

            StrS1 = "SELECT COALESCE(COUNT(*),0) FROM an_enti WHERE " & Utility.SQL_DittaStato(True, SoloAttivi, "DITTA", "")
            ' The code is passed through ValidateString with UCase_equal before being embedded as
            ' a quoted literal. A Nothing code becomes "" through the concatenation.
            StrS1 = StrS1 & " AND CODICE='" & Utility.ValidateString(Codice & "", MatchType.UCase_equal) & "' "

            ' ExecuteScalar returns an Object, and the comparison with 0 is resolved late-bound.
            ' With two matching rows the scalar is 2, which gives Presente.
            If New Odbc.OdbcCommand(StrS1, DBdata, DBdataTran).ExecuteScalar > 0 Then
                Return stResult.Presente
            Else
                Return stResult.NonPresente
            End If

        Catch w As Exception
            Utility.LogRecord(w, Login.Utente)
            ' A second log entry tagged with the application tab records which lookup failed,
            ' alongside the exception logged just before it.
            Utility.LogRecord("prelevaanagraficaelementi", Login.ApplicazioneDelTab, LogLevel.Errore, "PWNET")
            Return stResult.Errore
        End Try
    End Function


    ''' <summary>
    ''' Convenience overload that manages its own connection. By default it loads all addresses and
    ''' financial parameters and skips contacts, declarations, flows and CONAI exemptions.
    ''' </summary>
    Public Function PrelevaAnagraficaElementi(ByVal Codice As String, Optional ByVal RecuperoIndirizzi As ModalitaRecuperoindirizzi = ModalitaRecuperoindirizzi.RecuperaTutti, Optional ByVal RecuperoContatti As Boolean = False, Optional ByVal RecuperoParametriFinanziari As Boolean = True, Optional ByVal RecuperoDichiarazioniEsenzione As Boolean = False, Optional ByVal RecuperoFlussi As Boolean = False, Optional ByVal RecuperaEsenzioniCONAI As Boolean = False) As AnagraficaElementi
        Dim DBconnection As New Odbc.OdbcConnection
        Try
            DBconnection.ConnectionString = Login.DBAziendaString
            DBconnection.Open()
            Dim Temp As AnagraficaElementi
            Temp = PrelevaAnagraficaElementi(DBconnection, CType(Nothing, Odbc.OdbcTransaction), Codice, RecuperoIndirizzi, RecuperoContatti, RecuperoParametriFinanziari, RecuperoDichiarazioniEsenzione, RecuperoFlussi, RecuperaEsenzioniCONAI)
            DBconnection.Close()
            Return Temp
        Catch w As Exception
            Utility.LogRecord(w, Login.Utente)
            Return New AnagraficaElementi
        Finally
            If DBconnection.State <> ConnectionState.Closed Then DBconnection.Close()
        End Try
    End Function

    ''' <summary>
    ''' Uses the caller's open connection with no transaction and does not close it.
    ''' </summary>
    Public Function PrelevaAnagraficaElementi(ByRef DBdata As Odbc.OdbcConnection, ByVal Codice As String, Optional ByVal RecuperoIndirizzi As ModalitaRecuperoindirizzi = ModalitaRecuperoindirizzi.RecuperaTutti, Optional ByVal RecuperoContatti As Boolean = False, Optional ByVal RecuperoParametriFinanziari As Boolean = True, Optional ByVal RecuperoDichiarazioniEsenzione As Boolean = False, Optional ByVal RecuperoFlussi As Boolean = False, Optional ByVal RecuperaEsenzioniCONAI As Boolean = False) As AnagraficaElementi
        Try
            Return PrelevaAnagraficaElementi(DBdata, CType(Nothing, Odbc.OdbcTransaction), Codice, RecuperoIndirizzi, RecuperoContatti, RecuperoParametriFinanziari, RecuperoDichiarazioniEsenzione, RecuperoFlussi, RecuperaEsenzioniCONAI)
        Catch w As Exception
            Utility.LogRecord(w, Login.Utente)
            Return New AnagraficaElementi
        End Try
    End Function


    ''' <summary>
    ''' Main loader. It selects the an_enti rows with the given code that either have no company or
    ''' belong to Login.Azienda. It then runs each requested related lookup once by code and builds
    ''' the result from the matching rows. When no row matches, none of the related lookups run and
    ''' an empty structure is returned.
    ''' </summary>
    Public Function PrelevaAnagraficaElementi(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Codice As String, Optional ByVal RecuperoIndirizzi As ModalitaRecuperoindirizzi = ModalitaRecuperoindirizzi.RecuperaTutti, Optional ByVal RecuperoContatti As Boolean = False, Optional ByVal RecuperoParametriFinanziari As Boolean = True, Optional ByVal RecuperoDichiarazioniEsenzione As Boolean = False, Optional ByVal RecuperoFlussi As Boolean = False, Optional ByVal RecuperaEsenzioniCONAI As Boolean = False) As AnagraficaElementi
        Try
            Dim Temp As New AnagraficaElementi
            Dim StrS1 As String
            ' The company filter accepts NULL, empty, or the current company, so records with no
            ' company are visible to every company.
            StrS1 = "SELECT * FROM an_enti WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?)"
            StrS1 = StrS1 & " AND CODICE='" & Utility.ValidateString(Codice & "", TelnoVan.TelnoVan.MatchType.UCase_equal) & "' "

            Dim Coma1 As Odbc.OdbcCommand
            If DBdataTran Is Nothing Then
                ' The two constructors differ only in whether a transaction is attached. Inside a
                ' transaction the command must be enlisted, or the query would run outside it.
                Coma1 = New Odbc.OdbcCommand(StrS1, DBdata)
            Else
                Coma1 = New Odbc.OdbcCommand(StrS1, DBdata, DBdataTran)
            End If
            ' ODBC binds ? markers by position, not by name, so this single parameter fills the
            ' one ? in the DITTA clause. Concatenating with "" keeps a Nothing company from being
            ' bound as null.
            Coma1.Parameters.AddWithValue("DITTA", Login.Azienda & "")
            Dim Adat1 As New Odbc.OdbcDataAdapter(Coma1)
            Dim Tabella As New DataTable
            Adat1.Fill(Tabella)
            If Tabella.Rows.Count > 0 Then
                Dim TempIndirizzi As ArrayList = Nothing
                ' Addresses are loaded unless the mode is NoRecupero. The mode itself is forwarded
                ' so the address lookup can apply it.
                If RecuperoIndirizzi <> ModalitaRecuperoindirizzi.NoRecupero Then
                    TempIndirizzi = PrelevaAnagraficaIndirizzi(DBdata, DBdataTran, Codice, RecuperoIndirizzi)
                End If
                Dim TempContatti As ArrayList = Nothing
                If RecuperoContatti Then
                    TempContatti = PrelevaAnagraficaContatti(DBdata, DBdataTran, Codice)
                End If
                Dim TempParamFinan As New ParametriFinanziari
                If RecuperoParametriFinanziari Then
                    TempParamFinan = PrelevaAnagraficaParametriFinanziariDaElemento(DBdata, DBdataTran, Codice)
                End If
                Dim TempElencoConfermeDaCondominio As ArrayList = Nothing
                If RecuperoDichiarazioniEsenzione Then
                    TempElencoConfermeDaCondominio = PrelevaDichiarazioniEsenzioneElemento(DBdata, DBdataTran, Codice)
                End If

                Dim TempFlussi As New ParametriFlussi

                If RecuperoFlussi Then
                    TempFlussi = PrelevaAnagraficaParametriFlussi(DBdata, DBdataTran, Codice)
                End If

                Dim TempRappresentante As New RappresentanteFiscale
                ' The fiscal representative is loaded under the same RecuperoParametriFinanziari
                ' flag as the financial parameters, not under a flag of its own.
                If RecuperoParametriFinanziari Then
                    TempRappresentante = PrelevaAnagraficaRappresentanteFiscaleDaElemento(DBdata, DBdataTran, Codice)
                End If

                Dim TempEsenzioniCONAI As ArrayList = Nothing
                If RecuperaEsenzioniCONAI Then
                    TempEsenzioniCONAI = RecuperaEsenzioniCONAIDaElemento(DBdata, DBdataTran, Codice)
                End If

                ' Every matching row is copied, and each copy replaces the previous one, so the
                ' last row returned wins. For example, a code present both with an empty DITTA and
                ' with the current company yields whichever row the database returns second,
                ' because the query has no ORDER BY. The same related data is attached in every
                ' pass.
                Dim EnumeraRighe As IEnumerator = Tabella.Rows.GetEnumerator
                While EnumeraRighe.MoveNext
                    Temp = RiempiStrutturaAnagraficaElementi(EnumeraRighe, TempIndirizzi, TempContatti, TempParamFinan, TempElencoConfermeDaCondominio, TempFlussi, TempRappresentante, TempEsenzioniCONAI)
                End While
            End If
            Return Temp
        Catch w As Exception
            Utility.LogRecord(w, Login.Utente)
            Utility.LogRecord("prelevaanagraficaelementi", Login.ApplicazioneDelTab, LogLevel.Errore, "PWNET")
            Return New AnagraficaElementi
        End Try
    End Function


    ''' <summary>
    ''' Convenience overload with its own connection for the VAT-number lookup. The connection is
    ''' closed in Finally even after an error.
    ''' </summary>
    Public Function PrelevaAnagraficaElementiDaPartitaIva(PartitaIva As String, TipoElemento As String, RecuperoIndirizzi As ModalitaRecuperoindirizzi, RecuperoContatti As Boolean, RecuperoParametriFinanziari As Boolean, RecuperoDichiarazioniEsenzione As Boolean, Optional RecuperoFlussi As Boolean = False, Optional IsClieFatt As Boolean = False, Optional ByVal RecuperaEsenzioniCONAI As Boolean = False) As AnagraficaElementi
        Dim DBconnection As New Odbc.OdbcConnection
        Try
            DBconnection.ConnectionString = Login.DBAziendaString
            DBconnection.Open()
            Dim Temp As AnagraficaElementi
            Temp = PrelevaAnagraficaElementiDaPartitaIva(DBconnection, CType(Nothing, Odbc.OdbcTransaction), PartitaIva, TipoElemento, RecuperoIndirizzi, RecuperoContatti, RecuperoParametriFinanziari, RecuperoDichiarazioniEsenzione, RecuperoFlussi, IsClieFatt, RecuperaEsenzioniCONAI)
            DBconnection.Close()
            Return Temp
        Catch w As Exception
            Utility.LogRecord(w, Login.Utente)
            Return New AnagraficaElementi
        Finally
            If DBconnection.State <> ConnectionState.Closed Then DBconnection.Close()
        End Try

    End Function

    ''' <summary>
    ''' Uses the caller's open connection with no transaction and leaves it open.
    ''' </summary>
    Public Function PrelevaAnagraficaElementiDaPartitaIva(ByRef DBdata As Odbc.OdbcConnection, PartitaIva As String, TipoElemento As String, RecuperoIndirizzi As ModalitaRecuperoindirizzi, RecuperoContatti As Boolean, RecuperoParametriFinanziari As Boolean, RecuperoDichiarazioniEsenzione As Boolean, Optional RecuperoFlussi As Boolean = False, Optional IsClieFatt As Boolean = False, Optional ByVal RecuperaEsenzioniCONAI As Boolean = False) As AnagraficaElementi
        Try
            Return PrelevaAnagraficaElementiDaPartitaIva(DBdata, CType(Nothing, Odbc.OdbcTransaction), PartitaIva, TipoElemento, RecuperoIndirizzi, RecuperoContatti, RecuperoParametriFinanziari, RecuperoDichiarazioniEsenzione, RecuperoFlussi, IsClieFatt, RecuperaEsenzioniCONAI)
        Catch w As Exception
            Utility.LogRecord(w, Login.Utente)
            Return New AnagraficaElementi
        End Try
    End Function


    ''' <summary>
    ''' Finds the code of a record by VAT number, then loads the full record through
    ''' PrelevaAnagraficaElementi on the same connection and transaction. Only rows of the current
    ''' or no company whose STATO is null or empty are considered.
    ''' </summary>
    Public Function PrelevaAnagraficaElementiDaPartitaIva(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, PartitaIva As String, TipoElemento As String, RecuperoIndirizzi As ModalitaRecuperoindirizzi, RecuperoContatti As Boolean, RecuperoParametriFinanziari As Boolean, RecuperoDichiarazioniEsenzione As Boolean, Optional RecuperoFlussi As Boolean = False, Optional IsClieFatt As Boolean = False, Optional ByVal RecuperaEsenzioniCONAI As Boolean = False) As AnagraficaElementi
        Try
            Dim Temp As New AnagraficaElementi
            Dim StrS1 As String
            StrS1 = "SELECT CODICE FROM an_enti WHERE (DITTA IS NULL OR DITTA= '' OR DITTA=?) AND (STATO IS NULL OR STATO = '')"
            ' A row matches if PARTITAIVA equals the trimmed input, or if it equals the input
            ' without its first two characters and NAZIONE is 82. For example, input "XX12345"
            ' matches PARTITAIVA "XX12345", or "12345" on a row with NAZIONE 82. The prefix is cut
            ' from the untrimmed input. With exactly two characters the second comparison uses "",
            ' and with fewer than two it repeats the trimmed input.
            StrS1 &= " AND (PARTITAIVA = '" & Utility.ValidateString((PartitaIva & "").Trim, TelnoVan.TelnoVan.MatchType.UCase_equal) & "' OR (PARTITAIVA = '" & Utility.ValidateString(If((PartitaIva & "").Length >= 2, (PartitaIva & "").Substring(2), (PartitaIva & "").Trim), TelnoVan.TelnoVan.MatchType.UCase_equal) & "' AND NAZIONE = " & 82 & "))"


            ' The TIPO filter applies only when a non-blank type is given. Otherwise rows of every
            ' type match.
            If (TipoElemento & "").Trim <> "" Then
                StrS1 = StrS1 & " AND TIPO = '" & Utility.ValidateString((TipoElemento & "").Trim, TelnoVan.TelnoVan.MatchType.UCase_equal) & "'"
            End If

            ' When set, only rows that are their own billing customer (CODICE equal to
            ' CLIENTEFATTURAZIONE) qualify.
            If IsClieFatt = True Then
                StrS1 &= " AND CODICE=CLIENTEFATTURAZIONE"
            End If

            Dim Coma1 As Odbc.OdbcCommand
            If DBdataTran Is Nothing Then
                Coma1 = New Odbc.OdbcCommand(StrS1, DBdata)
            Else
                Coma1 = New Odbc.OdbcCommand(StrS1, DBdata, DBdataTran)
            End If
            Coma1.Parameters.AddWithValue("DITTA", Login.Azienda & "")
            Dim Adat1 As New Odbc.OdbcDataAdapter(Coma1)
            Dim Tabella As New DataTable
            Adat1.Fill(Tabella)

            Dim EnumeraRighe As IEnumerator = Tabella.Rows.GetEnumerator
            Dim codice As String = ""

            ' Keeps only the last CODICE returned. With several matches and no ORDER BY, which
            ' record is chosen depends on the database's row order.
            While EnumeraRighe.MoveNext
                codice = EnumeraRighe.Current("CODICE")
            End While
            ' When nothing matched, the code stays blank, no second query runs, and the empty
            ' structure created at the start is returned.
            If (codice & "").Trim <> "" Then
                ' The record is read again by code, so the company filter applies a second time,
                ' but the STATO, VAT and TIPO conditions do not.
                Temp = PrelevaAnagraficaElementi(DBdata, DBdataTran, codice, RecuperoIndirizzi, RecuperoContatti, RecuperoParametriFinanziari, RecuperoDichiarazioniEsenzione, RecuperoFlussi, RecuperaEsenzioniCONAI)
            End If
            Return Temp
        Catch w As Exception
            Utility.LogRecord(w, Login.Utente)
            Return New AnagraficaElementi
        End Try
    End Function


    ''' <summary>
    ''' Convenience overload with its own connection for the business-name lookup. It forwards the
    ''' name, flags and optional type to the overload that also takes a transaction, passing no
    ''' transaction.
    ''' </summary>
    Public Function PrelevaAnagraficaElementiDaRagioneSociale(ByVal RagioneSociale As String, ByVal RecuperoIndirizzi As ModalitaRecuperoindirizzi, ByVal RecuperoContatti As Boolean, ByVal RecuperoParametriFinanziari As Boolean, _
    ByVal RecuperoDichiarazioniEsenzione As Boolean, Optional ByVal RecuperoFlussi As Boolean = False, Optional TipoElemento As String = "", Optional ByVal RecuperaEsenzioniCONAI As Boolean = False) As AnagraficaElementi
        Dim DBconnection As New Odbc.OdbcConnection
        Try
            DBconnection.ConnectionString = Login.DBAziendaString
            DBconnection.Open()
            Dim Temp As AnagraficaElementi
            Temp = PrelevaAnagraficaElementiDaRagioneSociale(DBconnection, CType(Nothing, Odbc.OdbcTransaction), RagioneSociale, RecuperoIndirizzi, RecuperoContatti, RecuperoParametriFinanziari, RecuperoDichiarazioniEsenzione, RecuperoFlussi, TipoElemento, RecuperaEsenzioniCONAI)
            DBconnection.Close()
            Return Temp
        Catch w As Exception
            Utility.LogRecord(w, Login.Utente)
            Return New AnagraficaElementi
        Finally
            If DBconnection.State <> ConnectionState.Closed Then DBconnection.Close()
        End Try
    End Function

    ''' <summary>
    ''' Uses the caller's open connection with no transaction. Errors are logged and returned as an
    ''' empty structure, and the connection is left open for the caller.
    ''' </summary>
    Public Function PrelevaAnagraficaElementiDaRagioneSociale(ByRef DBdata As Odbc.OdbcConnection, ByVal RagioneSociale As String, ByVal RecuperoIndirizzi As ModalitaRecuperoindirizzi, ByVal RecuperoContatti As Boolean, ByVal RecuperoParametriFinanziari As Boolean, ByVal RecuperoDichiarazioniEsenzione As Boolean, Optional ByVal RecuperoFlussi As Boolean = False, Optional ByVal TipoElemento As String = "", Optional ByVal RecuperaEsenzioniCONAI As Boolean = False) As AnagraficaElementi
        Try
            Return PrelevaAnagraficaElementiDaRagioneSociale(DBdata, CType(Nothing, Odbc.OdbcTransaction), RagioneSociale, RecuperoIndirizzi, RecuperoContatti, RecuperoParametriFinanziari, RecuperoDichiarazioniEsenzione, RecuperoFlussi, TipoElemento, RecuperaEsenzioniCONAI)
        Catch w As Exception
            Utility.LogRecord(w, Login.Utente)
            Return New AnagraficaElementi
        End Try
    End Function

End Class
