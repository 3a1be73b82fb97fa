Imports System.Data.Odbc
Imports System.IO

Partial Public Class FunzioniPremi

#Region "Commenti"
    ''' <summary>
    ''' Recupera tutti i commenti legati a un premio
    ''' </summary>
    ''' <param name="DBdata">Connessione</param>
    ''' <param name="ChiaveCommento">int</param>
    ''' <returns>ArrayList</returns>
    ''' <remarks>
    ''' Ogni elemento di <c>ArrayList</c> è una <c>Hashtable</c> avente come chiavi i campi della tabella richiesti.
    ''' </remarks>
    Public Function RecuperaCommentoPremio(ByRef DBdata As OdbcConnection, ByVal ChiaveCommento As Integer) As ArrayList
        Try
            ' Nothing is passed as the transaction, so the read runs outside any transaction on
            ' the given connection.
            Return Me.RecuperaCommentoPremio(DBdata, Nothing, ChiaveCommento)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Recupera tutti i commenti legati a un premio
    ''' </summary>
    ''' <param name="DBdata">Connessione</param>
    ''' <param name="DBdataTran">Transazione</param>
    ''' <param name="ChiaveCommento">int</param>
    ''' <returns>ArrayList</returns>
    ''' <remarks>
    ''' Ogni elemento di <c>ArrayList</c> è una <c>Hashtable</c> avente come chiavi i campi della tabella richiesti.
    ''' </remarks>
    Public Function RecuperaCommentoPremio(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveCommento As Integer) As ArrayList
        'dichiarazioni
        Dim ArrayNote As ArrayList
        Dim ClNota As FunzioniCommenti

        Try
            ArrayNote = New ArrayList

            'Istanzio la classe per i commenti delle note
            ClNota = New FunzioniCommenti(Login)

            Dim WhereNota As New Specialized.StringCollection
            ' The filter is on column CHIAVE. An Integer renders only as digits with an optional
            ' minus sign, so the clause stays a plain number comparison.
            WhereNota.Add("CHIAVE=" & ChiaveCommento)

            Dim FieldToRead As New Specialized.StringCollection
            FieldToRead.Add("DATACREAZIONE")
            FieldToRead.Add("UTENTECREAZIONE")

            ' The list created above is replaced by whatever PrelevaNote returns. On an exception
            ' the caller receives Nothing instead.
            ArrayNote = ClNota.PrelevaNote(DBdata, DBdataTran, "dt_premi_note", FunzioniCommenti.ModalitaRestituzioneNota.TextBox, WhereNota, FieldToRead, True, "", "")

            Return ArrayNote

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Routine che inserisce un commento legato al premio
    ''' <example>
    '''     <code>
    '''          Dim FunzPremi=new FunzioniPremi(Login)
    '''          Dim K As Integer=...
    '''          Dim Commento As String=...
    '''          Dim Ris As Boolean=FunzPremi.InserisciCommentoPremio(k,Commento)
    ''' </code>
    ''' </example>
    ''' </summary>
    ''' <param name="KPremio">Integer. Chiave del premio</param>
    ''' <param name="Commento">String. Commento</param>
    ''' <returns>Boolean. True se eseguito correttamente</returns>
    ''' <remarks>
    ''' Exceptions:
    ''' <list type="table">
    ''' <listheader>
    ''' <term>Eccezione</term> <description>Descrizione</description>
    ''' </listheader>
    ''' <item>
    ''' <term>er_InserisciCommentoPremio</term> <description>Errore generico inserimento commento</description>
    ''' </item>
    ''' <item>
    ''' <term>er_InserisciNuovoCommentoPremio</term> <description>Errore generico inserimento commento con routine principale</description>
    ''' </item>
    ''' </list>
    ''' </remarks>
    Public Function InserisciCommentoPremio(ByVal KPremio As Integer, ByVal Commento As String) As Boolean
        'dichiarazioni 
        Dim DBData As New OdbcConnection
        ' The transaction starts as Nothing so that the catch can tell whether BeginTransaction
        ' was ever reached.
        Dim DbAodbctran As OdbcTransaction = Nothing

        Try
            'Apro la connessione
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DbAodbctran = DBData.BeginTransaction

            ' The inner overload catches its own errors and returns False. Raising an exception
            ' here is what routes the failure to the rollback.
            If Not InserisciCommentoPremio(DBData, DbAodbctran, KPremio, Commento) Then
                Throw New Exception("er_InserisciCommentoPremio")
            End If

            DbAodbctran.Commit()
            'Chiudo la connessione
            DBData.Close()

            Return True

        Catch ex As Exception
            ' If Open fails, the transaction is still Nothing and there is nothing to roll back.
            If DbAodbctran IsNot Nothing Then DbAodbctran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' On success the connection is already closed. This check covers the exception path.
            If DBData.State <> Data.ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try

    End Function
    ''' <summary>
    ''' Inserisce un commento a un premio
    ''' </summary>
    ''' <param name="DBdata">Connessione</param>
    ''' <param name="DBdataTran">Transazione</param>
    ''' <param name="KPremio">Chiave premio</param>
    ''' <param name="Commento">Commento</param>
    ''' <returns>Boolean. True se eseguito correttamente</returns>
    ''' <remarks>
    ''' Exceptions:
    ''' <list type="table">
    ''' <listheader>
    ''' <term>Eccezione</term> <description>Descrizione</description>
    ''' </listheader>
    ''' <item>
    ''' <term>er_InserisciNuovoCommentoPremio</term> <description>errore generico inserimento nuovo commento con routine principale</description>
    ''' </item>
    ''' </list>
    ''' </remarks>
    Public Function InserisciCommentoPremio(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal KPremio As Integer, ByVal Commento As String) As Boolean
        'dichiarazioni
        Dim ClNota As FunzioniCommenti
        Dim HashNota As Hashtable
        Dim ChiaveNota As Integer

        Try
            'Istanzio la classe per i commenti delle note
            ClNota = New FunzioniCommenti(Login)

            Dim NewHashNota As New Hashtable

            NewHashNota.Add("CHIAVEPREMIO", KPremio)
            NewHashNota.Add("UTENTECREAZIONE", Login.Utente)
            ' The creation date is stored as text in 24-hour, zero-padded, year-first form built
            ' from local time, so it sorts correctly as a string.
            NewHashNota.Add("DATACREAZIONE", Date.Now.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture))

            ' HashNota refers to the same Hashtable as NewHashNota, not to a copy.
            HashNota = NewHashNota

            ChiaveNota = ClNota.InserisciNuovoCommento(DBdata, DBdataTran, "dt_premi_note", HashNota, Commento, True, "", False, "", False)
            ' A note key <= 0 from InserisciNuovoCommento means the insert failed.
            If ChiaveNota <= 0 Then Throw New Exception("er_InserisciNuovoCommentoPremio")

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Routine che modifica un commento legato al premio
    ''' <example>
    '''     <code>
    '''          Dim FunzPremi=new FunzioniPremi(Login)
    '''          Dim K As Integer=...
    '''          Dim Commento As String=...
    '''          Dim Ris As Boolean=FunzPremi.ModificaCommentoPremio(k,Commento)
    ''' </code>
    ''' </example>
    ''' </summary>
    ''' <param name="KPremio">Integer. Chiave del premio</param>
    ''' <param name="Chiave">Integer. Chiave della nota</param>
    ''' <param name="Commento">String. Commento</param>
    ''' <returns>Boolean. True se eseguito correttamente</returns>
    ''' <remarks>
    ''' Exceptions:
    ''' <list type="table">
    ''' <listheader>
    ''' <term>Eccezione</term> <description>Descrizione</description>
    ''' </listheader>
    ''' <item>
    ''' <term>er_ModificaCommentoPremio</term> <description>Errore generico inserimento commento</description>
    ''' </item>
    ''' <item>
    ''' <term>er_ModificaCommentoPremio_K_{0]</term> <description>Errore generico modifica commento  premio, eccezione generica</description>
    ''' </item>
    ''' </list>
    ''' </remarks>
    Public Function ModificaCommentoPremio(ByVal Chiave As Integer, ByVal KPremio As Integer, ByVal Commento As String) As Boolean
        'dichiarazioni 
        Dim DBData As New OdbcConnection
        Dim DbAodbctran As OdbcTransaction = Nothing
        Dim Ris As Boolean

        Try
            'Apro la connessione
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DbAodbctran = DBData.BeginTransaction

            ' Only Chiave identifies the note to change; the wrapper forwards no other key.
            Ris = ModificaCommentoPremio(DBData, DbAodbctran, Chiave, Commento)

            If Not Ris Then
                Throw New Exception("er_ModificaCommentoPremio")
            End If

            DbAodbctran.Commit()
            'Chiudo la connessione
            DBData.Close()

            Return True

        Catch ex As Exception
            If DbAodbctran IsNot Nothing Then DbAodbctran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> Data.ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try

    End Function
    ''' <summary>
    ''' Modifica un commento a un premio
    ''' </summary>
    ''' <param name="DBdata">Connessione</param>
    ''' <param name="DBdataTran">Transazione</param>
    ''' <param name="Chiave">Chiave nota</param>
    ''' <param name="Commento">Commento</param>
    ''' <returns>Boolean. True se eseguito correttamente</returns>
    ''' <remarks>
    ''' Exceptions:
    ''' <list type="table">
    ''' <listheader>
    ''' <term>Eccezione</term> <description>Descrizione</description>
    ''' </listheader>
    ''' <item>
    ''' <term>er_ModificaCommentoPremio_K_{0]</term> <description>Errore generico modifica commento</description>
    ''' </item>
    ''' </list>
    ''' </remarks>
    Public Function ModificaCommentoPremio(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer, ByVal Commento As String) As Boolean
        'dichiarazioni
        Dim ClNota As FunzioniCommenti

        Try
            'Istanzio la classe per i commenti delle note
            ClNota = New FunzioniCommenti(Login)

            ' An empty collection is passed, so no extra fields are requested from
            ' ModificaCommento.
            Dim FieldtoReadNota As New Specialized.StringCollection

            If Not ClNota.ModificaCommento(DBdata, DBdataTran, "dt_premi_note", CStr(Chiave), Commento, FieldtoReadNota, False, True) Then
                ' The error text carries the note key. For example, key 42 gives
                ' "er_ModificaCommentoPremio_K_42".
                Throw New Exception("er_ModificaCommentoPremio_K_" & Chiave)
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Routine che elimina un commento legato al premio
    ''' <example>
    '''     <code>
    '''          Dim FunzPremi=new FunzioniPremi(Login)
    '''          Dim K As Integer=...
    '''          Dim Ris As Boolean=FunzPremi.EliminaCommentoPremio(K)
    ''' </code>
    ''' </example>
    ''' </summary>
    ''' <param name="ChiaveCommento">String. Chiave commento</param>
    ''' <returns>Boolean. True se eseguito correttamente</returns>
    ''' <remarks>
    ''' Exceptions:
    ''' <list type="table">
    ''' <listheader>
    ''' <term>Eccezione</term> <description>Descrizione</description>
    ''' </listheader>
    ''' <item>
    ''' <term>er_EliminaCommento_{0}</term> <description>Errore generico eliminazione commento</description>
    ''' </item>
    ''' </list>
    ''' </remarks>
    Public Function EliminaCommentoPremio(ByVal ChiaveCommento As Integer) As Boolean
        'dichiarazioni 
        Dim DBData As New OdbcConnection
        Dim DbAodbctran As OdbcTransaction = Nothing
        Dim Ris As Boolean

        Try
            'Apro la connessione
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DbAodbctran = DBData.BeginTransaction

            ' If the inner call fails, it has already logged "er_EliminaCommento_" plus the key.
            ' This wrapper then logs the same text a second time.
            Ris = EliminaCommentoPremio(DBData, DbAodbctran, ChiaveCommento)

            If Not Ris Then
                Throw New Exception("er_EliminaCommento_" & ChiaveCommento)
            End If

            DbAodbctran.Commit()
            'Chiudo la connessione
            DBData.Close()

            Return True

        Catch ex As Exception
            If DbAodbctran IsNot Nothing Then DbAodbctran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> Data.ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try

    End Function
    ''' <summary>
    ''' Elimina un commento
    ''' </summary>
    ''' <param name="DBdata">Connessione</param>
    ''' <param name="DBdataTran">Transazione</param>
    ''' <param name="ChiaveCommento">Chiave commento</param>
    ''' <returns>Boolean. True se eseguito correttamente.</returns>
    ''' <remarks>
    ''' Exceptions:
    ''' <list type="table">
    ''' <listheader>
    ''' <term>Eccezione</term> <description>Descrizione</description>
    ''' </listheader>
    ''' <item>
    ''' <term>er_EliminaCommento_{0}</term> <description>Errore generico eliminazione commento</description>
    ''' </item>
    ''' </list>
    ''' </remarks>
    Public Function EliminaCommentoPremio(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveCommento As Integer) As Boolean
        'dichiarazioni
        Dim ClNota As FunzioniCommenti
        Dim WhereNote As Specialized.StringCollection

        Try
            'Istanzio la classe per i commenti delle note
            ClNota = New FunzioniCommenti(Login)

            WhereNote = New Specialized.StringCollection
            ' The filter has the same form as in RecuperaCommentoPremio: column CHIAVE equal to
            ' the integer key.
            WhereNote.Add("CHIAVE=" & ChiaveCommento)

            If Not ClNota.EliminaCommento(DBdata, DBdataTran, "dt_premi_note", WhereNote) Then
                Throw New Exception("er_EliminaCommento_" & ChiaveCommento)
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
#End Region

#Region "Testi"
    ''' <summary>
    ''' Ritorna un <see cref="TestoPremio"></see> dato un elemento di una tabella dt_premi_testo
    ''' </summary>
    ''' <param name="RigheDati">IEnumerator. Enumeratore</param>
    ''' <returns><see cref="TestoPremio"></see></returns>
    ''' <remarks></remarks>
    Private Function RiempiStrutturaTestoPremio(ByRef RigheDati As IEnumerator) As TestoPremio
        Try

            Dim Testo As New TestoPremio
            With Testo
                ' Columns are read straight from the row object. Any conversion failure lands in
                ' the catch, and the function returns Nothing instead of a partly filled
                ' structure.
                .Inuse = RigheDati.Current("INUSE")
                .UserInuse = RigheDati.Current("USERINUSE")
                .PrgInuse = RigheDati.Current("PRGINUSE")
                .Chiave = RigheDati.Current("CHIAVE")
                .KPremio = RigheDati.Current("KPREMIO")
                ' & "" turns a DBNull column into "" before Trim and ToUpper. A value other than
                ' "A" or "T", after trimming and upper-casing, leaves TipoTesto unassigned.
                Select Case (RigheDati.Current("ATT_TEMP") & "").ToString.Trim.ToUpper
                    Case "A" : .TipoTesto = TipoTestoPremio.Attuale
                    Case "T" : .TipoTesto = TipoTestoPremio.Temporaneo
                End Select
                .Lingua = RigheDati.Current("LINGUA")
                .CodiceDocumento = RigheDati.Current("CODICEDOCUMENTO")
            End With
            Return Testo

        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Ritorna un oggetto <see cref="TestoPremio"></see> dato un testo premio
    ''' <example>
    '''     <code>
    '''         Dim FunzionePremi as new FunzioniPremi(Login)
    '''         Dim Chiave as Integer=...
    '''         Dim TestoP as PWKernel.FunzioniPremi.TestoPremio = FunzionePremi.RecuperaTestoPremio(Chiave)
    '''     </code>
    ''' </example>
    ''' </summary>
    ''' <param name="KTesto">Integer. Chiave del testo premio</param>
    ''' <returns><see cref="TestoPremio"></see></returns>
    ''' <remarks></remarks>
    Public Function RecuperaTestoPremio(ByVal KTesto As Integer) As TestoPremio
        'dichiarazioni 
        Dim DBData As New OdbcConnection

        Try
            'Apro la connessione
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            ' Nothing is passed as the transaction, so the lookup runs outside any transaction.
            Dim Premio As TestoPremio = RecuperaTestoPremio(DBData, Nothing, KTesto)

            'Chiudo la connessione
            DBData.Close()
            Return Premio

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> Data.ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try

    End Function
    ''' <summary>
    ''' Ritorna un oggetto <see cref="TestoPremio">TestoPremio</see> dato un testo premio
    ''' <example>
    '''     <code>
    '''         Dim FunzionePremi as new FunzioniPremi(Login)
    '''         Dim Chiave as Integer=...
    '''         Dim DBData as ... 
    '''         Dim TestoP as PWKernel.FunzioniPremi.TestoPremio = FunzionePremi.RecuperaTestoPremio(DBData,Chiave)
    '''     </code>
    ''' </example>
    ''' </summary>
    ''' <param name="DBdata">Connessione</param>
    ''' <param name="KTesto">Integer. Chiave testo premio</param>
    ''' <returns>PWKernel.FunzioniPremi.TestoPremio</returns>
    ''' <remarks></remarks>
    Public Function RecuperaTestoPremio(ByRef DBdata As OdbcConnection, ByVal KTesto As Integer) As TestoPremio
        Try
            Return RecuperaTestoPremio(DBdata, Nothing, KTesto)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Ritorna un oggetto <see cref="TestoPremio">TestoPremio</see> dato un testo premio
    ''' <example>
    '''     <code>
    '''         Dim FunzionePremi as new FunzioniPremi(Login)
    '''         Dim Chiave as Integer=...
    '''         Dim DBData as ... 
    '''         Dim DBDataTran as ... 
    '''         Dim TestoP as PWKernel.FunzioniPremi.TestoPremio = FunzionePremi.RecuperaTestoPremio(DBData,DBDataTran,Chiave)
    '''     </code>
    ''' </example>
    ''' </summary>
    ''' <param name="DBdata">Connessione</param>
    ''' <param name="DBdataTran">Transazione</param>
    ''' <param name="KTesto">Integer. Chiave testo premio</param>
    ''' <returns>PWKernel.FunzioniPremi.TestoPremio</returns>
    ''' <remarks></remarks>
    Public Function RecuperaTestoPremio(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal KTesto As Integer) As TestoPremio
        Try
            Dim Testo As New TestoPremio

            ' KTesto is an Integer, so the concatenated filter holds only a plain number.
            Dim SQLString As String = "SELECT * FROM dt_premi_testo WHERE CHIAVE=" & KTesto
            Dim Command As New OdbcCommand(SQLString, DBdata)
            ' When a transaction is supplied, the command must carry it, because ADO.NET rejects a
            ' command on a connection with a pending local transaction.
            If Not DBdataTran Is Nothing Then
                Command = New OdbcCommand(SQLString, DBdata, DBdataTran)
            End If

            Dim DirectoryDataAdapter As New OdbcDataAdapter(Command)
            Dim DirectoryDataTable As New DataTable
            DirectoryDataAdapter.Fill(DirectoryDataTable)


            Dim RigheDati As IEnumerator = DirectoryDataTable.Rows.GetEnumerator
            ' Every row overwrites Testo, so when several rows match, the last one read is
            ' returned. With no rows, the freshly built TestoPremio comes back rather than
            ' Nothing, and ModificaTestoPremio treats a Chiave <= 0 as "not found".
            While (RigheDati.MoveNext)
                Testo = RiempiStrutturaTestoPremio(RigheDati)
            End While

            Return Testo
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Ritorna un oggetto <see cref="TestoPremio">TestoPremio</see> dato un premio, la lingua e il tipo di testo
    ''' <example>
    '''     <code>
    '''         Dim FunzionePremi as new FunzioniPremi(Login)
    '''         Dim Chiave as Integer=...
    '''         Dim Lingua as String=...
    '''         Dim Tipo as TiposTestoPremio=...
    '''         Dim TestoP as PWKernel.FunzioniPremi.TestoPremio = FunzionePremi.RecuperaTestoPremio(Chiave,Lingua,Tipo)
    '''     </code>
    ''' </example>
    ''' </summary>
    ''' <param name="KPremio">Integer. Chiave premio</param>
    ''' <param name="Lingua">String. Lingua</param>
    ''' <param name="TipoTesto">PWKernel.FunzioniPremi.TipoTestoPremio. Tipo testo</param>
    ''' <returns>PWKernel.FunzioniPremi.TestoPremio</returns>
    ''' <remarks></remarks>
    Public Function RecuperaTestoPremio(ByVal KPremio As Integer, ByVal Lingua As String, ByVal TipoTesto As TipoTestoPremio) As TestoPremio
        'dichiarazioni 
        Dim DBData As New OdbcConnection

        Try
            'Apro la connessione
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim Testo As TestoPremio = RecuperaTestoPremio(DBData, Nothing, KPremio, Lingua, TipoTesto)

            'Chiudo la connessione
            DBData.Close()
            Return Testo

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> Data.ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Ritorna un oggetto <see cref="TestoPremio">TestoPremio</see> dato un premio, la lingua e il tipo di testo
    ''' <example>
    '''     <code>
    '''         Dim FunzionePremi as new FunzioniPremi(Login)
    '''         Dim Chiave as Integer=...
    '''         Dim Lingua as String=...
    '''         Dim Tipo as TiposTestoPremio=...
    '''         Dim DBData as ... 
    '''         Dim TestoP as PWKernel.FunzioniPremi.TestoPremio = FunzionePremi.RecuperaTestoPremio(DBData,Chiave,Lingua,Tipo)
    '''     </code>
    ''' </example>
    ''' </summary>
    ''' <param name="DBdata">Connessione</param>
    ''' <param name="KPremio">Integer. Chiave premio</param>
    ''' <param name="Lingua">String. Lingua</param>
    ''' <param name="TipoTesto">PWKernel.FunzioniPremi.TipoTestoPremio. Tipo testo</param>
    ''' <returns>PWKernel.FunzioniPremi.TestoPremio</returns>
    ''' <remarks></remarks>
    Public Function RecuperaTestoPremio(ByRef DBdata As OdbcConnection, ByVal KPremio As Integer, ByVal Lingua As String, ByVal TipoTesto As TipoTestoPremio) As TestoPremio
        Try
            Return RecuperaTestoPremio(DBdata, Nothing, KPremio, Lingua, TipoTesto)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Ritorna un oggetto <see cref="TestoPremio">TestoPremio</see> dato un premio, la lingua e il tipo di testo
    ''' <example>
    '''     <code>
    '''         Dim FunzionePremi as new FunzioniPremi(Login)
    '''         Dim Chiave as Integer=...
    '''         Dim Lingua as String=...
    '''         Dim Tipo as TiposTestoPremio=...
    '''         Dim DBData as ... 
    '''         Dim DBDataTran as ... 
    '''         Dim TestoP as PWKernel.FunzioniPremi.TestoPremio = FunzionePremi.RecuperaTestoPremio(DBData,DBDataTran,Chiave,Lingua,Tipo)
    '''     </code>
    ''' </example>
    ''' </summary>
    ''' <param name="DBdata">Connessione</param>
    ''' <param name="DBdataTran">Transazione</param>
    ''' <param name="KPremio">Integer. Chiave premio</param>
    ''' <param name="Lingua">String. Lingua</param>
    ''' <param name="TipoTesto">PWKernel.FunzioniPremi.TipoTestoPremio. Tipo testo</param>
    ''' <returns>PWKernel.FunzioniPremi.TestoPremio</returns>
    ''' <remarks></remarks>
    Public Function RecuperaTestoPremio(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal KPremio As Integer, ByVal Lingua As String, ByVal TipoTesto As TipoTestoPremio) As TestoPremio
        Try
            Dim Testo As New TestoPremio

            ' KPremio is an Integer, so the concatenation yields only digits and an optional minus
            ' sign. LINGUA is bound through the positional "?" placeholder instead.
            Dim SQLString As String = "SELECT * FROM dt_premi_testo WHERE KPREMIO=" & KPremio
            SQLString &= " AND LINGUA=?"
            ' Only Attuale and Temporaneo add an ATT_TEMP condition. Any other value leaves the
            ' query filtered only by prize and language.
            Select Case TipoTesto
                Case TipoTestoPremio.Attuale
                    SQLString &= " AND ATT_TEMP='A'"
                Case TipoTestoPremio.Temporaneo
                    SQLString &= " AND ATT_TEMP='T'"
            End Select

            Dim Command As New OdbcCommand(SQLString, DBdata)
            If Not DBdataTran Is Nothing Then
                Command = New OdbcCommand(SQLString, DBdata, DBdataTran)
            End If
            ' ODBC binds "?" placeholders by position, not by name, so this must stay the only
            ' parameter and match the single "?". Lingua & "" turns Nothing into an empty string.
            Command.Parameters.AddWithValue("LINGUA", Lingua & "")

            Dim DirectoryDataAdapter As New OdbcDataAdapter(Command)
            Dim DirectoryDataTable As New DataTable
            DirectoryDataAdapter.Fill(DirectoryDataTable)


            Dim RigheDati As IEnumerator = DirectoryDataTable.Rows.GetEnumerator
            ' The same last-row-wins rule applies here. When TipoTesto adds no ATT_TEMP filter,
            ' rows of both kinds match and whichever comes last is returned.
            While (RigheDati.MoveNext)
                Testo = RiempiStrutturaTestoPremio(RigheDati)
            End While

            Return Testo
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Ritorna un <see cref="ArrayList">ArrayList</see> di oggetti <see cref="TestoPremio">TestoPremio</see> dato un premio
    ''' <example>
    '''     <code>
    '''         Dim FunzionePremi as new FunzioniPremi(Login)
    '''         Dim ChiavePremio as Integer=...
    '''         Dim Testi as ArrayList = FunzionePremi.RecuperaTestiPremio(ChiavePremio)
    '''     </code>
    '''     <para>
    '''     Ogni elemento di <c>Testi</c> sarà un oggetto di tipo <see cref="TestoPremio">TestoPremio</see>
    '''     </para>
    ''' </example>
    ''' </summary>
    ''' <param name="KPremio">Integer. Chiave del premio</param>
    ''' <returns>ArrayList</returns>
    ''' <remarks></remarks>
    Public Function RecuperaTestiPremio(ByVal KPremio As Integer) As ArrayList
        'dichiarazioni 
        Dim DBData As New OdbcConnection

        Try
            'Apro la connessione
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            ' Assigning to the function name sets the return value. The Finally block still runs
            ' afterwards.
            RecuperaTestiPremio = Me.RecuperaTestiPremio(DBData, Nothing, KPremio)

            'Chiudo la connessione
            DBData.Close()

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaTestiPremio = Nothing
        Finally
            If DBData.State <> Data.ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try

    End Function
    ''' <summary>
    ''' Ritorna un <see cref="ArrayList">ArrayList</see> di oggetti <see cref="TestoPremio">TestoPremio</see> dato un premio
    ''' <example>
    '''     <code>
    '''         Dim FunzionePremi as new FunzioniPremi(Login)
    '''         Dim ChiavePremio as Integer=...
    '''         Dim DBData as ...
    '''         Dim Testi as ArrayList = FunzionePremi.RecuperaTestiPremio(DBData,ChiavePremio)
    '''     </code>
    '''     <para>
    '''     Ogni elemento di <c>Testi</c> sarà un oggetto di tipo <see cref="TestoPremio">TestoPremio</see>
    '''     </para>
    ''' </example>
    ''' </summary>
    ''' <param name="DBdata">Connessione</param>
    ''' <param name="KPremio">Integer. Chiave del premio</param>
    ''' <returns>ArrayList</returns>
    ''' <remarks></remarks>
    Public Function RecuperaTestiPremio(ByRef DBdata As OdbcConnection, ByVal KPremio As Integer) As ArrayList
        Try
            Return Me.RecuperaTestiPremio(DBdata, Nothing, KPremio)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Ritorna un <see cref="ArrayList">ArrayList</see> di oggetti <see cref="TestoPremio">TestoPremio</see> dato un premio
    ''' <example>
    '''     <code>
    '''         Dim FunzionePremi as new FunzioniPremi(Login)
    '''         Dim ChiavePremio as Integer=...
    '''         Dim DBData as ...
    '''         Dim DBDataTran as ...
    '''         Dim Testi as ArrayList = FunzionePremi.RecuperaTestiPremio(DBData,DBDataTran,ChiavePremio)
    '''     </code>
    '''     <para>
    '''     Ogni elemento di <c>Testi</c> sarà un oggetto di tipo <see cref="TestoPremio">TestoPremio</see>
    '''     </para>
    ''' </example>
    ''' </summary>
    ''' <param name="DBdata">Connessione</param>
    ''' <param name="DBdataTran">Transazione</param>
    ''' <param name="KPremio">Integer. Chiave del premio</param>
    ''' <returns>ArrayList</returns>
    ''' <remarks></remarks>
    Public Function RecuperaTestiPremio(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal KPremio As Integer) As ArrayList
        Try
            Dim Testi As New ArrayList

            Dim SQLString As String = "SELECT * FROM dt_premi_testo WHERE KPREMIO=" & KPremio

            Dim Command As New OdbcCommand(SQLString, DBdata)
            If Not DBdataTran Is Nothing Then
                Command = New OdbcCommand(SQLString, DBdata, DBdataTran)
            End If

            Dim DirectoryDataAdapter As New OdbcDataAdapter(Command)
            Dim DirectoryDataTable As New DataTable
            DirectoryDataAdapter.Fill(DirectoryDataTable)


            Dim RigheDati As IEnumerator = DirectoryDataTable.Rows.GetEnumerator
            While (RigheDati.MoveNext)
                ' A row that fails to map is added to the list as Nothing, so callers may meet
                ' Nothing elements.
                Testi.Add(Me.RiempiStrutturaTestoPremio(RigheDati))
            End While

            Return Testi
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Routine per inserire testi legati al premio
    ''' <example>
    '''     <code>
    '''         Dim FunzPremi=new FunzioniPremi(Login)
    '''         Dim K As Integer=...
    '''         Dim Lingua As String=...
    '''         Dim Tipo As FunzPremi.TipoTestoPremio=...
    '''         Dim Path as String=...
    '''         Dim TestoDocumento as String=System.IO.File.ReadAllText(Path)
    '''         Dim Ris as Integer=FunzPremi.InserisciTestoPremio(K,Tipo,Lingua,TestoDocumento)
    '''     </code>
    '''     <para>
    '''     Ris conterrà la chiave del testo appena inserito oppure -1 in caso di errore
    '''     </para>
    ''' </example>
    ''' </summary>
    ''' <param name="KPremio">Integer. Chiave del premio</param>
    ''' <param name="TipoTesto">PWKernel.FunzioniPremi.TipoTestoPremio. Inserisce un testo attuale o temporaneo</param>
    ''' <param name="Lingua">String. Lingua dell'elenco</param>
    ''' <param name="TestoDocumento">Object</param>
    ''' <returns>Integer</returns>
    ''' <remarks>
    ''' Exceptions:
    ''' <list type="table">
    ''' <listheader>
    ''' <term>Eccezione</term> <description>Descrizione</description>
    ''' </listheader>
    ''' <item>
    ''' <term>er_InserisciTestoPremio</term> <description>Errore generico inserimento testo premio</description>
    ''' </item>
    ''' </list>
    ''' </remarks>
    Public Function InserisciTestoPremio(ByVal KPremio As Integer, ByVal TipoTesto As TipoTestoPremio, ByVal Lingua As String, ByVal TestoDocumento As Object) As Integer
        'dichiarazioni 
        Dim DBDATA As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Dim DBArchivio As New OdbcConnection
        Dim DBArchivioTran As OdbcTransaction = Nothing

        Try
            'Apro la connessione
            DBDATA.ConnectionString = Login.DBAziendaString
            DBDATA.Open()
            DBDataTran = DBDATA.BeginTransaction()

            DBArchivio.ConnectionString = Login.DBArchivioString
            ' The archive database has its own connection string and is opened after the company
            ' database.
            DBArchivio.Open()
            DBArchivioTran = DBArchivio.BeginTransaction()

            ' The archive and company work share one call, but they use two separate transactions
            ' on two connections. Each one is committed or rolled back on its own.
            Dim Chiave As Integer = InserisciTestoPremio(DBDATA, DBDataTran, DBArchivio, DBArchivioTran, KPremio, TipoTesto, Lingua, CStr(TestoDocumento))

            ' The inner overload catches its own errors and returns -1. A result <= 0 is turned
            ' into an exception so that the catch below rolls back both transactions.
            If Chiave <= 0 Then
                Throw New Exception("er_InserisciTestoPremio")
            End If

            DBDataTran.Commit()
            DBDataTran = Nothing
            DBArchivioTran.Commit()

            'Chiudo la connessione
            DBDATA.Close()
            DBArchivio.Close()

            Return Chiave

        Catch ex As Exception
            ' Each transaction is rolled back only if it was started. If opening the second
            ' connection fails, DBArchivioTran is still Nothing.
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            If DBArchivioTran IsNot Nothing Then DBArchivioTran.Rollback()

            Utility.LogRecord(ex, Login.Utente)
            Return -1
        Finally
            If DBDATA.State <> Data.ConnectionState.Closed Then
                DBDATA.Close()
            End If
            If DBArchivio.State <> Data.ConnectionState.Closed Then
                DBArchivio.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Routine per inserire testi legati al premio
    ''' <example>
    '''     <code>
    '''         Dim FunzPremi=new FunzioniPremi(Login)
    '''         Dim K As Integer=...
    '''         Dim Lingua As String=...
    '''         Dim Tipo As FunzPremi.TipoTestoPremio=...
    '''         Dim Path as String=...
    '''         Dim TestoDocumento as String=System.IO.File.ReadAllText(Path)
    '''         dim DBData as ...
    '''         Dim DBDataTran as ...
    '''         Dim DBDataArc as ...
    '''         Dim DBDataTranArc as ...
    '''         Dim Ris as Integer=FunzPremi.InserisciTestoPremio(DBData,DBDataTran,DBDataArc,DBDataTranArc,K,Tipo,Lingua,TestoDocumento)
    '''     </code>
    '''     <para>
    '''     Ris conterrà la chiave del testo appena inserito oppure -1 in caso di errore
    '''     </para>
    ''' </example>
    ''' </summary>
    ''' <param name="DBdata">Connessione</param>
    ''' <param name="DBdataTran">Transazione</param>
    ''' <param name="DBArchivio">Connessione archivio</param>
    ''' <param name="DBArchivioTran">Transazione archivio</param>
    ''' <param name="KPremio">Integer. Chiave del premio</param>
    ''' <param name="TipoTesto">PWKernel.FunzioniPremi.TipoTestoPremio. Inserisce un testo attuale o temporaneo</param>
    ''' <param name="Lingua">String. Lingua dell'elenco</param>
    ''' <param name="TestoDocumento">String</param>
    ''' <returns>Integer</returns>
    ''' <remarks>
    ''' Exceptions:
    ''' <list type="table">
    ''' <listheader>
    ''' <term>Eccezione</term> <description>Descrizione</description>
    ''' </listheader>
    ''' <item>
    ''' <term>er_SalvaFile</term> <description>Errore generico inserimento file allegato</description>
    ''' </item>
    ''' <item>
    ''' <term>er_InserisciTestoPremio</term> <description>Errore generico inserimento testo premio</description>
    ''' </item>
    ''' </list>
    ''' </remarks>
    Public Function InserisciTestoPremio(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef DBArchivio As OdbcConnection, ByRef DBArchivioTran As OdbcTransaction, ByVal KPremio As Integer, ByVal TipoTesto As TipoTestoPremio, ByVal Lingua As String, ByVal TestoDocumento As String) As Integer
        Try
            Dim ClsDocumentale As FunzioniDocumentale = New FunzioniDocumentale(Me.Login)
            Dim NomeFile As String = ""
            Select Case TipoTesto
                ' For example, language "IT" gives "TestoA_IT.txt" for a current text and
                ' "TestoT_IT.txt" for a temporary one. Any other TipoTesto leaves NomeFile empty.
                Case TipoTestoPremio.Attuale : NomeFile = "TestoA_" & Lingua & ".txt"
                Case TipoTestoPremio.Temporaneo : NomeFile = "TestoT_" & Lingua & ".txt"
            End Select

            Dim file As String = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.PathRelative, "TPRE", "PREMIO", KPremio, 0, "") & NomeFile
            ' The temporary name carries a timestamp with one-second resolution ("Temp" plus 12
            ' digits) followed by a unique identifier, so two inserts never share the same name.
            Dim TempFilePath As String = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.PathComplete, "GENERIC", "", "", 0, "") & "Temp" & Date.Now.ToString("yyMMddHHmmss") & "_" & Guid.NewGuid().ToString("N") & ".txt"


            ' The Using block closes the temporary file before SalvaFile is handed its path.
            Using sw As StreamWriter = New StreamWriter(TempFilePath)
                ' The incoming text is URL-decoded before it is written. For example, "a+b%2Fc" is
                ' stored as "a b/c", so callers must pass encoded text.
                sw.Write(System.Web.HttpUtility.UrlDecode(TestoDocumento))
            End Using

            ' The date argument is the eight-digit number yyyy*10000 + MM*100 + dd built from the
            ' local date. Its largest possible value, 99991231, fits in an Integer.
            Dim ChiaveDocumento As Integer = ClsDocumentale.SalvaFile(DBdata, DBdataTran, DBArchivio, DBArchivioTran, file, TempFilePath, 0, "Testo premio", "TPRE", "", "PREMIO", KPremio, Login.Utente, 0, "txt", CInt(Date.Now.ToString("yyyyMMdd")), FunzioniDocumentale.TipoPercorso.Relativo, 0, "", 0)
            ' The document is saved before the text row is inserted, because the new document key
            ' is written into CODICEDOCUMENTO. A key <= 0 stops the insert.
            If ChiaveDocumento <= 0 Then
                Throw New Exception("er_SalvaFile")
            End If

            ' The new key is the current maximum plus one. For example, a maximum of 41 gives 42.
            ' On an empty table MAX returns DBNull, which & "" turns into "", so the key stays 1.
            Dim ChiaveTesto As Integer = 1
            Dim SQLString As String = "SELECT MAX(CHIAVE) FROM dt_premi_testo"
            Dim Command As New OdbcCommand(SQLString, DBdata, DBdataTran)
            Dim ret As String = Command.ExecuteScalar & ""
            If ret <> "" Then
                ChiaveTesto = Integer.Parse(ret) + 1
            End If

            ' The value list below must line up one to one with these 13 columns. Keep both lists
            ' in the same order when adding or removing a column.
            SQLString = "INSERT INTO dt_premi_testo (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,"
            SQLString &= "CHIAVE,KPREMIO,ATT_TEMP,LINGUA,CODICEDOCUMENTO)"
            SQLString &= " VALUES(0,'','',"
            ' The two "?" placeholders bind by position to PWUTENTE and PWPROGRAMMA. They take the
            ' parameters in the order they are added further down.
            SQLString &= "CURRENT_TIMESTAMP,?,?,"
            SQLString &= "'" & Utility.ValidateString(Login.Azienda, TelnoVan.TelnoVan.MatchType.AlphaNumeric) & "','',"
            SQLString &= ChiaveTesto & ","
            SQLString &= KPremio & ","
            ' Only Attuale and Temporaneo append a value here. Any other TipoTesto leaves one
            ' value short of the column count, the insert fails, and the function returns -1.
            Select Case TipoTesto
                Case TipoTestoPremio.Attuale : SQLString &= "'A',"
                Case TipoTestoPremio.Temporaneo : SQLString &= "'T',"
            End Select
            SQLString &= "'" & Utility.ValidateString(Lingua & "", TelnoVan.TelnoVan.MatchType.AlphaNumeric) & "',"
            SQLString &= ChiaveDocumento & ")"

            Command = New OdbcCommand(SQLString, DBdata, DBdataTran)
            ' The order of these two parameters must match the order of the "?" placeholders in
            ' the VALUES list.
            Command.Parameters.AddWithValue("PWUTENTE", Login.Utente & "")
            Command.Parameters.AddWithValue("PWPROGRAMMA", Login.ApplicazioneDelTab & "")

            ' Anything other than exactly one inserted row counts as a failure. The caller then
            ' rolls back both transactions.
            If Command.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_InserisciTestoPremio")
            End If

            Return ChiaveTesto
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function
    ''' <summary>
    ''' Routine per modificare testi
    ''' <example>
    '''     <code>
    '''         Dim FunzPremi=new FunzioniPremi(Login)
    '''         Dim K As Integer=...
    '''         Dim Lingua As String=...
    '''         Dim Tipo As FunzPremi.TipoTestoPremio=...
    '''         Dim Path as String=...
    '''         Dim TestoDocumento as String=System.IO.File.ReadAllText(Path)
    '''         Dim Ris as Boolean=FunzPremi.InserisciTestoPremio(K,Tipo,Lingua,TestoDocumento)
    '''     </code>
    '''     <para>
    '''     <c>Ris</c> conterrà <c>True</c> se l'operazione è andata a buon fine, <c>False</c> in caso contrario.
    '''     </para>
    ''' </example>
    ''' </summary>
    ''' <param name="KPremio">Integer. Chiave del premio</param>
    ''' <param name="TipoTesto">PWKernel.FunzioniPremi.TipoTestoPremio. Modifica un testo attuale o temporaneo</param>
    ''' <param name="Lingua">String. Lingua dell'elenco</param>
    ''' <param name="TestoDocumento">Object</param>
    ''' <returns>Boolean</returns>
    ''' <remarks>
    ''' Exceptions:
    ''' <list type="table">
    ''' <listheader>
    ''' <term>Eccezione</term> <description>Descrizione</description>
    ''' </listheader>
    ''' <item>
    ''' <term>er_ModificaTestoPremio</term> <description>Errore generico modifica testo premio</description>
    ''' </item>
    ''' </list>
    ''' </remarks>
    Public Function ModificaTestoPremio(ByVal KPremio As Integer, ByVal TipoTesto As TipoTestoPremio, ByVal Lingua As String, ByVal TestoDocumento As Object) As Boolean
        'dichiarazioni 
        Dim DBData As New OdbcConnection
        ' Only the company connection is opened here; no archive connection is needed. The text is
        ' rewritten in the file that is already archived.
        Dim DbAodbctran As OdbcTransaction = Nothing

        Try
            'Apro la connessione
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DbAodbctran = DBData.BeginTransaction

            If Not ModificaTestoPremio(DBData, DbAodbctran, KPremio, TipoTesto, Lingua, CStr(TestoDocumento)) Then
                Throw New Exception("er_ModificaTestoPremio")
            End If

            DbAodbctran.Commit()
            'Chiudo la connessione
            DBData.Close()

            Return True

        Catch ex As Exception
            If DbAodbctran IsNot Nothing Then DbAodbctran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> Data.ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Routine per modificare testi
    ''' <example>
    '''     <code>
    '''         Dim FunzPremi=new FunzioniPremi(Login)
    '''         Dim K As Integer=...
    '''         Dim Lingua As String=...
    '''         Dim Tipo As FunzPremi.TipoTestoPremio=...
    '''         Dim Path as String=...
    '''         Dim TestoDocumento as String=System.IO.File.ReadAllText(Path)
    '''         Dim Ris as Boolean=FunzPremi.InserisciTestoPremio(K,Tipo,Lingua,TestoDocumento)
    '''     </code>
    '''     <para>
    '''     <c>Ris</c> conterrà <c>True</c> se l'operazione è andata a buon fine, <c>False</c> in caso contrario.
    '''     </para>
    ''' </example>
    ''' </summary>
    ''' <param name="DBdata">Connessione</param>
    ''' <param name="DBdataTran">Transazione</param>
    ''' <param name="KPremio">Integer. Chiave del premio</param>
    ''' <param name="TipoTesto">PWKernel.FunzioniPremi.TipoTestoPremio. Modifica un testo attuale o temporaneo</param>
    ''' <param name="Lingua">String. Lingua dell'elenco</param>
    ''' <param name="TestoDocumento">String</param>
    ''' <returns>Boolean</returns>
    ''' <remarks>
    ''' Exceptions:
    ''' <list type="table">
    ''' <listheader>
    ''' <term>Eccezione</term> <description>Descrizione</description>
    ''' </listheader>
    ''' <item>
    ''' <term>er_ProprietaDocumento_{0}</term> <description>Errore generico recupero proprieta file allegato, {0} chiave documento</description>
    ''' </item>
    ''' <item>
    ''' <term>er_RecuperaTestoPremio_{0}_{1}</term> <description>Errore generico recupero testo, {0} chiave premio {1} lingua</description>
    ''' </item>
    ''' </list>
    ''' </remarks>
    Public Function ModificaTestoPremio(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal KPremio As Integer, ByVal TipoTesto As TipoTestoPremio, ByVal Lingua As String, ByVal TestoDocumento As String) As Boolean
        Try
            Dim ClsDocumentale As FunzioniDocumentale = New FunzioniDocumentale(Me.Login)
            Dim Modificati As Integer = 0

            Dim TestoPremio As TestoPremio
            TestoPremio = RecuperaTestoPremio(DBdata, DBdataTran, KPremio, Lingua, TipoTesto)
            ' Chiave <= 0 is how an empty lookup result is recognised, since RecuperaTestoPremio
            ' returns a new TestoPremio when no row matches.
            If DirectCast(TestoPremio, PWKernel.FunzioniPremi.TestoPremio).Chiave <= 0 Then
                Throw New Exception("er_RecuperaTestoPremio_" & KPremio & "_" & Lingua)
            End If

            'recupero la propriet file allegato
            Dim FileAllegato As FunzioniDocumentale.DocumentProperty = ClsDocumentale.ProprietaDocumento(DBdata, DBdataTran, DirectCast(TestoPremio, PWKernel.FunzioniPremi.TestoPremio).CodiceDocumento)
            ' A Codice <= 0 means the document properties could not be found. The error text
            ' carries the document code.
            If FileAllegato.Codice <= 0 Then
                Throw New Exception("er_ProprietaDocumento_" & DirectCast(TestoPremio, PWKernel.FunzioniPremi.TestoPremio).CodiceDocumento)
            End If

            Dim PercorsoCompleto As String = FileAllegato.File
            ' A relative path is joined to Login.RootPath with a backslash, so FileAllegato.File
            ' is expected without a leading separator.
            If FileAllegato.TipoPercorso = FunzioniDocumentale.TipoPercorso.Relativo Then
                PercorsoCompleto = Me.Login.RootPath & "\" & FileAllegato.File
            End If

            ' When the file is missing, nothing is written and the function returns False.
            ' The database is never changed here; the transaction only covers the two reads.
            If File.Exists(PercorsoCompleto) Then
                ' StreamWriter opened on an existing path replaces its whole content instead of
                ' appending to it.
                Using sw As StreamWriter = New StreamWriter(PercorsoCompleto)
                    sw.Write(System.Web.HttpUtility.UrlDecode(TestoDocumento))
                End Using

            Else
                Throw New Exception("er_ProprietaDocumento_" & DirectCast(TestoPremio, PWKernel.FunzioniPremi.TestoPremio).CodiceDocumento)
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region

End Class
