' Stores document types in table an_tipidoc and spool import configurations in table
' an_tipidoc_regspool over ODBC, building SQL text in which string values pass through
' Utility.ValidateString. Each insert and update comes as a pair: a wrapper opens a connection
' from Login.DBAziendaString, starts a transaction, calls the overload that takes that connection
' and transaction, then commits on success or rolls back on failure. The inner overloads do the
' SQL work and never commit, so callers can combine several of them in one transaction of their
' own. Spool configurations are read by filling a DataTable and mapping its rows one at a time
' through RiempiStrutturaSpool_Configurazione. Errors are logged with Utility.LogRecord and
' Login.Utente and reported as False or Nothing instead of being rethrown.
#Region "Imports"

Imports TelnoVan.TelnoVan

#End Region

Partial Public Class FunzioniDocumentale

#Region "Funzioni Gestione"

#Region "Tipi documentali"

    ''' <summary>
    ''' The inner overload reports failure by returning False, not by throwing, so this wrapper
    ''' turns False into an exception to reach the rollback path. For example, when the INSERT
    ''' affects no row, the inner call logs and returns False. This method then throws
    ''' "er_InserisciTipoDoc", logs a second time, rolls back and returns False.
    ''' </summary>
    Public Function InserisciTipoDoc(ByVal Codice As String, ByVal Descrizione As String, ByVal ModelloMail As String,
                                            ByVal Comunicazione As Boolean, ByVal AssociazioneInPegaso As Boolean, ByVal AliasDoc As String,
                                            ByVal GestioneEsclusiva As Boolean, ByVal UtentiAmministrativi As String, ByVal RichiestaApprovazione As Boolean,
                                            ByVal UtenteApprovazione As String, ByVal UsaCentroDiCosto As Boolean, ByVal ArgomentoDefault As String,
                                            ByVal TipoApprovazione As String, ByVal UtentiCoinvolti As String, ByVal TipoArchiviazioneSost As String,
                                            ByVal CfgNumero As GestioneInformazioni, ByVal CfgDescrizione As GestioneInformazioni,
                                            ByVal CfgProtocollo As GestioneInformazioni, ByVal CfgIntestatario As GestioneInformazioni, ByVal CfgProdotto As GestioneInformazioni,
                                            ByVal CfgDocLegato As GestioneInformazioni, ByVal CfgFascicolo As GestioneInformazioni, ByVal TipoDocAllegatoArchSost As String, ByVal Pubblicazione As Pubblicazione) As Boolean
        ' The connection is created here but opened inside the Try, so the Finally block can close
        ' it whatever step fails after Open.
        Dim DBData As New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            ' DBDataTran stays Nothing until this point, so a failure in Open or in the connection
            ' string skips the Rollback in the Catch.
            DBDataTran = DBData.BeginTransaction
            If Not InserisciTipoDoc(DBData, DBDataTran, Codice, Descrizione, ModelloMail, Comunicazione, AssociazioneInPegaso, AliasDoc, GestioneEsclusiva, UtentiAmministrativi,
                                     RichiestaApprovazione, UtenteApprovazione, UsaCentroDiCosto, ArgomentoDefault, TipoApprovazione, UtentiCoinvolti, TipoArchiviazioneSost, CfgNumero, CfgDescrizione,
                                     CfgProtocollo, CfgIntestatario, CfgProdotto, CfgDocLegato, CfgFascicolo, TipoDocAllegatoArchSost, Pubblicazione) Then Throw New Exception("er_InserisciTipoDoc")
            DBDataTran.Commit()

            ' The connection is closed explicitly here, and the Finally block checks State, so it
            ' is not closed twice.
            DBData.Close()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBDataTran IsNot Nothing Then
                DBDataTran.Rollback()
            End If

            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' The caller owns the connection and transaction. The connection must already be open, and
    ''' nothing is committed or rolled back here. Besides the data columns, the row gets fixed
    ''' values: INUSE 0, empty USERINUSE, PRGINUSE and STATO, and audit values taken from Login.
    ''' </summary>
    Public Function InserisciTipoDoc(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal Codice As String,
                                            ByVal Descrizione As String, ByVal ModelloMail As String, ByVal Comunicazione As Boolean,
                                            ByVal AssociazioneInPegaso As Boolean, ByVal AliasDoc As String, ByVal GestioneEsclusiva As Boolean, ByVal UtentiAmministrativi As String, ByVal RichiestaApprovazione As Boolean,
                                            ByVal UtenteApprovazione As String, ByVal UsaCentroDiCosto As Boolean, ByVal ArgomentoDefault As String,
                                            ByVal TipoApprovazione As String, ByVal UtentiCoinvolti As String, ByVal TipoArchiviazioneSost As String,
                                            ByVal CfgNumero As GestioneInformazioni, ByVal CfgDescrizione As GestioneInformazioni,
                                            ByVal CfgProtocollo As GestioneInformazioni, ByVal CfgIntestatario As GestioneInformazioni, ByVal CfgProdotto As GestioneInformazioni,
                                            ByVal CfgDocLegato As GestioneInformazioni, ByVal CfgFascicolo As GestioneInformazioni, ByVal TipoDocAllegatoArchSost As String, ByVal Pubblicazione As Pubblicazione) As Boolean
        Try
            Dim SQLString As String

            SQLString = "INSERT INTO an_tipidoc (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CODICE,DESCRIZIONE,"
            SQLString += "MODELLOMAIL,COMUNICAZIONE,ASSOCIAZIONEINPEGASO,ALIAS,GESTIONEESCLUSIVA,UTENTIAMMINISTRATIVI,RICHIESTAAPPROVAZIONE,USERAPPROVAZIONE,USACENTRODICOSTO,ARGOMENTODEFAULT,"
            SQLString += "TIPOAPPROVAZIONE,UTENTICOINVOLTI,TIPOARCHSOST,"
            SQLString += " CFGNUMERO,CFGDESCRIZIONE,CFGPROTOCOLLO,CFGINTESTATARIO,CFGPRODOTTO,CFGDOCLEGATO,CFGFASCICOLO,TIPODOCALLEGATO,PUBBLICAZIONE)"
            ' PWDATA uses the database's CURRENT_TIMESTAMP rather than the client clock. DITTA
            ' comes from Login.Azienda, so the row belongs to the company of the current session.
            SQLString += " VALUES(0,'','',CURRENT_TIMESTAMP,'" & Login.Utente & "','" & Login.ApplicazioneDelTab & "','" & Login.Azienda & "','',"
            ' Appending "" turns a Nothing argument into an empty string before validation, so a
            ' missing text value is stored as '' rather than failing.
            SQLString += "'" & Utility.ValidateString(Codice & "") & "',"
            SQLString += "'" & Utility.ValidateString(Descrizione & "") & "',"
            SQLString += "'" & Utility.ValidateString(ModelloMail & "") & "',"
            ' Booleans go in unquoted, as the integer produced by Convert_BooleanToInt.
            SQLString += Utility.Convert_BooleanToInt(Comunicazione) & ","
            SQLString += Utility.Convert_BooleanToInt(AssociazioneInPegaso) & ","
            SQLString += "'" & Utility.ValidateString(AliasDoc & "") & "',"
            SQLString += Utility.Convert_BooleanToInt(GestioneEsclusiva) & ","
            SQLString += "'" & Utility.ValidateString(UtentiAmministrativi & "") & "',"
            SQLString += Utility.Convert_BooleanToInt(RichiestaApprovazione) & ","
            SQLString += "'" & Utility.ValidateString(UtenteApprovazione & "") & "',"
            SQLString += Utility.Convert_BooleanToInt(UsaCentroDiCosto) & ","
            SQLString += "'" & Utility.ValidateString(ArgomentoDefault & "") & "',"
            SQLString += "'" & Utility.ValidateString(TipoApprovazione & "") & "',"
            SQLString += "'" & Utility.ValidateString(UtentiCoinvolti & "") & "',"
            SQLString += "'" & Utility.ValidateString(TipoArchiviazioneSost & "") & "',"

            ' The seven GestioneInformazioni settings are concatenated without quotes, so they
            ' reach the columns in the form that & concatenation gives them.
            SQLString += CfgNumero & ","
            SQLString += CfgDescrizione & ","
            SQLString += CfgProtocollo & ","
            SQLString += CfgIntestatario & ","
            SQLString += CfgProdotto & ","
            SQLString += CfgDocLegato & ","
            SQLString += CfgFascicolo & ","
            ' The TipoDocAllegatoArchSost parameter is stored in the TIPODOCALLEGATO column.
            SQLString += "'" & Utility.ValidateString(TipoDocAllegatoArchSost & "") & "',"
            ' Pubblicazione is the last value, unquoted, and is followed directly by the closing
            ' parenthesis.
            SQLString &= Pubblicazione
            SQLString += ")"

            Dim DBCommand As New Odbc.OdbcCommand(SQLString, DBData, DBDataTran)
            ' Exactly one affected row counts as success. Any other count is thrown, caught just
            ' below, logged, and returned as False.
            If DBCommand.ExecuteNonQuery <> 1 Then Throw New Exception("er_InserisciTipoDoc")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' This works like the insert wrapper but takes no AliasDoc. The exception text carries Codice,
    ''' so the logged error shows which document type failed to update.
    ''' </summary>
    Public Function ModificaTipoDoc(ByVal Codice As String, ByVal Descrizione As String, ByVal ModelloMail As String,
                                    ByVal Comunicazione As Boolean, ByVal AssociazioneInPegaso As Boolean, ByVal GestioneEsclusiva As Boolean,
                                            ByVal UtentiAmministrativi As String, ByVal RichiestaApprovazione As Boolean, ByVal UtenteApprovazione As String,
                                            ByVal UsaCentroDiCosto As Boolean, ByVal ArgomentoDefault As String, ByVal TipoApprovazione As String, ByVal UtentiCoinvolti As String,
                                            ByVal TipoArchiviazioneSost As String, ByVal CfgNumero As GestioneInformazioni,
                                            ByVal CfgDescrizione As GestioneInformazioni, ByVal CfgProtocollo As GestioneInformazioni,
                                            ByVal CfgIntestatario As GestioneInformazioni, ByVal CfgProdotto As GestioneInformazioni,
                                            ByVal CfgDocLegato As GestioneInformazioni, ByVal CfgFascicolo As GestioneInformazioni, ByVal TipoDocAllegatoArchSost As String, ByVal Pubblicazione As Pubblicazione) As Boolean

        Dim DBData As New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            If Not ModificaTipoDoc(DBData, DBDataTran, Codice, Descrizione, ModelloMail, Comunicazione, AssociazioneInPegaso, GestioneEsclusiva, UtentiAmministrativi,
                                     RichiestaApprovazione, UtenteApprovazione, UsaCentroDiCosto, ArgomentoDefault, TipoApprovazione, UtentiCoinvolti, TipoArchiviazioneSost, CfgNumero, CfgDescrizione,
                                     CfgProtocollo, CfgIntestatario, CfgProdotto, CfgDocLegato, CfgFascicolo, TipoDocAllegatoArchSost, Pubblicazione) Then Throw New Exception("er_ModificaTipoDoc_" & Codice)
            DBDataTran.Commit()

            DBData.Close()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            If DBDataTran IsNot Nothing Then
                DBDataTran.Rollback()
            End If

            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' This updates the row for Codice inside the caller's transaction and does not commit. Its
    ''' parameters and conversions match the insert overload, apart from the alias.
    ''' </summary>
    Public Function ModificaTipoDoc(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal Codice As String, ByVal Descrizione As String,
                                    ByVal ModelloMail As String, ByVal Comunicazione As Boolean, ByVal AssociazioneInPegaso As Boolean,
                                    ByVal GestioneEsclusiva As Boolean, ByVal UtentiAmministrativi As String, ByVal RichiestaApprovazione As Boolean,
                                    ByVal UtenteApprovazione As String, ByVal UsaCentroDiCosto As Boolean, ByVal ArgomentoDefault As String, ByVal TipoApprovazione As String,
                                    ByVal UtentiCoinvolti As String, ByVal TipoArchiviazioneSost As String, ByVal CfgNumero As GestioneInformazioni,
                                    ByVal CfgDescrizione As GestioneInformazioni, ByVal CfgProtocollo As GestioneInformazioni,
                                    ByVal CfgIntestatario As GestioneInformazioni, ByVal CfgProdotto As GestioneInformazioni,
                                    ByVal CfgDocLegato As GestioneInformazioni, ByVal CfgFascicolo As GestioneInformazioni, ByVal TipoDocAllegatoArchSost As String, ByVal Pubblicazione As Pubblicazione) As Boolean
        Try

            Dim SQLString As String
            ' Only the audit columns and the data columns below are rewritten. CODICE, ALIAS,
            ' DITTA, STATO and the INUSE columns keep the values they had when the row was
            ' inserted.
            SQLString = "UPDATE an_tipidoc SET PWDATA = CURRENT_TIMESTAMP, PWUTENTE = '" & Login.Utente & "', PWPROGRAMMA = '" & Login.ApplicazioneDelTab & "',"
            SQLString += " DESCRIZIONE='" & Utility.ValidateString(Descrizione & "") & "',"
            SQLString += " MODELLOMAIL='" & Utility.ValidateString(ModelloMail & "") & "',"
            SQLString += " COMUNICAZIONE=" & Utility.Convert_BooleanToInt(Comunicazione) & ","
            SQLString += " ASSOCIAZIONEINPEGASO=" & Utility.Convert_BooleanToInt(AssociazioneInPegaso) & ","
            SQLString += " GESTIONEESCLUSIVA=" & Utility.Convert_BooleanToInt(GestioneEsclusiva) & ","
            SQLString += " UTENTIAMMINISTRATIVI='" & Utility.ValidateString(UtentiAmministrativi & "") & "',"
            SQLString += " RICHIESTAAPPROVAZIONE=" & Utility.Convert_BooleanToInt(RichiestaApprovazione) & ","
            SQLString += " USERAPPROVAZIONE='" & Utility.ValidateString(UtenteApprovazione & "") & "',"
            SQLString += " USACENTRODICOSTO=" & Utility.Convert_BooleanToInt(UsaCentroDiCosto) & ","
            SQLString += " ARGOMENTODEFAULT='" & Utility.ValidateString(ArgomentoDefault & "") & "',"
            SQLString += " TIPOAPPROVAZIONE='" & Utility.ValidateString(TipoApprovazione & "") & "',"
            SQLString += " UTENTICOINVOLTI='" & Utility.ValidateString(UtentiCoinvolti & "") & "',"
            SQLString += " TIPOARCHSOST='" & Utility.ValidateString(TipoArchiviazioneSost & "") & "',"

            SQLString += " CFGNUMERO = " & CfgNumero & ","
            SQLString += " CFGDESCRIZIONE = " & CfgDescrizione & ","
            SQLString += " CFGPROTOCOLLO = " & CfgProtocollo & ","
            SQLString += " CFGINTESTATARIO = " & CfgIntestatario & ","
            SQLString += " CFGPRODOTTO = " & CfgProdotto & ","
            SQLString += " CFGDOCLEGATO = " & CfgDocLegato & ","
            SQLString += " CFGFASCICOLO = " & CfgFascicolo & ","
            ' As in the insert, the attachment document type is written to TIPODOCALLEGATO.
            SQLString += " TIPODOCALLEGATO = '" & Utility.ValidateString(TipoDocAllegatoArchSost & "") & "',"

            SQLString += " PUBBLICAZIONE = " & Pubblicazione

            ' The row is matched on CODICE alone. The count check below therefore fails both when
            ' the code does not exist (0 rows) and when more than one row carries it, for example
            ' 2 rows.
            SQLString += " WHERE CODICE='" & Utility.ValidateString(Codice & "") & "'"

            Dim DBCommand As New Odbc.OdbcCommand(SQLString, DBData, DBDataTran)

            ' If the count is not 1, the exception is caught here and becomes False. The caller's
            ' wrapper then rolls back, so a multi-row update is undone along with everything else.
            If DBCommand.ExecuteNonQuery <> 1 Then Throw New Exception("er_ModificaTipoDoc_" & Codice)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region

#Region "Configurazione Spool"

    ''' <summary>
    ''' This reads the row at the enumerator's current position, so the caller must already have
    ''' called MoveNext and had it return True. Any failed conversion of a column value is logged
    ''' and returns Nothing.
    ''' </summary>
    Public Function RiempiStrutturaSpool_Configurazione(ByVal RigheDati As IEnumerator(Of DataRow)) As Spool_Configurazione
        Dim R_SpoolConfigurazione As Spool_Configurazione

        Try
            ' Starting from Nothing gives each field its default. ElementoAssociato keeps that
            ' default unless the column matches the text tested below.
            R_SpoolConfigurazione = Nothing
            ' Column values are assigned through implicit conversion, so a null in a column whose
            ' field type cannot take DBNull raises an error and the whole result becomes Nothing.
            R_SpoolConfigurazione.Ditta = RigheDati.Current("DITTA")
            R_SpoolConfigurazione.Stato = RigheDati.Current("STATO")
            R_SpoolConfigurazione.Chiave = RigheDati.Current("CHIAVE")
            R_SpoolConfigurazione.Cartella = RigheDati.Current("CARTELLA")
            R_SpoolConfigurazione.TipoDocumento = RigheDati.Current("TIPODOCUMENTO")
            ' Appending "" makes a null ELEMENTOASSOCIATO compare as an empty string. Only the
            ' exact text PRODOTTO, which InserisciSpool_Configurazione writes for
            ' Spool_ElementoAssociato.Prodotto, selects Prodotto.
            If RigheDati.Current("ELEMENTOASSOCIATO") & "" = "PRODOTTO" Then R_SpoolConfigurazione.ElementoAssociato = Spool_ElementoAssociato.Prodotto
            R_SpoolConfigurazione.CarattereTerminazione = RigheDati.Current("CARTERMINAZIONE")
            R_SpoolConfigurazione.TipoImport = RigheDati.Current("TIPOIMPORT")
            R_SpoolConfigurazione.SovrascriviFile = RigheDati.Current("SOVRASCRIVIFILE")

            Return R_SpoolConfigurazione
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' This opens its own connection without a transaction and passes Nothing as the transaction to
    ''' the three-argument overload. Any error, including a failed Open, is logged and returns
    ''' Nothing.
    ''' </summary>
    Public Function RecuperaSpool_Configurazione(ByVal Chiave As String) As Spool_Configurazione
        Dim DBData As New Odbc.OdbcConnection

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim R_SpoolConfigurazione As Spool_Configurazione = RecuperaSpool_Configurazione(DBData, Nothing, Chiave)

            DBData.Close()

            Return R_SpoolConfigurazione
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' This is for callers that already hold an open connection with no pending transaction. It
    ''' leaves the connection open.
    ''' </summary>
    Public Function RecuperaSpool_Configurazione(ByRef DBdata As Odbc.OdbcConnection, ByVal Chiave As String) As Spool_Configurazione
        Try
            Dim R_SpoolConfigurazione As Spool_Configurazione = RecuperaSpool_Configurazione(DBdata, Nothing, Chiave)

            Return R_SpoolConfigurazione
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' This is the reader that the other two overloads delegate to. It returns Nothing both when no
    ''' row matches and when an error occurs, so callers cannot tell the two apart.
    ''' </summary>
    Public Function RecuperaSpool_Configurazione(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Chiave As String) As Spool_Configurazione
        Try
            Dim DBC_Spool_Configurazione As Odbc.OdbcCommand
            Dim DBC_Spool_ConfigurazioneDataAdapter As Odbc.OdbcDataAdapter
            Dim DBC_Spool_ConfigurazioneTable As DataTable
            Dim DBC_Spool_ConfigurazioneRighe As IEnumerator(Of DataRow)
            Dim SQLString As String
            Dim R_SpoolConfigurazione As Spool_Configurazione

            R_SpoolConfigurazione = Nothing

            ' CHIAVE is compared as quoted text, the same way InserisciSpool_Configurazione writes
            ' it.
            SQLString = "SELECT * FROM an_tipidoc_regspool WHERE CHIAVE='" & Utility.ValidateString(Chiave & "") & "'"
            ' With a transaction pending on the connection, ADO.NET requires the command to be
            ' enlisted in it. That is why the transaction is passed only when one is given.
            If DBdataTran IsNot Nothing Then
                DBC_Spool_Configurazione = New Odbc.OdbcCommand(SQLString, DBdata, DBdataTran)
            Else
                DBC_Spool_Configurazione = New Odbc.OdbcCommand(SQLString, DBdata)
            End If
            'carico in memoria una tabella con i risultati
            DBC_Spool_ConfigurazioneDataAdapter = New Odbc.OdbcDataAdapter(DBC_Spool_Configurazione)
            DBC_Spool_ConfigurazioneTable = New DataTable
            ' Fill uses the already open connection and leaves it open, so closing it stays with
            ' the caller.
            DBC_Spool_ConfigurazioneDataAdapter.Fill(DBC_Spool_ConfigurazioneTable)
            DBC_Spool_ConfigurazioneRighe = DBC_Spool_ConfigurazioneTable.Rows.Cast(Of DataRow)().GetEnumerator()
            'leggo il record
            While DBC_Spool_ConfigurazioneRighe.MoveNext
                R_SpoolConfigurazione = RiempiStrutturaSpool_Configurazione(DBC_Spool_ConfigurazioneRighe)
            End While

            Return R_SpoolConfigurazione
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' This opens a connection and transaction around the inner insert, which builds its key from
    ''' MAX(CHIAVE). The read of the maximum and the insert therefore run in the same transaction.
    ''' </summary>
    Public Function InserisciSpool_Configurazione(ByVal Cartella As String, ByVal TipoDocumento As String, ByVal ElementoAssociato As Spool_ElementoAssociato,
                                                                    ByVal CarattereTerminazione As String, ByVal TipoImport As Spool_TipoImport, ByVal SovrascriviFile As Boolean) As Boolean
        Dim DBData As New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            DBDataTran = DBData.BeginTransaction
            ' A False from the inner insert is turned into an exception so that the Catch rolls
            ' back the transaction before returning False.
            If Not InserisciSpool_Configurazione(DBData, DBDataTran, Cartella, TipoDocumento, ElementoAssociato, CarattereTerminazione, TipoImport, SovrascriviFile) Then Throw New Exception("er_InserisciLineaProduzioneInserisciSpool_Configurazione")
            DBDataTran.Commit()

            DBData.Close()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBDataTran IsNot Nothing Then
                DBDataTran.Rollback()
            End If

            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' This assigns the next key as the largest existing CHIAVE plus one, then inserts the row in
    ''' the caller's transaction. It returns False on any error, including a key that does not parse
    ''' as an integer.
    ''' </summary>
    Public Function InserisciSpool_Configurazione(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Cartella As String, ByVal TipoDocumento As String,
                                                                ByVal ElementoAssociato As Spool_ElementoAssociato, ByVal CarattereTerminazione As String, ByVal TipoImport As Spool_TipoImport, ByVal SovrascriviFile As Boolean) As Boolean
        Try
            Dim DBC_Spool_Configurazione As Odbc.OdbcCommand
            Dim SQLString As String
            ' This value is kept when the table is empty, so the first configuration gets key 1.
            Dim Chiave As Integer = 1
            Dim MaxChiave As String

            SQLString = "SELECT MAX(CHIAVE) FROM an_tipidoc_regspool"
            DBC_Spool_Configurazione = New Odbc.OdbcCommand(SQLString, DBdata, DBdataTran)
            ' MAX over an empty table yields a null. Appending "" turns that into an empty string,
            ' so Chiave stays 1. If the maximum is 7, Integer.Parse gives 7 and the new key is 8.
            MaxChiave = DBC_Spool_Configurazione.ExecuteScalar & ""

            If MaxChiave <> "" Then
                Chiave = Integer.Parse(MaxChiave) + 1
            End If

            ' The audit and lock columns get the same fixed values as in the document type insert:
            ' INUSE 0, empty USERINUSE, PRGINUSE and STATO, and CURRENT_TIMESTAMP.
            SQLString = "INSERT INTO an_tipidoc_regspool (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,"
            SQLString += "CARTELLA,TIPODOCUMENTO,ELEMENTOASSOCIATO,CARTERMINAZIONE,TIPOIMPORT,SOVRASCRIVIFILE)"
            SQLString += " VALUES(0,'','',CURRENT_TIMESTAMP,'" & Login.Utente & "','" & Login.ApplicazioneDelTab & "',"
            SQLString += "'" & Utility.ValidateString(Login.Azienda) & "','',"
            ' The integer key is converted to text for ValidateString and written quoted. That
            ' matches the text comparison in RecuperaSpool_Configurazione.
            SQLString += "'" & Utility.ValidateString(Chiave) & "',"
            SQLString += "'" & Utility.ValidateString(Cartella) & "',"
            SQLString += "'" & Utility.ValidateString(TipoDocumento) & "',"
            ' Only Prodotto is stored as 'PRODOTTO'. Every other value is stored as '' and reads
            ' back as the default ElementoAssociato in RiempiStrutturaSpool_Configurazione.
            Select Case ElementoAssociato
                Case Spool_ElementoAssociato.Prodotto
                    SQLString += "'PRODOTTO',"
                Case Else
                    SQLString += "'',"
            End Select
            SQLString += "'" & Utility.ValidateString(CarattereTerminazione) & "',"
            ' TipoImport is written unquoted. SovrascriviFile follows as the integer from
            ' Convert_BooleanToInt and is the last value before the closing parenthesis.
            SQLString += TipoImport & ","
            SQLString += Utility.Convert_BooleanToInt(SovrascriviFile)
            SQLString += ")"

            DBC_Spool_Configurazione = New Odbc.OdbcCommand(SQLString, DBdata, DBdataTran)
            ' Anything other than exactly one inserted row is treated as a failure, logged, and
            ' returned as False.
            If (DBC_Spool_Configurazione.ExecuteNonQuery <> 1) Then Throw New Exception("er_InserisciSpool_Configurazione")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region

#End Region

End Class
