' Reads and writes records of the an_prod_detsta table through ODBC, and reads records of the
' an_prod_coqu table. Each record is keyed by an integer CHIAVE and linked to a product code. Most
' public operations come in layers. The outer overload opens its own connection from
' Login.DBAziendaString; for writes it also opens a transaction that it commits or rolls back. A
' middle overload takes an open connection and passes Nothing as the transaction. The innermost
' overload, taking connection and transaction, builds the SQL and does the work. Readers map rows
' with the private RiempiStruttura functions, which read the enumerator's current position.
' Failures are logged through Utility.LogRecord and come back as Nothing or False instead of being
' thrown, so callers must check return values.
Imports System.Xml.Serialization
Imports TelnoVan.TelnoVan
Imports System.Data.Odbc

Partial Public Class FunzioniProdotti

    ''' <summary>
    ''' Copies the row at the enumerator's current position into a DettStampo, so the caller must
    ''' already have called MoveNext. Every column goes through implicit conversion. A DBNull or
    ''' unconvertible value in any column is logged and gives Nothing, never a partly filled
    ''' structure.
    ''' </summary>
    Private Function RiempiStrutturaDettStampo(
                                   ByVal RigheDati As IEnumerator(Of DataRow)
                                   ) As DettStampo
        Try
            Dim StrutturaItem As New DettStampo With {
                .Chiave = RigheDati.Current("CHIAVE"),
                .CodiceProdotto = RigheDati.Current("CODICEPRODOTTO"),
                .NumeroStampo = RigheDati.Current("NUMEROSTAMPO"),
                .TipoStampo = RigheDati.Current("TIPOSTAMPO"),
                .NumeroPosizioni = RigheDati.Current("NUMEROPOSIZIONI"),
                .Specifica = RigheDati.Current("SPECIFICA"),
                .Lineato = RigheDati.Current("LINEATO"),
                .StampoRetro = RigheDati.Current("STAMPORETRO"),
                .LineatoStampoRetro = RigheDati.Current("LINEATOSTAMPORETRO"),
                .PesoGrs = RigheDati.Current("PESOGRS")
            }
            Return StrutturaItem
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Opens a private connection, reads with no transaction and closes the connection again. When
    ''' the read throws, the Close before Return is skipped, and the Finally check closes the
    ''' connection on that path.
    ''' </summary>
    Public Overloads Function RecuperaDettagliStampo(
                            ByVal Chiave As Integer
                            ) As DettStampo
        Dim DB_data As New OdbcConnection
        Try
            DB_data.ConnectionString = Login.DBAziendaString
            DB_data.Open()
            Dim StrutturaDettStampo As DettStampo = RecuperaDettagliStampo(
                                                              DB_data, Nothing, Chiave)
            DB_data.Close()
            Return StrutturaDettStampo
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DB_data.State <> ConnectionState.Closed Then DB_data.Close()
        End Try
    End Function


    ''' <summary>
    ''' For callers that already hold an open connection outside a transaction. The connection is
    ''' left open for the caller.
    ''' </summary>
    Public Overloads Function RecuperaDettagliStampo(
                        ByRef DBdata As OdbcConnection,
                        ByVal Chiave As Integer
                        ) As DettStampo
        Try
            Return RecuperaDettagliStampo(DBdata, Nothing, Chiave)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Core lookup by key. When no row matches, the result is an empty DettStampo rather than
    ''' Nothing, so Nothing signals only an error. When several rows match, each pass overwrites the
    ''' result and the last row wins. If mapping the last row fails, the result is Nothing.
    ''' </summary>
    Public Overloads Function RecuperaDettagliStampo(
                        ByRef DBdata As OdbcConnection,
                        ByRef DBdataTran As OdbcTransaction,
                        ByVal Chiave As Integer
                        ) As DettStampo
        Dim StrutturaDettStampo As DettStampo
        Try
            ' Created before the query so that a key with no row still returns an object.
            StrutturaDettStampo = New DettStampo()
            ' Chiave is an Integer, so the concatenation yields only a number; for example, 42
            ' gives "SELECT * FROM an_prod_detsta WHERE CHIAVE=42".
            Dim Sql As String = "SELECT * FROM an_prod_detsta WHERE CHIAVE=" & Chiave
            Dim RigheDati As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBdata, DBdataTran, Sql)
            While RigheDati.MoveNext() = True
                StrutturaDettStampo = RiempiStrutturaDettStampo(RigheDati)
            End While
            Return StrutturaDettStampo
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' List variant by product code, using its own connection. The Finally closes the connection
    ''' when the inner call throws before the explicit Close.
    ''' </summary>
    Public Overloads Function RecuperaDettagliStampo_DaCodiceProdotto(
                        ByVal CodiceProdotto As String
                        ) As List(Of DettStampo)
        Dim DB_data As New OdbcConnection
        Try
            DB_data.ConnectionString = Login.DBAziendaString
            DB_data.Open()
            Dim ListaDettStampo As List(Of DettStampo) =
                        RecuperaDettagliStampo_DaCodiceProdotto(DB_data, Nothing, CodiceProdotto)
            DB_data.Close()
            Return ListaDettStampo
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DB_data.State <> ConnectionState.Closed Then DB_data.Close()
        End Try
    End Function


    ''' <summary>
    ''' Product-code lookup on an existing connection, with no transaction.
    ''' </summary>
    Public Overloads Function RecuperaDettagliStampo_DaCodiceProdotto(
                        ByRef DBdata As OdbcConnection,
                        ByVal CodiceProdotto As String
                        ) As List(Of DettStampo)
        Try
            Return RecuperaDettagliStampo_DaCodiceProdotto(DBdata, Nothing, CodiceProdotto)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns every row for the product. With no rows the list is empty, and Nothing is returned
    ''' only when the query or enumeration throws.
    ''' </summary>
    Public Overloads Function RecuperaDettagliStampo_DaCodiceProdotto(
                        ByRef DBdata As OdbcConnection,
                        ByRef DBdataTran As OdbcTransaction,
                        ByVal CodiceProdotto As String
                        ) As List(Of DettStampo)
        Try
            Dim ListaDettStampo As New List(Of DettStampo)
            ' The product code goes through Utility.ValidateString before it is wrapped in single
            ' quotes. The filtered value, not the raw argument, is what gets compared.
            Dim Sql As String =
                        "SELECT * FROM an_prod_detsta" &
                        " WHERE CODICEPRODOTTO='" & Utility.ValidateString(CodiceProdotto, MatchType.Alfanumerical) & "'"
            Dim RigheDati As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBdata, DBdataTran, Sql)
            While RigheDati.MoveNext() = True
                ' A row that fails mapping adds a Nothing entry, so the list length still equals
                ' the number of rows read and callers must tolerate null items.
                ListaDettStampo.Add(RiempiStrutturaDettStampo(RigheDati))
            End While
            Return ListaDettStampo
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Standalone insert that owns its connection and transaction. It commits only when the inner
    ''' insert reports success, and any failure rolls the transaction back.
    ''' </summary>
    Public Function InserisciDettStampo(
                            ByVal CodiceProdotto As String,
                            ByVal NumeroStampo As String,
                            ByVal TipoStampo As String,
                            ByVal NumeroPosizioni As Integer,
                            ByVal Specifica As String,
                            ByVal Lineato As String,
                            ByVal StampoRetro As String,
                            ByVal LineatoRetro As String,
                            ByVal PesoGrs As Decimal
                            ) As Boolean
        Dim DB_data As New OdbcConnection
        Dim DB_tran As OdbcTransaction = Nothing
        Try
            DB_data.ConnectionString = Login.DBAziendaString
            DB_data.Open()
            DB_tran = DB_data.BeginTransaction
            Dim StatoOP As Boolean = InserisciDettStampo(DB_data, DB_tran,
                                                 CodiceProdotto, NumeroStampo, TipoStampo, NumeroPosizioni,
                                                 Specifica, Lineato, StampoRetro, LineatoRetro, PesoGrs)
            ' The inner overload reports failure by returning False, not by throwing. Raising here
            ' sends that case down the same rollback path as a real exception.
            If Not StatoOP Then Throw New Exception("er_InserisciDettStampo")
            DB_tran.Commit()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' DB_tran is still Nothing when Open or BeginTransaction failed, and then there is
            ' nothing to roll back.
            If DB_tran IsNot Nothing Then DB_tran.Rollback()
            Return False
        Finally
            If DB_data.State <> ConnectionState.Closed Then DB_data.Close()
        End Try
    End Function


    ''' <summary>
    ''' For callers running their own transaction. Nothing is committed or rolled back here, so on
    ''' False the caller must undo its transaction. A failure in the data step is logged twice, once
    ''' there and once here.
    ''' </summary>
    Public Function InserisciDettStampo(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction,
                            ByVal CodiceProdotto As String,
                            ByVal NumeroStampo As String,
                            ByVal TipoStampo As String,
                            ByVal NumeroPosizioni As Integer,
                            ByVal Specifica As String,
                            ByVal Lineato As String,
                            ByVal StampoRetro As String,
                            ByVal LineatoRetro As String,
                            ByVal PesoGrs As Decimal
                            ) As Boolean
        Try :
            If Not InserisciDettStampo_Dati(DBdata, DBdataTran,
                                        CodiceProdotto, NumeroStampo, TipoStampo, NumeroPosizioni,
                                        Specifica, Lineato, StampoRetro, LineatoRetro, PesoGrs) Then _
                Throw New Exception("er_InserisciDettStampo_Dati")
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds and runs the INSERT. Lock columns INUSE, USERINUSE and PRGINUSE are set to 0 and
    ''' empty strings, STATO is set to empty, and PWDATA takes the database clock. User, program and
    ''' company are bound as parameters.
    ''' </summary>
    Private Function InserisciDettStampo_Dati(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction,
                            ByVal CodiceProdotto As String,
                            ByVal NumeroStampo As String,
                            ByVal TipoStampo As String,
                            ByVal NumeroPosizioni As Integer,
                            ByVal Specifica As String,
                            ByVal Lineato As String,
                            ByVal StampoRetro As String,
                            ByVal LineatoRetro As String,
                            ByVal PesoGrs As Decimal
                             ) As Boolean
        Try
            Dim Sql As String = "INSERT INTO an_prod_detsta (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,"
            Sql &= "CHIAVE,CODICEPRODOTTO,NUMEROSTAMPO,TIPOSTAMPO,NUMEROPOSIZIONI,SPECIFICA,LINEATO,STAMPORETRO,LINEATOSTAMPORETRO,PESOGRS)"
            ' ODBC placeholders are positional: the three ? are filled in the order the parameters
            ' are added below, whatever names those parameters carry.
            Sql &= " VALUES(0,'','',CURRENT_TIMESTAMP,?,?,?,'',"
            ' The new CHIAVE is computed inside the same statement as the current maximum plus
            ' one. For example, a maximum of 17 gives 18, and an empty table makes MAX return
            ' NULL, so COALESCE gives 1.
            Sql &= "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM an_prod_detsta AS NEWK),"
            Sql &= "'" & Utility.ValidateString(CodiceProdotto, MatchType.Alfanumerical) & "',"
            Sql &= "'" & Utility.ValidateString(NumeroStampo, MatchType.Alfanumerical) & "',"
            Sql &= "'" & Utility.ValidateString(TipoStampo, MatchType.Alfanumerical) & "',"
            ' NumeroPosizioni is an Integer and is written unquoted as a numeric literal.
            Sql &= NumeroPosizioni & ","
            Sql &= "'" & Utility.ValidateString(Specifica, MatchType.Alfanumerical) & "',"
            Sql &= "'" & Utility.ValidateString(Lineato, MatchType.Alfanumerical) & "',"
            Sql &= "'" & Utility.ValidateString(StampoRetro, MatchType.Alfanumerical) & "',"
            Sql &= "'" & Utility.ValidateString(LineatoRetro, MatchType.Alfanumerical) & "',"
            ' Decimal.ToString follows the current culture, so under a comma-decimal culture 12,5
            ' would become an invalid SQL number. Replacing the comma turns it into 12.5.
            Sql &= PesoGrs.ToString.Replace(",", ".") & ")"
            Dim DBcommand As OdbcCommand = New OdbcCommand(Sql, DBdata, DBdataTran)
            ' A Nothing login value is replaced by an empty string, so PWUTENTE, PWPROGRAMMA and
            ' DITTA are always bound to a string.
            DBcommand.Parameters.AddWithValue("@PWUTENTE", If(Login.Utente, ""))
            DBcommand.Parameters.AddWithValue("@PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))
            DBcommand.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))
            Dim Record As Integer = DBcommand.ExecuteNonQuery()
            ' Exactly one inserted row counts as success; any other count is logged and returned
            ' as False.
            If Record <> 1 Then Throw New Exception("er_InserisciDettStampo_Dati")
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Standalone update with its own connection and transaction, following the same
    ''' commit-or-rollback pattern as the insert. The product code is not a parameter, so an update
    ''' cannot move a record to another product.
    ''' </summary>
    Public Function ModificaDettStampo(
                            ByVal Chiave As Integer,
                            ByVal NumeroStampo As String,
                            ByVal TipoStampo As String,
                            ByVal NumeroPosizioni As Integer,
                            ByVal Specifica As String,
                            ByVal Lineato As String,
                            ByVal StampoRetro As String,
                            ByVal LineatoRetro As String,
                            ByVal PesoGrs As Decimal
                            ) As Boolean
        Dim DB_data As New OdbcConnection
        Dim DB_tran As OdbcTransaction = Nothing
        Try
            DB_data.ConnectionString = Login.DBAziendaString
            DB_data.Open()
            DB_tran = DB_data.BeginTransaction
            If Not ModificaDettStampo(DB_data, DB_tran,
                                            Chiave, NumeroStampo, TipoStampo, NumeroPosizioni,
                                            Specifica, Lineato, StampoRetro, LineatoRetro, PesoGrs) Then _
                        Throw New Exception("er_ModificaDettStampo")
            DB_tran.Commit()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DB_tran IsNot Nothing Then DB_tran.Rollback()
            Return False
        Finally
            If DB_data.State <> ConnectionState.Closed Then DB_data.Close()
        End Try
    End Function

    ''' <summary>
    ''' Transaction-aware update. The caller owns the transaction and decides whether to commit
    ''' after a True result.
    ''' </summary>
    Public Function ModificaDettStampo(
                            ByRef DBdata As OdbcConnection,
                            ByRef DBdataTran As OdbcTransaction,
                            ByVal Chiave As Integer,
                            ByVal NumeroStampo As String,
                            ByVal TipoStampo As String,
                            ByVal NumeroPosizioni As Integer,
                            ByVal Specifica As String,
                            ByVal Lineato As String,
                            ByVal StampoRetro As String,
                            ByVal LineatoRetro As String,
                            ByVal PesoGrs As Decimal
                            ) As Boolean
        Try :
            If Not ModificaDettStampo_Dati(DBdata, DBdataTran,
                                    Chiave, NumeroStampo, TipoStampo, NumeroPosizioni,
                                    Specifica, Lineato, StampoRetro, LineatoRetro, PesoGrs) Then _
                Throw New Exception("er_ModificaDettStampo_Dati")
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Rewrites every editable column of one record and refreshes PWDATA, PWUTENTE and PWPROGRAMMA.
    ''' DITTA, STATO, CHIAVE and CODICEPRODOTTO keep their stored values.
    ''' </summary>
    Private Function ModificaDettStampo_Dati(ByRef DBdata As OdbcConnection,
                                    ByRef DBdataTran As OdbcTransaction,
                                    ByVal Chiave As Integer,
                                    ByVal NumeroStampo As String,
                                    ByVal TipoStampo As String,
                                    ByVal NumeroPosizioni As Integer,
                                    ByVal Specifica As String,
                                    ByVal Lineato As String,
                                    ByVal StampoRetro As String,
                                    ByVal LineatoRetro As String,
                                    ByVal PesoGrs As Decimal
                                    ) As Boolean
        Try
            Dim Sql As String = "UPDATE an_prod_detsta"
            Sql &= " SET PWDATA=CURRENT_TIMESTAMP,"
            Sql &= " PWUTENTE=?,"
            Sql &= " PWPROGRAMMA=?,"
            Sql &= " NUMEROSTAMPO='" & Utility.ValidateString(NumeroStampo, MatchType.Alfanumerical) & "',"
            Sql &= " TIPOSTAMPO='" & Utility.ValidateString(TipoStampo, MatchType.Alfanumerical) & "',"
            Sql &= " NUMEROPOSIZIONI=" & NumeroPosizioni & ","
            Sql &= " SPECIFICA = '" & Utility.ValidateString(Specifica, MatchType.Alfanumerical) & "',"
            Sql &= " LINEATO = '" & Utility.ValidateString(Lineato, MatchType.Alfanumerical) & "',"
            Sql &= " STAMPORETRO = '" & Utility.ValidateString(StampoRetro, MatchType.Alfanumerical) & "',"
            Sql &= " LINEATOSTAMPORETRO = '" & Utility.ValidateString(LineatoRetro, MatchType.Alfanumerical) & "',"
            ' Same culture-independent decimal literal as in the insert, for example 3,75 written
            ' as 3.75.
            Sql &= " PESOGRS = " & PesoGrs.ToString.Replace(",", ".")
            ' A key that matches no row updates zero rows, which the count check below turns into
            ' False.
            Sql &= " WHERE CHIAVE=" & Chiave
            Dim DBcommand As OdbcCommand = New OdbcCommand(Sql, DBdata, DBdataTran)
            ' The two positional ? are filled in this order: user first, then program.
            DBcommand.Parameters.AddWithValue("@PWUTENTE", If(Login.Utente, ""))
            DBcommand.Parameters.AddWithValue("@PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))
            Dim Record As Integer = DBcommand.ExecuteNonQuery()
            If Record <> 1 Then Throw New Exception("er_ModificaDettStampo_Dati")
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Standalone delete of one record, committed only when exactly one row was removed and rolled
    ''' back otherwise.
    ''' </summary>
    Public Function EliminaDettStampo(
                            ByVal Chiave As Integer
                            ) As Boolean

        Dim DB_data As New OdbcConnection
        Dim DB_tran As OdbcTransaction = Nothing
        Try
            DB_data.ConnectionString = Login.DBAziendaString
            DB_data.Open()
            DB_tran = DB_data.BeginTransaction
            If Not EliminaDettStampo(DB_data, DB_tran, Chiave) Then _
                        Throw New Exception("er_EliminaDettStampo")
            DB_tran.Commit()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DB_tran IsNot Nothing Then DB_tran.Rollback()
            Return False
        Finally
            If DB_data.State <> ConnectionState.Closed Then DB_data.Close()
        End Try

    End Function

    ''' <summary>
    ''' Transaction-aware delete. The caller must roll back its transaction on False.
    ''' </summary>
    Public Function EliminaDettStampo(
                    ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction,
                    ByVal Chiave As Integer
                    ) As Boolean

        Try :
            ' The filter holds a single condition, for example "CHIAVE=42". It is passed with the
            ' table name to Utility.DeleteRecord.
            Dim filter As New Specialized.StringCollection From {"CHIAVE=" & Chiave}
            Dim Record As Integer = Utility.DeleteRecord(DBdata, DBdataTran, "an_prod_detsta", filter, True)
            ' The return value of DeleteRecord is treated as the affected-row count. Zero rows, or
            ' more than one, is reported as failure.
            If Record <> 1 Then Throw New Exception("er_EliminaDettStampo")
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function


    '''''''''''''''''''''''''''''''''''''''''''''''''
    ' PARAMETRI PER IL CONTROLLO QUALITA' DEL PRODOTTO
    '''''''''''''''''''''''''''''''''''''''''''''''''

    ''' <summary>
    ''' Riempie struttura parametri per il controllo qualita' di un prodotto.
    ''' </summary>
    Private Function RiempiStrutturaParametriControlloQualita(
                                        ByRef RigheDati As IEnumerator(Of DataRow)
                                        ) As ParametriControlloQualita

        Dim StrutturaItem As ParametriControlloQualita

        Try :

            ' Same contract as the other row mapper: it reads the enumerator's current row, and
            ' any column that fails conversion makes the whole result Nothing.
            StrutturaItem = New ParametriControlloQualita()
            StrutturaItem.Ditta = RigheDati.Current("DITTA")
            StrutturaItem.Stato = RigheDati.Current("STATO")
            StrutturaItem.Chiave = RigheDati.Current("CHIAVE")
            StrutturaItem.CodiceProdotto = RigheDati.Current("CODICEPRODOTTO")
            ' Several properties take columns with different names; for example, Tracciabilita is
            ' filled from GESTISCITRACCIABILITA.
            StrutturaItem.Tracciabilita = RigheDati.Current("GESTISCITRACCIABILITA")
            StrutturaItem.controllaIngresso = RigheDati.Current("CONTROLLAINGRESSO")
            StrutturaItem.ControlloQualita_RicezioneAcquisto = RigheDati.Current("CONTROLLOQUALITAACQUISTI")
            StrutturaItem.ControlloQualita_RicezioneContoLavoro = RigheDati.Current("CONTROLLOQUALITACONTOLAVORO")
            StrutturaItem.ControlloQualita_StoccaggioProduzione = RigheDati.Current("CONTROLLOQUALITAPRODUZIONE")
            StrutturaItem.ControlloQualita_InProduzione = RigheDati.Current("CONTROLLOQUALITAINPRODUZIONE")
            StrutturaItem.creaLottoConOrdAcq = RigheDati.Current("CREALOTTOCONORDACQ")
            StrutturaItem.creaLottoConOrdTer = RigheDati.Current("CREALOTTOCONORDTER")
            StrutturaItem.creaLottoConOrdPro = RigheDati.Current("CREALOTTOCONORDPRO")
            StrutturaItem.Stato = RigheDati.Current("STATO")
            StrutturaItem.fasiSoggACoInProd = RigheDati.Current("FASISOGGACOINPROD")
            ' The last eight assignments form four pairs of level and AQL values, one pair each
            ' for the COACQ, COPRZ, COTER and COFPZ column groups.
            StrutturaItem.CoAcquisti_Liv = RigheDati.Current("COACQLIV")
            StrutturaItem.CoAcquisti_AQL = RigheDati.Current("COACQAQL")
            StrutturaItem.CoProduzione_Liv = RigheDati.Current("COPRZLIV")
            StrutturaItem.CoProduzione_AQL = RigheDati.Current("COPRZAQL")
            StrutturaItem.CoTerzisti_Liv = RigheDati.Current("COTERLIV")
            StrutturaItem.CoTerzisti_AQL = RigheDati.Current("COTERAQL")
            StrutturaItem.CoFasiProduz_Liv = RigheDati.Current("COFPZLIV")
            StrutturaItem.CoFasiProduz_AQL = RigheDati.Current("COFPZAQL")

            Return StrutturaItem

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return Nothing

        End Try

    End Function

    ''' <summary>
    ''' Reads quality-control parameters by key with a connection opened here and closed after the
    ''' read.
    ''' </summary>
    Public Overloads Function RecuperaParametriControlloQualita(
                                ByVal Chiave As Integer
                                ) As ParametriControlloQualita

        Dim DB_data As New OdbcConnection

        Try :

            DB_data.ConnectionString = Login.DBAziendaString
            DB_data.Open()
            Dim DettStampo As ParametriControlloQualita = RecuperaParametriControlloQualita(
                                                        DB_data, Nothing, Chiave)
            DB_data.Close()
            Return DettStampo

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return Nothing

        End Try

    End Function

    ''' <summary>
    ''' Key lookup on an existing connection, with no transaction.
    ''' </summary>
    Public Overloads Function RecuperaParametriControlloQualita(
                            ByRef DBdata As OdbcConnection,
                            ByVal Chiave As Integer
                            ) As ParametriControlloQualita
        Try

            Return RecuperaParametriControlloQualita(DBdata, Nothing, Chiave)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Core key lookup on an_prod_coqu. As with the other reader, no match yields an empty object
    ''' and several matches yield the last row.
    ''' </summary>
    Public Overloads Function RecuperaParametriControlloQualita(
                            ByRef DBdata As OdbcConnection,
                            ByRef DBdataTran As OdbcTransaction,
                            ByVal Chiave As Integer
                            ) As ParametriControlloQualita

        Dim Sql As String
        Dim IeRigheDati As IEnumerator(Of DataRow)
        Dim StrutturaParametriControlloQualita As ParametriControlloQualita

        Try :

            Sql = "SELECT * FROM an_prod_coqu WHERE CHIAVE=" & Chiave
            IeRigheDati = Utility.GetIEnumerator(
                            DBdata, DBdataTran, Sql
                            )
            ' A Nothing enumerator is turned into an exception whose message carries the SQL text,
            ' so the log records which query failed.
            If IeRigheDati Is Nothing Then _
                Throw New Exception("er_GetIEnumerator_" & Sql)
            StrutturaParametriControlloQualita = New ParametriControlloQualita()
            While IeRigheDati.MoveNext()
                StrutturaParametriControlloQualita =
                    RiempiStrutturaParametriControlloQualita(IeRigheDati)
            End While
            Return StrutturaParametriControlloQualita

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return Nothing

        End Try

    End Function


    ''' <summary>
    ''' Product-code lookup with its own connection. Its log entries append the application tab name
    ''' after the user.
    ''' </summary>
    Public Overloads Function RecuperaParametriControlloQualitaDaCodiceProdotto(
                                                ByVal CodiceProdotto As String
                                                ) As ParametriControlloQualita

        Dim DB_data As New OdbcConnection

        Try :

            DB_data.ConnectionString = Login.DBAziendaString
            DB_data.Open()
            Dim DettStampo As ParametriControlloQualita = RecuperaParametriControlloQualitaDaCodiceProdotto(
                                                        DB_data, Nothing, CodiceProdotto)
            DB_data.Close()
            Return DettStampo

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente & " " & Login.ApplicazioneDelTab)
            Return Nothing

        End Try

    End Function

    ''' <summary>
    ''' Product-code lookup on an existing connection. It passes Nothing as the transaction and logs
    ''' user plus application tab on failure.
    ''' </summary>
    Public Overloads Function RecuperaParametriControlloQualitaDaCodiceProdotto(
                            ByRef DBdata As OdbcConnection,
                            ByVal CodiceProdotto As String
                            ) As ParametriControlloQualita
        Try

            Return RecuperaParametriControlloQualitaDaCodiceProdotto(DBdata, Nothing, CodiceProdotto)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente & " " & Login.ApplicazioneDelTab)
            Return Nothing
        End Try
    End Function

End Class
