Imports System.Data.Odbc
Imports TelnoVan
Imports System.CodeDom.Compiler
Imports System.Web
Imports System.Collections.Specialized
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniAnagrafiche

#Region "Causali di vendita"

#Region "Causali Vendita"

    ''' <summary>
    ''' Ritorna l'elenco delle causali vendita note al contatore..
    ''' </summary>
    ''' <param name="DBData"></param>
    ''' <param name="DBDataTran"></param>
    ''' <param name="CodiceContatore">Codice del contatore di cui si vuole estrarre l'elenco delle causali vendita</param>
    ''' <param name="Documento">ATTENZIONE: questo campo non si riferisce alla causale vendita ma ad uno dei parametri di documento sui contatori .
    ''' In quanto il parametro di documento è unico senza suddivisione tra vendita e altri movimenti tipo, prima bisogna trovare le causali di vendita a cui il documento è abbinato e poi recupare il contatore di dette causali.</param>
    ''' <returns>ID delle causali di vendita note. ATTENZIONE: questo valore in formato stringa rappresenta lo string_agg di più ID. </returns>
    ''' <remarks></remarks>
    Public Function RecuperaCausaliVenditaDaCodiceContatore(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal CodiceContatore As String, ByVal Documento As String) As String
        Try
            Dim CausaleVendita As CausaleVendita
            Dim FunzioniPegasoWeb = New FunzioniPegasoWeb(Login)

            Dim toReturn As String = ""

            ' Every value of TipoCausaleVendita is scanned. A code listed under more than one type
            ' is added once only, because of the duplicate check below.
            Dim arrayTipoCausaleVendita As Array = [Enum].GetValues(GetType(TipoCausaleVendita))
            For Each tipocausale As Integer In arrayTipoCausaleVendita
                If Not TIPI_CAUSALI_VENDITA.ContainsKey(tipocausale) Then Continue For
                Dim listacausaliventite As String = RecuperaCausaliVenditaDaTipo(DBData, DBDataTran, CType(tipocausale, TipoCausaleVendita))
                If (If(listacausaliventite, "")).Trim() <> "" Then
                    For Each siglaCausale In listacausaliventite.Split(",")
                        CausaleVendita = RecuperaCausaleVendita(DBData, DBDataTran, siglaCausale)
                        ' A code that is listed for a type but cannot be read back aborts the
                        ' whole search, and the caller receives Nothing.
                        If (If(CausaleVendita.Codice, "")).Trim() = "" Then Throw New Exception("er_REcuperaCausaleVendita_" & siglaCausale)

                        ' Only the first entry of the collection returned by
                        ' recuperaConfNumDocDaCausale is used, as the configuration list for this
                        ' causale and document.
                        Dim listaRisultatoCodicedocumenti As ArrayList = FunzioniPegasoWeb.recuperaConfNumDocDaCausale(DBData, DBDataTran, Documento, FunzioniAnagrafiche.TipoCausale.Vendita, CausaleVendita.TipoCausale, CausaleVendita.Codice).Values(0)
                        ' If any causale has no number configuration for Documento, the whole call
                        ' is abandoned and returns Nothing, not a partial list.
                        If listaRisultatoCodicedocumenti.Count <= 0 Then Throw New Exception("er_recuperaConfNumDocDaCausale_" & Documento)

                        For Each confCodici As FunzioniPegasoWeb.confCodici In listaRisultatoCodicedocumenti
                            If confCodici.codice = CodiceContatore Then
                                ' The list and the code are both wrapped in commas so that only
                                ' whole codes match. For example, with toReturn "A10," the code
                                ' "A1" is not found and gets added.
                                If Not ("," & toReturn & ",").Contains("," & CausaleVendita.Codice & ",") Then
                                    toReturn &= CausaleVendita.Codice & ","
                                End If
                            End If
                            ' The loop always stops after the first configuration entry, so only
                            ' that entry's code is compared with CodiceContatore.
                            Exit For
                        Next
                    Next
                End If
            Next
            ' This removes the separator left after the last code, so "V1,V2," becomes "V1,V2".
            ' When nothing matched, the result stays empty.
            If toReturn.EndsWith(",") Then toReturn = toReturn.TrimEnd(",")

            RecuperaCausaliVenditaDaCodiceContatore = toReturn
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaCausaliVenditaDaCodiceContatore = Nothing
        End Try
    End Function

#End Region

#Region "Documento fattura elettronica"

    ''' <summary>
    ''' Restituisce l'elenco delle causali vendita associate ai documenti fattura elettronica
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RecuperaListaCausaliFattEle() As ArrayList
        Dim DBData As New OdbcConnection                                          'Creo una nuova connessione.

        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim toReturn As ArrayList = RecuperaListaCausaliFattEle(DBData)
            DBData.Close()

            Return toReturn
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Restituisce l'elenco delle causali vendita associate ai documenti fattura elettronica
    ''' </summary>
    ''' <param name="DBData">Connessione al database dati</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RecuperaListaCausaliFattEle(ByRef DBData As OdbcConnection) As ArrayList
        Try
            Return RecuperaListaCausaliFattEle(DBData, Nothing)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Restituisce l'elenco delle causali vendita associate ai documenti fattura elettronica
    ''' </summary>
    ''' <param name="DBData">Connessione al database dati</param>
    ''' <param name="DBDataTran">Transazione in uso</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RecuperaListaCausaliFattEle(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction) As ArrayList
        Try
            Dim ToReturn As New ArrayList
            Dim Istruzione As String
            Dim Comando As OdbcCommand
            Dim Adattatore As OdbcDataAdapter
            Dim Tabella As DataTable

            ' Rows with an empty or null DITTA are shared by every company. Rows with a non-empty
            ' STATO are never returned.
            Istruzione = "SELECT CODICE FROM an_causaliven WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO = '') AND NOFATTELE = 0"
            ' The comma-separated list of transmission document types becomes a quoted IN list, so
            ' "A,B" becomes 'A','B'. The & "" keeps a Nothing result from throwing before Trim.
            Istruzione &= " AND TIPODOCTRASM IN('" & (RecuperaListaCodTipoDocTrasmDaFlusso(DBData, DBDataTran, 1 & "," & 4 & "," & 2) & "").Trim.Replace(",", "','") & "')"

            Comando = Nothing
            ' When the connection has a pending transaction, the command must be given that
            ' transaction, otherwise ADO.NET refuses to execute it. With Nothing it runs outside
            ' any transaction.
            If DBDataTran IsNot Nothing Then
                Comando = New OdbcCommand(Istruzione, DBData, DBDataTran)
            Else
                Comando = New OdbcCommand(Istruzione, DBData)
            End If
            ' When Login.Azienda is Nothing, an empty string is bound instead, so only the shared
            ' rows match.
            Comando.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))


            Adattatore = New OdbcDataAdapter(Comando)
            Tabella = New DataTable
            Adattatore.Fill(Tabella)

            For Each Riga As DataRow In Tabella.Rows
                ToReturn.Add(Riga("CODICE"))
            Next
            Return ToReturn
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Ritorna le causali di vendita da considerare per inviare l'ordine al vettore in automatico.
    ''' </summary>
    ''' <returns>Lista causali vendita</returns>
    ''' <remarks></remarks>
    Public Function RecuperaCausaliVenPerInvioVettAuto() As String
        Dim ToReturn As String

        Dim DBData As New OdbcConnection

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            ToReturn = RecuperaCausaliVenPerInvioVettAuto(DBData)

            DBData.Close()

            Return ToReturn
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        Finally
            ' This closes the connection when an exception was thrown after Open, because the
            ' Close in the Try block was then skipped.
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Ritorna le causali di vendita da considerare per inviare l'ordine al vettore in automatico.
    ''' </summary>
    ''' <param name="DBData">Perando la connessione in ref il metodo chiamante si assumerà il compito di chiudere la connessione</param>
    ''' <returns>Lista causali vendita</returns>
    ''' <remarks></remarks>
    Public Function RecuperaCausaliVenPerInvioVettAuto(ByRef DBData As OdbcConnection) As String

        Try
            Return RecuperaCausaliVenPerInvioVettAuto(DBData, Nothing)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Ritorna le causali di vendita da considerare per inviare l'ordine al vettore in automatico.
    ''' </summary>
    ''' <param name="DBData">Perando la connessione in ref il metodo chiamante si assumerà il compito di chiudere la connessione</param>
    ''' <param name="DBDataTran"></param>
    ''' <returns>Lista causali vendita</returns>
    ''' <remarks></remarks>
    Public Function RecuperaCausaliVenPerInvioVettAuto(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction) As String

        Try
            Dim Istruzione As String

            Dim Tabella As DataTable
            Dim Comando As OdbcCommand
            Dim Adattatore As OdbcDataAdapter
            Dim Riga As DataRow


            ' Codes are returned as a single comma-separated string, in the same format as the MRP
            ' and provvigioni lists.
            Istruzione = "SELECT CODICE FROM an_causaliven WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND (STATO IS NULL OR STATO = '') "
            Istruzione &= "   AND ESCLUDIINVIOVETTAUTO = 0 "

            If DBDataTran Is Nothing Then
                Comando = New OdbcCommand(Istruzione, DBData)
            Else
                Comando = New OdbcCommand(Istruzione, DBData, DBDataTran)
            End If
            Comando.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))

            Adattatore = New OdbcDataAdapter(Comando)
            Tabella = New DataTable
            Adattatore.Fill(Tabella)

            Dim ToReturn As String = ""
            For Each Riga In Tabella.Rows
                ToReturn = ToReturn & Riga("CODICE") & ","
            Next
            If ToReturn.EndsWith(",") Then ToReturn = ToReturn.TrimEnd(",")
            Return ToReturn
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' On error this overload returns Nothing, not an empty string. The one-argument
            ' overload passes that Nothing on to its caller.
            Return Nothing

        End Try
    End Function


#End Region

#Region "Masterizzazione fpmas"

    ''' <summary>
    ''' Ritorna l'elenco delle causali vendita da escludere per il mrp.
    ''' </summary>
    ''' <returns>Lista causali vendita</returns>
    ''' <remarks></remarks>
    Public Function RecuperaListaCausaliVenEscluseMRP() As String
        Dim ToReturn As String

        Dim DBData As New OdbcConnection

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            ToReturn = RecuperaListaCausaliVenEscluseMRP(DBData)

            DBData.Close()

            Return ToReturn
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Ritorna l'elenco delle causali vendita da escludere per il mrp.
    ''' </summary>
    ''' <param name="DBData">Perando la connessione in ref il metodo chiamante si assumerà il compito di chiudere la connessione</param>
    ''' <returns>Lista causali vendita</returns>
    ''' <remarks></remarks>
    Public Function RecuperaListaCausaliVenEscluseMRP(ByRef DBData As OdbcConnection) As String

        Try
            Return RecuperaListaCausaliVenEscluseMRP(DBData, Nothing)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Ritorna l'elenco delle causali vendita da escludere per il mrp.
    ''' </summary>
    ''' <param name="DBdataTran">Perando la connessione in ref il metodo chiamante si assumerà il compito di chiudere la connessione</param>
    ''' <returns>Lista causali vendita</returns>
    ''' <remarks></remarks>
    Public Function RecuperaListaCausaliVenEscluseMRP(ByRef DBData As OdbcConnection,
                                                      ByRef DBDataTran As OdbcTransaction) As String

        Try

            Dim Istruzione As String

            Dim Tabella As DataTable
            Dim Comando As OdbcCommand
            Dim Adattatore As OdbcDataAdapter
            Dim Riga As DataRow

            Istruzione = "SELECT CODICE FROM an_causaliven WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND (STATO IS NULL OR STATO = '') "
            ' Only causali flagged with ESCLUDIMRP = 1 are listed. An empty string means none are
            ' excluded, or an error was logged.
            Istruzione &= " AND ESCLUDIMRP = 1 "


            If DBDataTran Is Nothing Then
                Comando = New OdbcCommand(Istruzione, DBData)
            Else
                Comando = New OdbcCommand(Istruzione, DBData, DBDataTran)
            End If
            Comando.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))

            Adattatore = New OdbcDataAdapter(Comando)

            Tabella = New DataTable

            Adattatore.Fill(Tabella)

            Dim ToReturn As String = ""
            For Each Riga In Tabella.Rows
                ToReturn = ToReturn & Riga("CODICE") & ","
            Next
            If ToReturn.EndsWith(",") Then ToReturn = ToReturn.TrimEnd(",")
            Return ToReturn
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""

        End Try
    End Function

#End Region

#Region "Provvigioni"
    ''' <summary>
    ''' Lista delle causali da considerare per il gestionale provvigioni.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RecuperaListaCausaliVenProvvigioni() As String
        Dim ToReturn As String

        Dim DBData As New OdbcConnection

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            ToReturn = RecuperaListaCausaliVenProvvigioni(DBData)

            DBData.Close()

            Return ToReturn
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Lista delle causali da considerare per il gestionale provvigioni.
    ''' </summary>
    ''' <returns>ATTENZIONE: questa funzione NON chiude la connessione. Il metodo chiamante se ne deve fare carico al termine delle operazioni.</returns>
    ''' <remarks></remarks>
    Public Function RecuperaListaCausaliVenProvvigioni(ByRef DBData As OdbcConnection) As String
        Try
            Return RecuperaListaCausaliVenProvvigioni(DBData, Nothing)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Lista delle causali da considerare per il gestionale provvigioni.
    ''' </summary>
    ''' <returns>ATTENZIONE: questa funzione NON chiude la connessione. Il metodo chiamante se ne deve fare carico al termine delle operazioni.</returns>
    ''' <remarks></remarks>
    Public Function RecuperaListaCausaliVenProvvigioni(ByRef DBdata As OdbcConnection,
                                                       ByRef DBdataTran As OdbcTransaction) As String

        Try

            Dim Istruzione As String

            Dim Tabella As DataTable
            Dim Comando As OdbcCommand
            Dim Adattatore As OdbcDataAdapter
            Dim Riga As DataRow

            Istruzione = "SELECT CODICE FROM an_causaliven WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND (STATO IS NULL OR STATO = '') "
            ' Only causali flagged with CONSIDERAINPROVVIGIONI = 1 are listed. On error an empty
            ' string is returned, the same as for no matches.
            Istruzione &= " AND CONSIDERAINPROVVIGIONI = 1 "

            If DBdataTran Is Nothing Then
                Comando = New OdbcCommand(Istruzione, DBdata)
            Else
                Comando = New OdbcCommand(Istruzione, DBdata, DBdataTran)
            End If
            Comando.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))

            Adattatore = New OdbcDataAdapter(Comando)
            Tabella = New DataTable
            Adattatore.Fill(Tabella)

            Dim ToReturn As String = ""
            For Each Riga In Tabella.Rows
                ToReturn = ToReturn & Riga("CODICE") & ","
            Next
            If ToReturn.EndsWith(",") Then ToReturn = ToReturn.TrimEnd(",")
            Return ToReturn
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        End Try
    End Function

#End Region

#End Region

#Region "Causali di vendita default"

    ''' <summary>
    ''' This opens its own connection and transaction, so the insert and the key read-back are
    ''' committed together or rolled back together. It returns the new key, or -1 on any failure.
    ''' </summary>
    Public Function InserisciCausaleVenditaDefault(ByVal LocaEst As LocaEst, ByVal Nazione As String, ByVal Causale As String, ByVal Cliente As String) As Integer
        Dim DBData As New OdbcConnection                                          'Creo una nuova connessione.
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            DBDataTran = DBData.BeginTransaction

            Dim Chiave As Integer = InserisciCausaleVenditaDefault(DBData, DBDataTran, LocaEst, Nazione, Causale, Cliente)
            ' The inner overload signals failure with -1. Any key that is not positive triggers
            ' the rollback in the Catch block.
            If Chiave <= 0 Then Throw New Exception("Er_InserisciCausaleVenditaDefault_" & LocaEst & "_" & Nazione & "_" & Causale)
            DBDataTran.Commit()

            DBData.Close()

            Return Chiave
        Catch ex As Exception
            ' The rollback undoes both the insert and any partial work when the inner call fails
            ' or commit throws.
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()

            Utility.LogRecord(ex, Login.Utente)

            Return -1
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' This works on the caller's connection and transaction and never commits or closes them. It
    ''' returns the new CHIAVE, or -1.
    ''' </summary>
    Public Function InserisciCausaleVenditaDefault(ByRef DBdata As OdbcConnection,
                               ByRef DBdataTran As OdbcTransaction,
                               ByVal LocaEst As LocaEst, ByVal Nazione As String, ByVal Causale As String, ByVal Cliente As String) As Integer
        Try
            Dim Istruzione As String
            'Popolo una nuova istruzione sql di inserimento nella tabella causali vendita default.
            Istruzione = "INSERT INTO pw_causven_def (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,STATO,DITTA,LOCAEST,NAZIONE,CAUSALE,CLIENTE)"
            ' The new row starts with INUSE 0, empty lock fields and an empty STATO, and it is
            ' stamped with the current time, user and program.
            Istruzione &= " VALUES(0,'','',CURRENT_TIMESTAMP,?,?,'',?,"
            ' LocaEst is concatenated as the numeric value of the enum rather than passed as a
            ' parameter. The remaining ? placeholders must stay in the same order as the
            ' AddWithValue calls below.
            Istruzione &= LocaEst & ","
            Istruzione &= "?,"
            Istruzione &= "?,"
            Istruzione &= "?"
            Istruzione &= ")"

            Dim Comando As OdbcCommand
            If DBdataTran Is Nothing Then
                Comando = New OdbcCommand(Istruzione, DBdata)          'Genero il comando da lanciare.
            Else
                Comando = New OdbcCommand(Istruzione, DBdata, DBdataTran)          'Genero il comando da lanciare.
            End If
            ' ODBC binds ? placeholders by position, so the order of these parameters must match
            ' the column order in the VALUES clause. Their names are ignored.
            Comando.Parameters.AddWithValue("@PWUTENTE", If(Login.Utente, ""))
            Comando.Parameters.AddWithValue("@PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))
            Comando.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))
            Comando.Parameters.AddWithValue("@NAZIONE", If(Nazione, ""))
            Comando.Parameters.AddWithValue("@CAUSALE", If(Causale, ""))
            Comando.Parameters.AddWithValue("@CLIENTE", If(Cliente, ""))

            ' Exactly one inserted row is required. Any other count becomes a failure, and this
            ' method returns -1.
            If Comando.ExecuteNonQuery <> 1 Then Throw New Exception("er_InserisciCausaleVenditaDefault")


            'Rileggo la chiave dell'ultimo record inserito.
            Comando = New OdbcCommand("SELECT MAX(CHIAVE) FROM pw_causven_def WHERE PWUTENTE=? AND PWPROGRAMMA=? AND DITTA=? AND LOCAEST=? AND NAZIONE=? AND CAUSALE=? AND CLIENTE=?", DBdata, DBdataTran)
            Comando.Parameters.AddWithValue("@PWUTENTE", If(Login.Utente, ""))
            Comando.Parameters.AddWithValue("@PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))
            Comando.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))
            Comando.Parameters.AddWithValue("@LOCAEST", CInt(LocaEst))
            Comando.Parameters.AddWithValue("@NAZIONE", If(Nazione, ""))
            Comando.Parameters.AddWithValue("@CAUSALE", If(Causale, ""))
            Comando.Parameters.AddWithValue("@CLIENTE", If(Cliente, ""))
            ' The new key is read back as the highest CHIAVE among the rows holding the values just
            ' inserted. It is read on the same connection and transaction as the insert.
            Dim ValoreChiave As Integer = Comando.ExecuteScalar

            InserisciCausaleVenditaDefault = ValoreChiave
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' This commits only if exactly one row was updated. Otherwise it rolls back and returns False.
    ''' </summary>
    Public Function ModificaCausaleVenditaDefault(Chiave As Integer, ByVal LocaEst As LocaEst, ByVal Nazione As String, ByVal Causale As String, ByVal Cliente As String) As Boolean
        Dim DBData As New OdbcConnection                                          'Creo una nuova connessione.
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            DBDataTran = DBData.BeginTransaction

            If ModificaCausaleVenditaDefault(DBData, DBDataTran, Chiave, LocaEst, Nazione, Causale, Cliente) = False Then Throw New Exception("Er_ModificaCausaleVenditaDefault_" & Chiave)

            DBDataTran.Commit()

            DBData.Close()

            Return True

        Catch ex As Exception
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()

            Utility.LogRecord(ex, Login.Utente)

            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' This uses the caller's connection and transaction without committing. It returns False when
    ''' the update does not touch exactly one row.
    ''' </summary>
    Public Function ModificaCausaleVenditaDefault(ByRef DBdata As OdbcConnection,
                                                  ByRef DBdataTran As OdbcTransaction,
                                                  ByVal Chiave As String, ByVal LocaEst As LocaEst, ByVal Nazione As String, ByVal Causale As String, ByVal Cliente As String) As Boolean
        Try
            Dim Istruzione As String

            'Popolo il comando sql di modifica dei record.
            Istruzione = "UPDATE pw_causven_def SET "
            Istruzione &= "PWDATA=CURRENT_TIMESTAMP,"
            Istruzione &= "PWUTENTE=?,"
            Istruzione &= "PWPROGRAMMA=?,"
            Istruzione &= "DITTA=?,"
            Istruzione &= "LOCAEST=" & LocaEst & ","
            Istruzione &= "NAZIONE=?,"
            Istruzione &= "CAUSALE=?,"
            Istruzione &= "CLIENTE=?"
            Istruzione &= " WHERE CHIAVE=?"


            Dim Comando As OdbcCommand
            If DBdataTran Is Nothing Then
                Comando = New OdbcCommand(Istruzione, DBdata)      'Genero il comando.    
            Else
                Comando = New OdbcCommand(Istruzione, DBdata, DBdataTran)      'Genero il comando.
            End If
            ' These parameters are bound by position in SET order, with CHIAVE last for the WHERE
            ' clause.
            Comando.Parameters.AddWithValue("@PWUTENTE", If(Login.Utente, ""))
            Comando.Parameters.AddWithValue("@PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))
            Comando.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))
            Comando.Parameters.AddWithValue("@NAZIONE", If(Nazione, ""))
            Comando.Parameters.AddWithValue("@CAUSALE", If(Causale, ""))
            Comando.Parameters.AddWithValue("@CLIENTE", If(Cliente, ""))
            ' In this overload Chiave is a string and is converted here. A non-numeric value
            ' throws, and the method returns False.
            Comando.Parameters.AddWithValue("@CHIAVE", CInt(Chiave))


            ' Zero updated rows, for example when the key does not exist, is treated as a failure.
            ' The wrapping overload then rolls back.
            If Comando.ExecuteNonQuery <> 1 Then Throw New Exception("er_ModificaCausaleVenditaDefault")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' This deletes in its own transaction. Anything other than a single deleted row is rolled
    ''' back.
    ''' </summary>
    Public Function EliminaCausaleVenditaDefault(ByVal Chiave As Integer) As Boolean
        Dim DBData As New OdbcConnection                                          'Creo una nuova connessione.
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            DBDataTran = DBData.BeginTransaction

            If EliminaCausaleVenditaDefault(DBData, DBDataTran, Chiave) = False Then Throw New Exception("Er_EliminaCausaleVenditaDefault_" & Chiave)
            DBDataTran.Commit()

            DBData.Close()

            Return True
        Catch ex As Exception
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()

            Utility.LogRecord(ex, Login.Utente)

            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' This uses the caller's connection and transaction and leaves committing to the caller.
    ''' </summary>
    Public Function EliminaCausaleVenditaDefault(ByRef DBdata As OdbcConnection,
                                                 ByRef DBdataTran As OdbcTransaction,
                                                 ByVal Chiave As Integer) As Boolean
        Try
            Dim ListaCampiWhere As New StringCollection

            ListaCampiWhere.Add("CHIAVE=" & Chiave)
            ' Exactly one deleted row counts as success. Zero or several rows make the method
            ' return False.
            If Utility.DeleteRecord(DBdata, DBdataTran, "pw_causven_def", ListaCampiWhere, True) <> 1 Then Throw New Exception("Er_EliminaCausaleVenditaDefault_" & Chiave)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            Return False
        End Try
    End Function

    ''' <summary>
    ''' This opens and closes its own connection.
    ''' </summary>
    Public Function PresenzaCausaleVenditaDefault(ByVal LocaEst As LocaEst, ByVal Nazione As String, Optional ByVal Cliente As String = "") As Boolean
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            ' No transaction is used here, so the read runs outside any pending transaction.
            Dim DBDataTran As OdbcTransaction = Nothing

            Dim toReturn As Boolean = PresenzaCausaleVenditaDefault(DBData, DBDataTran, LocaEst, Nazione, Cliente)


            DBData.Close()

            Return toReturn
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try

    End Function

    Public Function PresenzaCausaleVenditaDefault(ByRef DBdata As OdbcConnection,
                                                  ByVal LocaEst As LocaEst, ByVal Nazione As String, Optional ByVal Cliente As String = "") As Boolean
        Try
            Return PresenzaCausaleVenditaDefault(DBdata, Nothing, LocaEst, Nazione, Cliente)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            Return False
        End Try
    End Function

    ''' <summary>
    ''' This returns True only when exactly one default row matches. It does not commit and does not
    ''' close the connection.
    ''' </summary>
    Public Function PresenzaCausaleVenditaDefault(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction,
                                                  ByVal LocaEst As LocaEst, ByVal Nazione As String, Optional ByVal Cliente As String = "") As Boolean
        Try

            Dim Istruzione As String
            Dim Comando As OdbcCommand
            Dim Adattatore As OdbcDataAdapter
            Dim DS As DataTable

            ' This query does not filter on DITTA, unlike the causali list queries, so rows of
            ' every company are counted.
            Istruzione = "SELECT * FROM pw_causven_def WHERE LOCAEST=" & LocaEst & " AND NAZIONE=?"
            ' With an empty Cliente there is no customer filter, so rows of any customer for that
            ' LocaEst and Nazione are counted together.
            If If(Cliente, "") <> "" Then Istruzione &= " AND CLIENTE = ?"

            'Creo il comando da lanciare.
            Comando = Nothing
            If DBdataTran Is Nothing Then
                Comando = New OdbcCommand(Istruzione, DBdata)
            Else
                Comando = New OdbcCommand(Istruzione, DBdata, DBdataTran)
            End If
            Comando.Parameters.AddWithValue("@NAZIONE", If(Nazione, ""))
            ' The CLIENTE parameter is added only when its placeholder was added above. This keeps
            ' the positional order NAZIONE, CLIENTE.
            If If(Cliente, "") <> "" Then Comando.Parameters.AddWithValue("@CLIENTE", Cliente)

            Adattatore = New OdbcDataAdapter(Comando)
            DS = New Data.DataTable
            Adattatore.Fill(DS)

            ' One match means present and none means absent. Two or more matches are logged and
            ' reported as present.
            If DS.Rows.Count = 1 Then
                Return True
            ElseIf DS.Rows.Count = 0 Then
                Return False
            Else
                Utility.LogRecord(New Exception("er_presenzaCausaleVenditaDefault_" & LocaEst & "_" & Nazione), Login.Utente)
                Return True
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            Return False
        End Try

    End Function

#End Region

End Class
