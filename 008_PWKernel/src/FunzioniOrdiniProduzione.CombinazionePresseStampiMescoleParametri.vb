' Manages the technical parameters attached to a press-mould-compound combination in table
' dt_stamppresmesc_para, and deletes and copies whole combinations together with their parameters
' and notes. Most operations come in pairs: a public wrapper opens its own ODBC connection from
' Login.DBAziendaString, starts a transaction, calls the overload that takes connection and
' transaction, and commits only if that call returns True. The inner overloads never commit or
' roll back, so several of them can be chained inside one caller's transaction, as the copy
' routine does. Every routine catches its own errors, logs them through Utility.LogRecord with
' Login.Utente, and reports failure as False or Nothing instead of throwing.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Imports System.Web
Imports System.Drawing
Imports Ionic.Zip


Partial Public Class FunzioniOrdiniProduzione

#Region " Combinazione Presse-Stampi-Mescole"

#Region " Combinazione presse-stampi-mescola"

    ''' <summary>
    ''' Wrapper that deletes a combination in its own transaction. Any False from the inner overload
    ''' is turned into an exception so that the single Catch block handles rollback, logging and the
    ''' False result.
    ''' </summary>
    Public Function EliminaCombinazionePresseStampiMescole(ByVal Chiave As String) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()

            ' The inner call must succeed for the notes, parameters and header row alike; a
            ' partial delete is never committed.
            If Not EliminaCombinazionePresseStampiMescole(DBdata, DBdataTran, Chiave) Then Throw New Exception("er_EliminaCombinazionePresseStampiMescole")

            DBdataTran.Commit()
            DBdata.Close()

            Return True
        Catch ex As Exception
            ' DBdataTran is still Nothing if opening the connection or beginning the transaction
            ' failed, so rollback is attempted only once a transaction exists.
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' Closes the connection on the failure paths too; on success it was already closed
            ' after the commit.
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Deletes a combination inside the caller's transaction in dependent-first order: its notes,
    ''' then its parameter rows, then the header row in dt_stamppresmesc. It returns False on the
    ''' first failure and leaves rollback to the caller.
    ''' </summary>
    Public Function EliminaCombinazionePresseStampiMescole(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As String) As Boolean
        Try
            Dim SoloParametri As New Collections.Specialized.StringCollection

            'Elimino le note legate alla Combinazione
            Dim Note As ArrayList = RecuperaNoteCombinazionePresseStampiMescole(DBdata, DBdataTran, Chiave, FunzioniCommenti.ModalitaRestituzioneNota.Html)
            ' Each note is deleted by its own key, and one failed note deletion aborts the whole
            ' removal.
            For Each Nota As FunzioniCommenti.Nota In Note
                If Not EliminaNotaCombinazionePresseStampiMescole(DBdata, DBdataTran, Nota.Chiave) Then Throw New Exception("er_EliminaNotaCombinazionePresseStampiMescole")
            Next

            'Elimino prima i parametri " biglietti da visita ".
            SoloParametri = New Collections.Specialized.StringCollection
            ' Appending "" turns a Nothing key into an empty string before it is escaped and
            ' quoted into the filter.
            SoloParametri.Add("CHIAVECOMBINAZIONE='" & Utility.ValidateString(Chiave & "") & "'")
            ' Only a negative count is treated as failure here, so a combination with no
            ' parameters (0 rows deleted) still goes ahead.
            If Utility.DeleteRecord(DBdata, DBdataTran, "dt_stamppresmesc_para", SoloParametri, True) < 0 Then Throw New Exception("er_DeleteRecord dt_stamppresmesc_para")

            'elimino i dati nella tabella " Combinazione Presse Stampi Mescole" 

            SoloParametri = New Collections.Specialized.StringCollection
            SoloParametri.Add("CHIAVE='" & Utility.ValidateString(Chiave & "") & "'")

            ' The header delete must remove exactly one row; zero rows (unknown key) or several
            ' rows both count as failure.
            If Utility.DeleteRecord(DBdata, DBdataTran, "dt_stamppresmesc", SoloParametri, True) <> 1 Then
                Throw New Exception("er_EliminaCombinazionePresseStampiMescole")
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region

#Region " Parametri da associare alla Combinazione Pressa-Stampo-Mescola "

    ''' <summary>
    ''' Wrapper that inserts one parameter for a combination in its own transaction and commits only
    ''' if the inner insert reports success.
    ''' </summary>
    Public Function InserisciCombinazionePresseStampiMescole_Parametri(
                                    ChiaveCombinazione As Integer,
                                    CodiceParametro As String,
                                    ValoreTestuale As String,
                                    ValoreNumerico1 As Decimal,
                                    ValoreNumerico2 As Decimal,
                                    TipoTolleranza As TipoTolleranza,
                                    Tolleranza As Decimal) As Boolean

        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()

            If Not InserisciCombinazionePresseStampiMescole_Parametri(DBdata,
                                                                      DBdataTran,
                                                                      ChiaveCombinazione,
                                                                      CodiceParametro,
                                                                      ValoreTestuale,
                                                                      ValoreNumerico1,
                                                                      ValoreNumerico2,
                                                                      TipoTolleranza,
                                                                      Tolleranza) Then Throw New Exception("er_InserisciCombinazionePresseStampiMescole_Parametri")
            DBdataTran.Commit()
            DBdata.Close()

            Return True
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Funzione di inserimento di un Parametro associato ad una Combinazione Pressa-Stampo-Mescola
    ''' </summary>
    Public Function InserisciCombinazionePresseStampiMescole_Parametri(ByRef DBdata As OdbcConnection,
                                    ByRef DBdataTran As OdbcTransaction,
                                    ChiaveCombinazione As Integer,
                                    CodiceParametro As String,
                                    ValoreTestuale As String,
                                    ValoreNumerico1 As Decimal,
                                    ValoreNumerico2 As Decimal,
                                    TipoTolleranza As TipoTolleranza,
                                    Tolleranza As Decimal) As Boolean

        ' Builds the new row's key and copies the descriptive fields of the technical
        ' specification into the row, so that each parameter row holds the specification's
        ' description, type, comparison, unit and decimals as they were at insert time.
        Try
            Dim sSQL As String
            Dim oCommand As OdbcCommand
            Dim Chiave As String

            ' Default key for an empty table.
            Dim ChiavePerInserimento As Integer = 1

            sSQL = "SELECT MAX(CHIAVE) FROM dt_stamppresmesc_para"
            oCommand = New OdbcCommand(sSQL, DBdata, DBdataTran)
            ' On an empty table MAX returns DBNull, which concatenated with "" gives an empty
            ' string, so the key stays 1. Otherwise, for example, MAX = 41 gives key 42.
            Chiave = oCommand.ExecuteScalar & ""
            If Chiave <> "" Then ChiavePerInserimento = Integer.Parse(Chiave) + 1

            Dim F As New FunzioniAnagrafiche(Login)
            ' The specification supplies the description, type, comparison mode, unit of measure
            ' and number of decimals that are stored beside the caller's values.
            Dim SpecificaTecnica As FunzioniAnagrafiche.SpecificaTecnica = F.RecuperaSpecificaTecnica(DBdata, DBdataTran, CodiceParametro)

            sSQL = "INSERT INTO dt_stamppresmesc_para (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,"
            sSQL += "CHIAVE,CHIAVECOMBINAZIONE,CODICEPARAMETRO,DESCRIZIONEPARAMETRO,TIPOPARAMETRO,TIPOCONFRONTOPARAMETRO,UM,DECIMALI,VALORETESTUALE,VALORENUMERICO1,VALORENUMERICO2,TIPOTOLLERANZA,TOLLERANZA)"
            ' The row is written not in use (INUSE 0, with empty user and program), stamped with
            ' the current database time, the logged user and the application, and tied to the
            ' logged company in DITTA.
            sSQL += " VALUES(0,'','',"
            sSQL += "CURRENT_TIMESTAMP,'" & Utility.ValidateString(Login.Utente) & "','" & Login.ApplicazioneDelTab & "',"
            sSQL += "'" & Utility.ValidateString(Login.Azienda) & "','',"
            sSQL += ChiavePerInserimento & ","
            sSQL += ChiaveCombinazione & ","
            sSQL += "'" & Utility.ValidateString(CodiceParametro) & "',"
            sSQL += "'" & Utility.ValidateString(SpecificaTecnica.Descrizione) & "',"
            ' The specification type is stored as a quoted text code: Descrittivo '0', Booleano
            ' '1', SelezioneMultipla '2', Numerico '3', Tabellato '4'.
            Select Case SpecificaTecnica.Tipo
                Case FunzioniAnagrafiche.TipoSpecificaTecnica.Descrittivo
                    sSQL += "'0',"
                Case FunzioniAnagrafiche.TipoSpecificaTecnica.Booleano
                    sSQL += "'1',"
                Case FunzioniAnagrafiche.TipoSpecificaTecnica.SelezioneMultipla
                    sSQL += "'2',"
                Case FunzioniAnagrafiche.TipoSpecificaTecnica.Numerico
                    sSQL += "'3',"
                Case FunzioniAnagrafiche.TipoSpecificaTecnica.Tabellato
                    sSQL += "'4',"
            End Select
            ' The comparison mode is stored the same way: Uguale '0', Minore '1', Maggiore '2',
            ' CompresoTra '3'.
            Select Case SpecificaTecnica.TipoConfronto
                Case FunzioniAnagrafiche.TipoConfronto.Uguale
                    sSQL += "'0',"
                Case FunzioniAnagrafiche.TipoConfronto.Minore
                    sSQL += "'1',"
                Case FunzioniAnagrafiche.TipoConfronto.Maggiore
                    sSQL += "'2',"
                Case FunzioniAnagrafiche.TipoConfronto.CompresoTra
                    sSQL += "'3',"
            End Select

            sSQL += "'" & Utility.ValidateString(SpecificaTecnica.Um) & "',"
            sSQL += SpecificaTecnica.Decimali & ","
            sSQL += "'" & Utility.ValidateString(ValoreTestuale) & "',"
            ' Numeric values are rounded to the specification's decimals and any comma separator
            ' is swapped for a dot so the literal is valid SQL. For example, 12.3456 with 2
            ' decimals becomes 12.35, which a comma-decimal culture prints as "12,35" and is
            ' written as 12.35.
            sSQL += Math.Round(ValoreNumerico1, SpecificaTecnica.Decimali).ToString.Replace(",", ".") & ","
            sSQL += Math.Round(ValoreNumerico2, SpecificaTecnica.Decimali).ToString.Replace(",", ".") & ","
            ' The tolerance type is stored as the underlying integer value of the enum.
            sSQL += CType(TipoTolleranza, Integer) & ","
            ' The tolerance is rounded to the same number of decimals as the two numeric values.
            sSQL += Math.Round(Tolleranza, SpecificaTecnica.Decimali).ToString.Replace(",", ".") & ")"
            oCommand = New OdbcCommand(sSQL, DBdata, DBdataTran)
            ' The insert must affect exactly one row, or the whole operation reports failure.
            If oCommand.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_InserisciCombinazionePresseStampiMescole")
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Maps the enumerator's current row onto a parameter object, so the caller must already have
    ''' called MoveNext. Column values are assigned through implicit conversion from Object; if any
    ''' conversion throws, for example on a DBNull value, the error is logged and Nothing is
    ''' returned.
    ''' </summary>
    Private Function RiempiStrutturaCombinazionePresseStampiMescole_Parametro(ByVal RigheDati As IEnumerator(Of DataRow)) As CombinazionePresseStampiMescole_Parametro
        Try
            Return New CombinazionePresseStampiMescole_Parametro With {
            .Chiave = RigheDati.Current("CHIAVE"),
            .ChiaveCombinazione = RigheDati.Current("CHIAVECOMBINAZIONE"),
            .Parametro = RigheDati.Current("CODICEPARAMETRO"),
            .DescrizioneParametro = RigheDati.Current("DESCRIZIONEPARAMETRO"),
            .TipoSpecificaTecnica = RigheDati.Current("TIPOPARAMETRO"),
            .TipoConfrontoParametro = RigheDati.Current("TIPOCONFRONTOPARAMETRO"),
            .UM = RigheDati.Current("UM"),
            .Decimali = RigheDati.Current("DECIMALI"),
            .ValoreTestuale = RigheDati.Current("VALORETESTUALE"),
            .ValoreNumerico1 = RigheDati.Current("VALORENUMERICO1"),
            .ValoreNumerico2 = RigheDati.Current("VALORENUMERICO2"),
            .Tolleranza = RigheDati.Current("TOLLERANZA"),
            .TipoTolleranza = RigheDati.Current("TIPOTOLLERANZA")
                           }
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads one parameter by its key on a fresh connection, without a transaction.
    ''' </summary>
    Public Function RecuperaCombinazionePresseStampiMescole_Parametro(ByVal Chiave As String) As CombinazionePresseStampiMescole_Parametro
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim RigheDati As CombinazionePresseStampiMescole_Parametro = RecuperaCombinazionePresseStampiMescole_Parametro(DBdata, Chiave)

            DBdata.Close()

            Return RigheDati
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Overload for callers holding a connection but no transaction: it passes Nothing as the
    ''' transaction.
    ''' </summary>
    Public Function RecuperaCombinazionePresseStampiMescole_Parametro(ByRef DBdata As OdbcConnection,
                                                                      ByVal Chiave As String) As CombinazionePresseStampiMescole_Parametro
        Try
            Return RecuperaCombinazionePresseStampiMescole_Parametro(DBdata, Nothing, Chiave)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function RecuperaCombinazionePresseStampiMescole_Parametro(ByRef DBdata As OdbcConnection,
                                                                      ByRef DBdataTran As OdbcTransaction,
                                                                      ByVal Chiave As String) As CombinazionePresseStampiMescole_Parametro
        ' Filters by the logged company (DITTA) as well as by key. The loop keeps the last row
        ' read, and when no row matches, the empty object created beforehand is returned rather
        ' than Nothing.
        Try
            Dim Parametro As New CombinazionePresseStampiMescole_Parametro
            Dim SQL As String = "SELECT * FROM dt_stamppresmesc_para WHERE DITTA='" & Utility.ValidateString(Login.Azienda) & "' AND CHIAVE='" & Utility.ValidateString(Chiave & "") & "'"

            Dim DR As IEnumerator(Of System.Data.DataRow) = Utility.GetIEnumerator(DBdata, DBdataTran, SQL)
            While DR.MoveNext
                Parametro = RiempiStrutturaCombinazionePresseStampiMescole_Parametro(DR)
            End While
            Return Parametro
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads all parameters of a combination on a fresh connection, without a transaction.
    ''' </summary>
    Public Function RecuperaCombinazionePresseStampiMescole_Parametri_DaChiaveCombinazione(ByVal ChiaveCombinazione As String) As List(Of CombinazionePresseStampiMescole_Parametro)
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim Parametri As List(Of CombinazionePresseStampiMescole_Parametro) = RecuperaCombinazionePresseStampiMescole_Parametri_DaChiaveCombinazione(DBdata, ChiaveCombinazione)

            DBdata.Close()

            Return Parametri
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Overload for callers holding a connection but no transaction: it passes Nothing as the
    ''' transaction.
    ''' </summary>
    Public Function RecuperaCombinazionePresseStampiMescole_Parametri_DaChiaveCombinazione(ByRef DBdata As OdbcConnection,
                                                                        ByVal ChiaveCombinazione As String) As List(Of CombinazionePresseStampiMescole_Parametro)

        Try
            Return RecuperaCombinazionePresseStampiMescole_Parametri_DaChiaveCombinazione(DBdata, Nothing, ChiaveCombinazione)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function RecuperaCombinazionePresseStampiMescole_Parametri_DaChiaveCombinazione(ByRef DBdata As OdbcConnection,
                                                                ByRef DBdataTran As OdbcTransaction,
                                                                ByVal ChiaveCombinazione As String) As List(Of CombinazionePresseStampiMescole_Parametro)
        ' Returns the combination's parameters for the logged company as a list, empty when there
        ' are none. Rows are sorted by parameter code and then by key; since keys grow with each
        ' insert, rows sharing a code stay in the order they were inserted.
        Try
            Dim Parametri As New List(Of CombinazionePresseStampiMescole_Parametro)
            Dim SQL As String = "SELECT * FROM dt_stamppresmesc_para WHERE DITTA='" & Utility.ValidateString(Login.Azienda) & "' AND CHIAVECOMBINAZIONE='" & Utility.ValidateString(ChiaveCombinazione & "") & "'"
            SQL &= " ORDER BY CODICEPARAMETRO, CHIAVE"

            Dim DR As IEnumerator(Of System.Data.DataRow) = Utility.GetIEnumerator(DBdata, DBdataTran, SQL)
            While DR.MoveNext
                ' Each element is whatever the row mapper returns for that row, including Nothing
                ' if mapping a row failed.
                Parametri.Add(RiempiStrutturaCombinazionePresseStampiMescole_Parametro(DR))
            End While

            Return Parametri
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Wrapper that deletes one parameter row in its own transaction and commits only if exactly
    ''' one row was removed.
    ''' </summary>
    Public Function EliminaCombinazionePresseStampiMescole_Parametri(ByVal Chiave As String) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()

            If EliminaCombinazionePresseStampiMescole_Parametri(DBdata, DBdataTran, Chiave) = False Then
                Throw New Exception("er_EliminaCombinazionePresseStampiMescole_Parametri")
            End If

            DBdataTran.Commit()
            DBdata.Close()

            Return True
        Catch ex As Exception
            ' Rollback is attempted only once a transaction was actually begun.
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Deletes a single parameter row by its own key, not by combination key, within the caller's
    ''' transaction.
    ''' </summary>
    Public Function EliminaCombinazionePresseStampiMescole_Parametri(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As String) As Boolean
        Try
            Dim Elementi As New Collections.Specialized.StringCollection
            Elementi.Add("CHIAVE='" & Utility.ValidateString(Chiave & "") & "'")
            Dim T As Integer = Utility.DeleteRecord(DBdata, DBdataTran, "dt_stamppresmesc_para", Elementi, True)

            ' Anything other than exactly one deleted row is a failure.
            If T <> 1 Then Throw New Exception("er_EliminaCombinazionePresseStampiMescole_Parametri")

            ' T can only be 1 here, and the Integer converts implicitly to True in the Boolean
            ' result.
            Return T
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Wrapper that copies a combination in its own transaction. The new header, its parameters and
    ''' its notes are either all committed or all rolled back.
    ''' </summary>
    Public Function CopiaCombinazionePresseStampiMescole(ByVal ChiaveCombinazioneOrigine As Integer,
                                                          ByVal Pressa As String,
                                                          ByVal Stampo As String,
                                                          ByVal Mescola As String,
                                                         ByVal Prodotto As String,
                                                         ByVal Fornitore As String,
                                                         ByVal AttivaSegnalazione As Boolean,
                                                         ByVal NumeroEsitiNegativi As Integer) As Boolean

        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        ' Despite its name this holds only the success flag of the inner copy, not the new key.
        Dim ChiaveCombinazioneNuova As Boolean
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()

            ChiaveCombinazioneNuova = CopiaCombinazionePresseStampiMescole(DBdata, DBdataTran, ChiaveCombinazioneOrigine, Pressa, Stampo,
                                                                     Mescola, Prodotto, Fornitore, AttivaSegnalazione, NumeroEsitiNegativi)

            If Not ChiaveCombinazioneNuova Then Throw New Exception("er_ChiaveCombinazioneOrigine")

            DBdataTran.Commit()
            DBdata.Close()

            Return True
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Creates a new combination from the given press, mould, compound, product, supplier and
    ''' signalling settings, then copies the origin combination's parameters and notes onto the new
    ''' key. All steps share the caller's transaction, and the method returns False at the first
    ''' failure without rolling back.
    ''' </summary>
    Public Function CopiaCombinazionePresseStampiMescole(ByRef DBdata As OdbcConnection,
                                                          ByRef DBdataTran As OdbcTransaction,
                                                         ByVal ChiaveCombinazioneOrigine As Integer,
                                                         ByVal Pressa As String,
                                                         ByVal Stampo As String,
                                                         ByVal Mescola As String,
                                                         ByVal Prodotto As String,
                                                         ByVal Fornitore As String,
                                                         ByVal AttivaSegnalazione As Boolean,
                                                         ByVal NumeroEsitiNegativi As Integer) As Boolean

        Try
            ' The insert returns the new combination key, and a value of zero or less signals
            ' failure.
            Dim ChiaveCombinazioneNuova As Integer = InserisciCombinazionePresseStampiMescole(DBdata, DBdataTran, Pressa, Stampo,
                                                                     Mescola, Prodotto, Fornitore, AttivaSegnalazione, NumeroEsitiNegativi)
            If ChiaveCombinazioneNuova <= 0 Then Throw New Exception("er_InserisciCombinazionePresseStampiMescole")

            ' The origin's parameters are read through the same transaction, so the reads run in
            ' the same transaction as the inserts made so far.
            Dim ParametriOriginali As List(Of CombinazionePresseStampiMescole_Parametro) =
                RecuperaCombinazionePresseStampiMescole_Parametri_DaChiaveCombinazione(DBdata, DBdataTran,
                                                                                        ChiaveCombinazioneOrigine)

            For Each Parametro As CombinazionePresseStampiMescole_Parametro In ParametriOriginali
                ' Each parameter is re-inserted by code and values only. The insert looks up the
                ' technical specification again, so description, type, unit and decimals come from
                ' the current specification, and the values are rounded to its current decimals.
                If Not InserisciCombinazionePresseStampiMescole_Parametri(DBdata, DBdataTran,
                                                                      ChiaveCombinazioneNuova,
                                                                      Parametro.Parametro,
                                                                      Parametro.ValoreTestuale,
                                                                      Parametro.ValoreNumerico1,
                                                                      Parametro.ValoreNumerico2,
                                                                      Parametro.TipoTolleranza,
                                                                      Parametro.Tolleranza) Then Throw New Exception("er_InserisciCombinazionePresseStampiMescole_Parametri")
            Next

            ' The notes are read in TextBox return mode, unlike the delete path, which reads them
            ' as Html.
            Dim NoteOriginali As ArrayList = RecuperaNoteCombinazionePresseStampiMescole(DBdata, DBdataTran, ChiaveCombinazioneOrigine, FunzioniCommenti.ModalitaRestituzioneNota.TextBox)
            For Each Nota As FunzioniCommenti.Nota In NoteOriginali
                ' Each copied note keeps the origin note's creation and modification users and
                ' dates, taken from its CampiCodice fields, instead of being stamped with the
                ' current user and time.
                If Not InserisciNotaCombinazionePresseStampiMescole(DBdata, DBdataTran, ChiaveCombinazioneNuova,
                                                                    Nota.pa, Nota.CampiCodice("UTENTECREAZIONE"), Nota.CampiCodice("DATACREAZIONE"),
                                                                    Nota.CampiCodice("UTENTEMODIFICA"), Nota.CampiCodice("DATAMODIFICA")) Then
                    Throw New Exception("er_InserisciNotaCombinazionePresseStampiMescole")
                End If
            Next

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Wrapper that updates one parameter row in its own transaction. It hands the parameter key
    ''' and new values to the overload of the same name that takes connection and transaction, and
    ''' commits only if that returns True.
    ''' </summary>
    Public Function ModificaCombinazionePresseStampiMescole_Parametri(
                                    ChiaveParametro As Integer,
                                    CodiceParametro As String,
                                    ValoreTestuale As String,
                                    ValoreNumerico1 As Decimal,
                                    ValoreNumerico2 As Decimal,
                                    TipoTolleranza As TipoTolleranza,
                                    Tolleranza As Decimal) As Boolean

        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()

            If Not ModificaCombinazionePresseStampiMescole_Parametri(DBdata,
                                                                      DBdataTran,
                                                                      ChiaveParametro,
                                                                      CodiceParametro,
                                                                      ValoreTestuale,
                                                                      ValoreNumerico1,
                                                                      ValoreNumerico2,
                                                                      TipoTolleranza,
                                                                      Tolleranza) Then Throw New Exception("er_ModificaCombinazionePresseStampiMescole_Parametri")
            DBdataTran.Commit()
            DBdata.Close()

            Return True
        Catch ex As Exception
            ' Any failure rolls back the whole update, provided a transaction had already been
            ' begun.
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

#End Region

#End Region

End Class
