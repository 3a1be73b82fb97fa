' Reads address records and gathers entity codes by ISIC class from the company ODBC database.
' CalcolaElementiInClasseISIC runs up to five queries on an_enti and adds their codes to one list
' without duplicates, then drops excluded codes. Each Preleva and Recupera lookup comes as a chain
' of overloads: one opens and closes its own connection from Login.DBAziendaString, one reuses an
' open connection, and one also takes an optional transaction. The Preleva overloads that take a
' transaction build the SELECT on an_enti_indi for the current company or for rows with no
' company, and turn each row into an AnagraficaIndirizzo through
' RiempiStrutturaAnagraficaIndirizzo. Errors are logged with Utility.LogRecord and become a
' Nothing result, except in the row helper, which rethrows to its caller.
Imports TelnoVan
Imports System.IO
Imports System.Web
Imports System.Data.Odbc
Imports System.Collections.Generic
Imports PWKernel.PWClienti
Imports System.Linq

Partial Public Class FunzioniElementi

#Region "Gestione Indirizzi"

    ''' <summary>
    ''' Only the first pass runs for every TipoElemento; the later passes run only for "CLIENTE".
    ''' Those passes add clients with a blank CLASSEISIC that inherit the class from their billing
    ''' client, association or consortium. Any failure discards the partial list and returns
    ''' Nothing, so callers must tell Nothing apart from an empty list.
    ''' </summary>
    Public Function CalcolaElementiInClasseISIC(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal TipoElemento As String, ByVal ClasseISIC As String, ByVal SoloFatturazione As Boolean, ByVal ListaElementiEsclusi As List(Of String)) As List(Of String)
        Dim Ritorno As List(Of String)

        Try
            Ritorno = New List(Of String)

            'PRIMO GIRO ELEMENTI CON CLASSE ISIC
            Dim Sql As String = "SELECT DISTINCT CODICE FROM an_enti WHERE " & Utility.SQL_DittaStato(True, True, "DITTA", "") & " AND TIPO = '" & Utility.ValidateSQL(TipoElemento) & "' AND CLASSEISIC = '" & Utility.ValidateSQL(ClasseISIC) & "'"
            If TipoElemento = "CLIENTE" Then
                If SoloFatturazione Then Sql = Sql & " AND CODICE = CLIENTEFATTURAZIONE"
            End If
            Dim Comando As New OdbcCommand(Sql, DBData, DBDataTran)
            Dim Adattatore As New OdbcDataAdapter(Comando)
            Dim Tabella As New DataTable
            Adattatore.Fill(Tabella)

            Dim Riga As DataRow
            ' The first query uses DISTINCT and starts from an empty list, so its rows need no
            ' duplicate check; the later passes check Contains before adding.
            For Each Riga In Tabella.Rows
                Ritorno.Add(Riga("CODICE"))
            Next

            If TipoElemento = "CLIENTE" Then

                'SE E' ESTESO A TUTTI I CLIENTI CERCO ANCHE QUELLI CON CLASSEISIC vuoto
                If Not SoloFatturazione Then
                Sql = "SELECT DISTINCT CODICE FROM an_enti WHERE " & Utility.SQL_DittaStato(True, True, "DITTA", "") & " AND TIPO = '" & Utility.ValidateSQL(TipoElemento) & "' AND CLASSEISIC = '' AND CLIENTEFATTURAZIONE IN ( " & _
                                  "  SELECT CODICE FROM an_enti WHERE " & Utility.SQL_DittaStato(True, True, "DITTA", "") & _
                                  "   AND TIPO = '" & Utility.ValidateSQL(TipoElemento) & "'" & _
                                  "   AND CLASSEISIC = '" & Utility.ValidateSQL(ClasseISIC) & "'" & _
                                  "   AND CODICE = CLIENTEFATTURAZIONE " & _
                                  ")"
                    Comando = New OdbcCommand(Sql, DBData, DBDataTran)
                    Adattatore = New OdbcDataAdapter(Comando)
                    Tabella = New DataTable
                    Adattatore.Fill(Tabella)

                    For Each Riga In Tabella.Rows
                        If Not Ritorno.Contains(Riga("CODICE")) Then
                            Ritorno.Add(Riga("CODICE"))
                        End If
                    Next
                End If


                'SECONDO GIRO ELEMENTI CON CLASSE ISIC NELL ASSOCIAZIONE
                Sql = "SELECT DISTINCT CODICE FROM an_enti WHERE " & Utility.SQL_DittaStato(True, True, "DITTA", "") & " AND TIPO = '" & Utility.ValidateSQL(TipoElemento) & "' AND CLASSEISIC = '' AND ( " & _
                      "  ASSOCIAZIONE IN ( " & _
                      "      SELECT CODICE FROM an_enti WHERE " & Utility.SQL_DittaStato(True, True, "DITTA", "") & _
                      "      AND TIPO = 'ASSOCIAZIONE' " & _
                      "      AND CLASSEISIC = '" & Utility.ValidateSQL(ClasseISIC) & "' " & _
                      "  ) " & _
                      "  OR ASSOCIAZIONE IN ( " & _
                      "      SELECT CODICE FROM an_enti WHERE " & Utility.SQL_DittaStato(True, True, "DITTA", "") & _
                      "      AND TIPO = 'ASSOCIAZIONE' " & _
                      "      AND CLASSEISIC = '' " & _
                      "      AND ASSOCIAZIONE IN ( " & _
                      "          SELECT CODICE FROM an_enti WHERE " & Utility.SQL_DittaStato(True, True, "DITTA", "") & _
                      "          AND TIPO = 'ASSOCIAZIONE' " & _
                      "          AND CLASSEISIC = '" & Utility.ValidateSQL(ClasseISIC) & "' " & _
                      "      ) " & _
                      "  ) " & _
                      ")"
                ' The association query just built takes clients with a blank class whose
                ' ASSOCIAZIONE has the class, or whose association has a blank class and its own
                ' parent association has it. Only two levels are searched. If C has association
                ' G1, G1 points to G2 and G2 has class X, C qualifies; one more level would not.
                ' Without SoloFatturazione, the whole query text is nested into itself, so the
                ' client's CLIENTEFATTURAZIONE must also qualify.
                If SoloFatturazione Then
                    Sql = Sql & " AND CODICE = CLIENTEFATTURAZIONE"
                Else
                    'cosi' uguale a sopra se fatturazione 1 a 1 con anagrafica
                    Sql = Sql & " AND CLIENTEFATTURAZIONE IN (" & Sql & ")"
                End If
                ' A new command, adapter and DataTable are made for each pass, because Fill on an
                ' existing table would add its rows to those already there.
                Comando = New OdbcCommand(Sql, DBData, DBDataTran)
                Adattatore = New OdbcDataAdapter(Comando)
                Tabella = New DataTable
                Adattatore.Fill(Tabella)
                For Each Riga In Tabella.Rows
                    If Not Ritorno.Contains(Riga("CODICE")) Then
                        Ritorno.Add(Riga("CODICE"))
                    End If
                Next

                'TERZO GIRO ELEMENTI CON CLASSE ISIC NEL CONSORZIO
                Sql = "SELECT DISTINCT CODICE FROM an_enti WHERE " & Utility.SQL_DittaStato(True, True, "DITTA", "") & " AND TIPO = '" & Utility.ValidateSQL(TipoElemento) & "' AND CLASSEISIC = '' AND ( " & _
                      "  CONSORZIO IN ( " & _
                      "      SELECT CODICE FROM an_enti WHERE " & Utility.SQL_DittaStato(True, True, "DITTA", "") & _
                      "      AND TIPO = 'CONSORZIO' " & _
                      "      AND CLASSEISIC = '" & Utility.ValidateSQL(ClasseISIC) & "' " & _
                      "  ) " & _
                      "  OR CONSORZIO IN ( " & _
                      "      SELECT CODICE FROM an_enti WHERE " & Utility.SQL_DittaStato(True, True, "DITTA", "") & _
                      "      AND TIPO = 'CONSORZIO' " & _
                      "      AND CLASSEISIC = '' " & _
                      "      AND CONSORZIO IN ( " & _
                      "          SELECT CODICE FROM an_enti WHERE " & Utility.SQL_DittaStato(True, True, "DITTA", "") & _
                      "          AND TIPO = 'CONSORZIO' " & _
                      "          AND CLASSEISIC = '" & Utility.ValidateSQL(ClasseISIC) & "' " & _
                      "      ) " & _
                      "  ) " & _
                      ")"

                ' Same rule as the association pass, applied to CONSORZIO and entities of type
                ' 'CONSORZIO', again only two levels deep.
                If SoloFatturazione Then
                    Sql = Sql & " AND CODICE = CLIENTEFATTURAZIONE"
                Else
                    'cosi' uguale a sopra con fatturazione 1 a 1
                    Sql = Sql & " AND CLIENTEFATTURAZIONE IN (" & Sql & ")"
                End If
                Comando = New OdbcCommand(Sql, DBData, DBDataTran)
                Adattatore = New OdbcDataAdapter(Comando)
                Tabella = New DataTable
                Adattatore.Fill(Tabella)
                For Each Riga In Tabella.Rows
                    If Not Ritorno.Contains(Riga("CODICE")) Then
                        Ritorno.Add(Riga("CODICE"))
                    End If
                Next


            End If

            ' Exclusions are applied once, after every pass, so a code found by several passes is
            ' still removed. A Nothing or empty list skips the filter, and Where keeps the order
            ' in which codes were added.
            If ListaElementiEsclusi IsNot Nothing AndAlso ListaElementiEsclusi.Count > 0 Then
                Ritorno = Ritorno.Where(Function(Elemento) Not ListaElementiEsclusi.Contains(Elemento)).ToList
            End If

            Return Ritorno

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Copies the current row of an an_enti_indi table into an AnagraficaIndirizzo. The caller must
    ''' have called MoveNext first. Only NAZIONE and PWINDATE are guarded against NULL. A failing
    ''' conversion on any other column is logged and rethrown to the caller.
    ''' </summary>
    Private Function RiempiStrutturaAnagraficaIndirizzo(ByVal RigheDati As System.Collections.IEnumerator) As AnagraficaIndirizzo
        Try

            Dim ris As AnagraficaIndirizzo

            ' RigheDati.Current is typed Object, so each column lookup and each assignment to a
            ' field is resolved and converted at run time. A DBNull in any column read without a
            ' guard makes the conversion fail.
            ris.Inuse = RigheDati.Current("INUSE")
            ris.UserInuse = RigheDati.Current("USERINUSE")
            ris.PrgInuse = RigheDati.Current("PRGINUSE")
            ris.PWData = RigheDati.Current("PWDATA")
            ris.PWUtente = RigheDati.Current("PWUTENTE")
            ris.PWProgramma = RigheDati.Current("PWPROGRAMMA")

            ris.Stato = RigheDati.Current("STATO") 'ATTENZIONE NON CAMBIARE SEQUENZA
            ris.Codice = RigheDati.Current("CODICE") 'ATTENZIONE NON CAMBIARE SEQUENZA
            ris.Descrizione = RigheDati.Current("DESCRIZIONE")
            ris.Elemento = RigheDati.Current("ELEMENTO")
            ris.CAP = RigheDati.Current("CAP")
            ris.Civico = RigheDati.Current("CIVICO")
            ris.Fax = RigheDati.Current("FAX")
            ris.Cellulare = RigheDati.Current("CELLULARE")

            ris.Localita = RigheDati.Current("LOCALITA")

            ' Appending "" turns a DBNull into an empty string, so a NULL or all-blank NAZIONE
            ' becomes 0 instead of failing the conversion. For example, NULL gives 0 and "  "
            ' gives 0.
            If (RigheDati.Current("NAZIONE") & "").trim <> "" Then
                ris.Nazione = RigheDati.Current("NAZIONE")
            Else
                ris.Nazione = 0
            End If
            ris.Predefinito = RigheDati.Current("PREDEFINITO")

            ris.Provincia = RigheDati.Current("PROVINCIA")
            ris.SitoWeb = RigheDati.Current("WEB")
            ris.Telefono = RigheDati.Current("TELEFONO")
            ris.EMail = RigheDati.Current("EMAIL")

            ris.Via = RigheDati.Current("INDIRIZZO")

            ris.Nota = RigheDati.Current("NOTA")
            ris.CodAS400 = RigheDati.Current("CODAS400")

            ris.CodiceNegozio = RigheDati.Current("CODICENEGOZIO")

            ris.CodiceGLN = RigheDati.Current("CODICEGLN")
            ris.PersonaRiferimento = RigheDati.Current("PERSONARIF")

            ris.PrenotazioneSpedizione = RigheDati.Current("PRENOTAZIONESPEDIZIONE")

            ris.DettagliRitiro = RigheDati.Current("DETTAGLIRITIRO")

            ' A NULL PWINDATE leaves PWInDate at the value it had when ris was declared.
            If Not RigheDati.Current("PWINDATE") Is DBNull.Value Then
                ris.PWInDate = RigheDati.Current("PWINDATE")
            End If
            ris.PWInUser = RigheDati.Current("PWINUSER")


            Return ris
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Opens a connection of its own, runs the query with no transaction and closes it. The Finally
    ''' also closes the connection when Open or the query throws. The inner overload already returns
    ''' Nothing on a query error, so this Catch mainly handles a failure to open.
    ''' </summary>
    Public Function PrelevaAnagraficaIndirizzi(ByVal Elemento As String, Optional ByVal Modalita As ModalitaRecuperoindirizzi = ModalitaRecuperoindirizzi.RecuperaTutti) As ArrayList
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim Ritorno As ArrayList
            Ritorno = PrelevaAnagraficaIndirizzi(DBData, Nothing, Elemento, Modalita)

            DBData.Close()
            Return Ritorno
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Uses the caller's connection, which must already be open, and leaves it open.
    ''' </summary>
    Public Function PrelevaAnagraficaIndirizzi(ByRef DBdata As OdbcConnection, ByVal Elemento As String, Optional ByVal Modalita As ModalitaRecuperoindirizzi = ModalitaRecuperoindirizzi.RecuperaTutti) As ArrayList
        Try
            Return PrelevaAnagraficaIndirizzi(DBdata, Nothing, Elemento, Modalita)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' NonRecuperare returns an empty list without touching the database. Every other mode except
    ''' RecuperaTutti fetches at most one row. The ORDER BY decides which row that is: lowest STATO
    ''' first, then the highest PREDEFINITO, then the lowest CODICE. DITTA matches the current
    ''' company or is empty or NULL, so shared addresses are included.
    ''' </summary>
    Public Function PrelevaAnagraficaIndirizzi(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Elemento As String, Optional ByVal Modalita As ModalitaRecuperoindirizzi = ModalitaRecuperoindirizzi.RecuperaTutti) As ArrayList
        Try
            Dim Ritorno As New ArrayList

            If Modalita = ModalitaRecuperoindirizzi.NonRecuperare Then
                Return Ritorno
            End If

            Dim Sql As String = "SELECT * FROM an_enti_indi WHERE   (DITTA='' OR DITTA IS NULL OR DITTA='" & Utility.ValidateSQL(Login.Azienda) & "') AND ELEMENTO='" & Utility.ValidateSQL(Elemento) & "' ORDER BY STATO ASC, PREDEFINITO DESC,CODICE"

            If Not Modalita = ModalitaRecuperoindirizzi.RecuperaTutti Then
                ' Login.DBType 0 gets LIMIT 1, and 1 or 2 get the OFFSET/FETCH form placed after
                ' the existing ORDER BY. Any other value adds no limit, so every matching row is
                ' returned even in one-row mode.
                Select Case Login.DBType
                    Case 0
                        Sql = Sql & " LIMIT 1"
                    Case 1, 2
                        Sql = Sql & " OFFSET 0 ROWS FETCH NEXT 1 ROWS ONLY"
                End Select
            End If

            Dim Comando As OdbcCommand = Nothing
            ' The transaction is attached only when one is given, so the same method works both
            ' inside and outside a caller's transaction.
            If DBdataTran Is Nothing Then
                Comando = New OdbcCommand(Sql, DBdata)
            Else
                Comando = New OdbcCommand(Sql, DBdata, DBdataTran)
            End If
            Dim Adattatore As New OdbcDataAdapter(Comando)
            Dim Tabella As New DataTable
            Adattatore.Fill(Tabella)

            ' The helper reads RigheDati.Current, so MoveNext must run before each call. If one
            ' row fails to convert, the rethrown exception lands in this Catch and the whole
            ' result becomes Nothing.
            Dim RigheDati As IEnumerator = Tabella.Rows.GetEnumerator
            While RigheDati.MoveNext
                Ritorno.Add(RiempiStrutturaAnagraficaIndirizzo(RigheDati))
            End While

            Return Ritorno
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection for a lookup by numeric address code, and closes it in Finally even
    ''' after an error.
    ''' </summary>
    Public Function PrelevaAnagraficaIndirizzo(ByVal Codice As Integer) As AnagraficaIndirizzo
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim Ritorno As AnagraficaIndirizzo
            Ritorno = PrelevaAnagraficaIndirizzo(DBData, Nothing, Codice)

            DBData.Close()
            Return Ritorno
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    Public Function PrelevaAnagraficaIndirizzo(ByRef DBdata As OdbcConnection, ByVal Codice As Integer) As AnagraficaIndirizzo
        Try
            Return PrelevaAnagraficaIndirizzo(DBdata, Nothing, Codice)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Codice is an Integer, so it is put into the SQL unquoted. The loop keeps the last row read,
    ''' and there is no ORDER BY. If a company row and a shared row have the same code, which one is
    ''' returned is not fixed. With no match, ris stays at its Nothing value.
    ''' </summary>
    Public Function PrelevaAnagraficaIndirizzo(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Codice As Integer) As AnagraficaIndirizzo
        Try
            Dim ris As AnagraficaIndirizzo = Nothing

            Dim Sql As String = "SELECT * FROM an_enti_indi WHERE (DITTA='" & Utility.ValidateSQL(Login.Azienda) & "' OR DITTA='' OR DITTA IS NULL)"
            Sql = Sql & "  AND CODICE=" & Codice

            Dim Comando As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                Comando = New OdbcCommand(Sql, DBdata)
            Else
                Comando = New OdbcCommand(Sql, DBdata, DBdataTran)
            End If
            Dim Adattatore As New OdbcDataAdapter(Comando)
            Dim Tabella As New DataTable
            Adattatore.Fill(Tabella)

            Dim RigheDati As IEnumerator = Tabella.Rows.GetEnumerator
            While RigheDati.MoveNext
                ris = RiempiStrutturaAnagraficaIndirizzo(RigheDati)
            End While

            Return ris
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection for a lookup by GLN code and delegates with no transaction.
    ''' </summary>
    Public Function PrelevaAnagraficaIndirizzoDaCodGLN(ByVal CodiceGLN As String) As AnagraficaIndirizzo
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim Ritorno As AnagraficaIndirizzo
            Ritorno = PrelevaAnagraficaIndirizzoDaCodGLN(DBData, Nothing, CodiceGLN)

            DBData.Close()
            Return Ritorno
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    Public Function PrelevaAnagraficaIndirizzoDaCodGLN(ByRef DBdata As OdbcConnection, ByVal CodiceGLN As String) As AnagraficaIndirizzo
        Try
            Return PrelevaAnagraficaIndirizzoDaCodGLN(DBdata, Nothing, CodiceGLN)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Only rows with a NULL or empty STATO are searched. CodiceGLN goes through
    ''' Utility.ValidateString instead of ValidateSQL before it is quoted into the SQL. As in the
    ''' lookup by code, the last matching row wins, and an unknown GLN leaves the result at Nothing.
    ''' </summary>
    Public Function PrelevaAnagraficaIndirizzoDaCodGLN(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceGLN As String) As AnagraficaIndirizzo
        Try
            Dim ris As AnagraficaIndirizzo = Nothing

            Dim Sql As String = "SELECT * FROM an_enti_indi WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Utility.ValidateSQL(Login.Azienda) & "') AND (STATO IS NULL OR STATO = '')"
            Sql = Sql & "  AND CODICEGLN='" & Utility.ValidateString(CodiceGLN, CType(4, TelnoVan.TelnoVan.MatchType)) & "'"

            Dim Comando As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                Comando = New OdbcCommand(Sql, DBdata)
            Else
                Comando = New OdbcCommand(Sql, DBdata, DBdataTran)
            End If
            Dim Adattatore As New OdbcDataAdapter(Comando)
            Dim Tabella As New DataTable
            Adattatore.Fill(Tabella)

            Dim RigheDati As IEnumerator = Tabella.Rows.GetEnumerator
            While RigheDati.MoveNext
                ris = RiempiStrutturaAnagraficaIndirizzo(RigheDati)
            End While

            Return ris
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection and passes Elemento, CodAs400 and CheckStato unchanged to the
    ''' overload that takes a connection. It logs any failure and returns Nothing.
    ''' </summary>
    Public Function RecuperaIndirizzoClienteInCodAS400(ByVal Elemento As String, ByVal CodAs400 As String, ByVal CheckStato As Boolean) As AnagraficaIndirizzo
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim Ritorno As AnagraficaIndirizzo = RecuperaIndirizzoClienteInCodAS400(DBData, Elemento, CodAs400, CheckStato)

            DBData.Close()
            Return Ritorno
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Delegates to the overload that also takes a transaction, passing Nothing, so the query runs
    ''' outside any transaction on the caller's open connection.
    ''' </summary>
    Public Function RecuperaIndirizzoClienteInCodAS400(ByRef DBData As OdbcConnection, ByVal Elemento As String, ByVal CodAs400 As String, ByVal CheckStato As Boolean) As AnagraficaIndirizzo
        Try
            Return RecuperaIndirizzoClienteInCodAS400(DBData, Nothing, Elemento, CodAs400, CheckStato)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#End Region

End Class
