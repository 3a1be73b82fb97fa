' Supplier delivery-note (DDT) helpers that list purchase reason codes, compare two warehouses,
' stamp triangulation references on a DDT header, and update label counters and the hidden-label
' flag on DDT rows. Most operations come in pairs. The outer overload opens its own ODBC
' connection, and a transaction when it writes, then delegates to an overload that takes an
' existing connection and transaction. Inner overloads catch every exception, log it through
' Utility.LogRecord and return False or Nothing instead of throwing. Outer wrappers turn a False
' result into an exception, so the transaction is rolled back and nothing is committed partially.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Imports System.Math
Imports System.Collections.Specialized

Partial Public Class FunzioniDDTFornitore


    ''' <summary>
    ''' Returns the CODICE values as one string with a comma after each code, so codes A and B give
    ''' "A,B,". No matching rows give an empty string, while an error gives Nothing, and callers can
    ''' tell the two apart. With Prebolle the query keeps only the pre-delivery-note reason type.
    ''' Otherwise it drops that type and five other transfer, service and return types.
    ''' </summary>
    Public Function RecuperaCausaliAcquistoBollettabili(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, _
    Optional ByVal Ditta As String = "", Optional ByVal Prebolle As Boolean = False) As String
        ' le causali vengono restituite così: codici separati da virgole senza apici 
        Try
            Dim CausaliAcq As String = ""

            Dim StringaSql = "SELECT CODICE FROM an_causaliacq"
            If Prebolle Then
                ' Each type code is built by ConvertiTipoCausale_DaEnumeratore_ACodice and
                ' inserted as a quoted literal, not as a parameter.
                StringaSql += " WHERE TIPOCAUSALE = '" + FunzioniAnagrafiche.ConvertiTipoCausale_DaEnumeratore_ACodice( _
                      FunzioniAnagrafiche.TipoCausale.Acquisto, FunzioniAnagrafiche.TipoCausale.Acquisto_PreBolla) + "'"
            Else
                ' The six converted codes are joined into one NOT IN list of quoted literals.
                StringaSql += " WHERE TIPOCAUSALE NOT IN ('" + FunzioniAnagrafiche.ConvertiTipoCausale_DaEnumeratore_ACodice( _
                      FunzioniAnagrafiche.TipoCausale.Acquisto, FunzioniAnagrafiche.TipoCausale.Acquisto_PreBolla) + "','" + FunzioniAnagrafiche.ConvertiTipoCausale_DaEnumeratore_ACodice( _
                      FunzioniAnagrafiche.TipoCausale.Acquisto, FunzioniAnagrafiche.TipoCausale.ACQUISTO_DI_TRASFERIMENTO) + "','" + _
                           FunzioniAnagrafiche.ConvertiTipoCausale_DaEnumeratore_ACodice( _
                      FunzioniAnagrafiche.TipoCausale.Acquisto, FunzioniAnagrafiche.TipoCausale.Acquisto_di_servizio) + "','" + FunzioniAnagrafiche.ConvertiTipoCausale_DaEnumeratore_ACodice( _
                      FunzioniAnagrafiche.TipoCausale.Acquisto, FunzioniAnagrafiche.TipoCausale.Reso_DI_TRASFERIMENTO) + "','" + FunzioniAnagrafiche.ConvertiTipoCausale_DaEnumeratore_ACodice( _
                      FunzioniAnagrafiche.TipoCausale.Acquisto, FunzioniAnagrafiche.TipoCausale.RESO_SEMPLICE) + "','" + FunzioniAnagrafiche.ConvertiTipoCausale_DaEnumeratore_ACodice(FunzioniAnagrafiche.TipoCausale.Acquisto, FunzioniAnagrafiche.TipoCausale.Resi_Straordinari) + "')"
            End If
            ' la utilizzo anche per recupero normati causali bollettabili all'ordine  bisogna insomma gestire le prebolle!!
            If (Ditta Is Nothing OrElse Ditta.Trim = "") = False Then
                ' Both branches above already add a WHERE clause, so appending AND is always
                ' valid. Rows with a NULL or blank DITTA count as shared by every company.
                StringaSql = StringaSql & " AND (DITTA IS NULL OR DITTA='' OR DITTA=?)"
            End If
            Dim sqlCom As OdbcCommand = Nothing
            ' The command joins the caller's transaction when one is passed, so it runs in that
            ' transaction's context.
            If DBdataTran Is Nothing Then
                sqlCom = New OdbcCommand(StringaSql, DBdata)
            Else
                sqlCom = New OdbcCommand(StringaSql, DBdata, DBdataTran)
            End If
            ' This repeats the test from the query-building step so that one value is bound for
            ' each ? placeholder. ODBC binds by position and ignores the "@DITTA" name.
            If (Ditta Is Nothing OrElse Ditta.Trim = "") = False Then
                sqlCom.Parameters.AddWithValue("@DITTA", Ditta)
            End If

            Dim sqlRec As OdbcDataReader = sqlCom.ExecuteReader()
            While sqlRec.Read()
                ' A comma is appended after every code, including the last, so callers that split
                ' the list get one empty trailing element.
                CausaliAcq = CausaliAcq & (sqlRec("CODICE") & ",")
            End While
            sqlRec.Close()
            Return CausaliAcq
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens a dedicated connection without a transaction and delegates to the four-argument
    ''' overload. Any failure is logged and reported as False.
    ''' </summary>
    Public Function ControllaMagazziniRigheDDT(ByVal MagazzinoDestinazioneAttuale As String, ByVal Magazzino As String) As Boolean
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            'La conferma dell'arrivo non può essere fatta in presenza di magazzini diversi fra gli acquisti e i cespiti
            Dim Ritorno = ControllaMagazziniRigheDDT(DBData, Nothing, MagazzinoDestinazioneAttuale, Magazzino)
            ' The connection is closed on the success path. The Finally block checks State, so it
            ' does not close the connection a second time.
            DBData.Close()
            Return Ritorno

        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        Finally
            ' A State of 0 is ConnectionState.Closed, so only a connection that is still open is
            ' closed here.
            If DBData.State <> 0 Then
                DBData.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' For callers that already hold an open connection but no transaction; Nothing is passed as
    ''' the transaction.
    ''' </summary>
    Public Function ControllaMagazziniRigheDDT(ByRef DBData As OdbcConnection, ByVal MagazzinoDestinazioneAttuale As String, ByVal Magazzino As String) As Boolean
        Try
            'La conferma dell'arrivo non può essere fatta in presenza di magazzini diversi fra gli acquisti e i cespiti
            Return ControllaMagazziniRigheDDT(DBData, Nothing, MagazzinoDestinazioneAttuale, Magazzino)

        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Returns True when no destination warehouse is given, without touching the database. It also
    ''' returns True when both warehouses share the same TipoMagazzino and CodiceGruppo. It returns
    ''' False when they differ, or when either warehouse cannot be loaded, because that exception is
    ''' caught and logged here.
    ''' </summary>
    Public Function ControllaMagazziniRigheDDT(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal MagazzinoDestinazioneAttuale As String, ByVal Magazzino As String) As Boolean
        Try
            If MagazzinoDestinazioneAttuale.Trim = "" Then Return True

            Dim StringaSql As String = ""
            Dim Param As String = ""
            Dim FunzMag As New FunzioniMagazzino(Me.Login)
            Dim Mag As FunzioniMagazzino.Magazzino = FunzMag.RecuperaInformazioniMazzino(DBData, DBDataTran, MagazzinoDestinazioneAttuale)
            ' An empty Codice on the returned structure is how a missing warehouse is detected.
            If Mag.Codice = "" Then Throw New Exception("er_RecuperaInformazioniMazzino_" & MagazzinoDestinazioneAttuale)
            Dim MagDDT As FunzioniMagazzino.Magazzino = FunzMag.RecuperaInformazioniMazzino(DBData, DBDataTran, Magazzino)
            If MagDDT.Codice = "" Then Throw New Exception("er_RecuperaInformazioniMazzino_" & Magazzino)
            ' Type and group must both match; a shared group with a different type still returns
            ' False.
            If Mag.TipoMagazzino = MagDDT.TipoMagazzino AndAlso Mag.CodiceGruppo = MagDDT.CodiceGruppo Then
                Return True
            End If
            Return False

        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Loads the DDT row by its key only to learn which DDT header it belongs to, then delegates
    ''' the header update. A row whose Chiave is 0 or negative is treated as not found.
    ''' </summary>
    Public Function AggiornaRiferimentiTriangolazioneDDT(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, _
    ByVal ChiaveRigaDDT As Integer, ByVal ChiaveOrdine As Integer, ByVal CodiceFornitoreTriangolazione As String) As Boolean
        Try
            Dim RigaDDT As RigaDDT = Me.RecuperaRigaDDTFornitore(DBdata, DBdataTran, ChiaveRigaDDT, False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox)
            ' The ChiaveRigaDDT value is included in the error text so the log shows which row key
            ' failed to load.
            If RigaDDT.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaDDTFornitore_" & CStr(ChiaveRigaDDT))

            If AggiornaRiferimentiTriangolazioneDDT(DBdata, DBdataTran, RigaDDT, ChiaveOrdine, CodiceFornitoreTriangolazione) = False Then _
                  Throw New Exception("er_AggiornaRiferimentiTriangolazioneDDT_KR_" & CStr(RigaDDT.Chiave))

            Return True
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Updates the header identified by RigaDDT.ChiaveDDT, not the row itself. It sets the
    ''' triangulation order key and supplier, and stamps PWDATA, PWUTENTE and PWPROGRAMMA. The
    ''' update must touch exactly one header; 0 or more than 1 rows cause a logged exception and a
    ''' False result.
    ''' </summary>
    Public Function AggiornaRiferimentiTriangolazioneDDT(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, _
    ByVal RigaDDT As RigaDDT, ByVal ChiaveOrdine As Integer, ByVal CodiceFornitoreTriangolazione As String) As Boolean
        Try
            Dim StringaSql As String = "UPDATE dt_ddtfor_head"
            StringaSql = StringaSql & " SET PWDATA=CURRENT_TIMESTAMP,"
            StringaSql = StringaSql & " PWUTENTE=?,"
            StringaSql = StringaSql & " PWPROGRAMMA=?,"
            ' ChiaveOrdine and the header key are concatenated as integers; only the text values
            ' go through parameters.
            StringaSql = StringaSql & " CHIAVEORDINETRIANGOLAZIONE=" & ChiaveOrdine & ","
            StringaSql = StringaSql & " CODICEFORNITORETRIANGOLAZIONE=?"
            StringaSql = StringaSql & " WHERE CHIAVE=" & RigaDDT.ChiaveDDT
            Dim sqlCom As New OdbcCommand(StringaSql, DBdata, DBdataTran)
            ' Parameters are added in the same order as the ? placeholders: user, program,
            ' supplier. A Nothing value for any of them is stored as an empty string.
            sqlCom.Parameters.AddWithValue("@PWUTENTE", If(Me.Login.Utente, ""))
            sqlCom.Parameters.AddWithValue("@PWPROGRAMMA", If(Me.Login.ApplicazioneDelTab, ""))
            sqlCom.Parameters.AddWithValue("@CODICEFORNITORETRIANGOLAZIONE", If(CodiceFornitoreTriangolazione, ""))
            Dim Affected As Integer = sqlCom.ExecuteNonQuery()
            If Affected <> 1 Then
                Throw New Exception("er_AggiornaAvanzamentoFatturazioneTestataDDTFornitore")
            End If
            Return True
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        End Try
    End Function



    ''' <summary>
    ''' Transactional wrapper. It commits only when the inner update reports success; otherwise it
    ''' throws so that the Catch block rolls back.
    ''' </summary>
    Public Function SettaEtichetteStampateRigheDDTFor(ByVal NumeroEtichette As Integer, _
                                                    ByVal Prodotto As String, ByVal ChiaveDDT As Integer) As Boolean

        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction
            If (SettaEtichetteStampateRigheDDTFor(DBdata, DBdataTran, NumeroEtichette, Prodotto, ChiaveDDT) = False) Then
                Throw New Exception("er_SettaEtichetteStampateRigheDDTFor")
            End If
            DBdataTran.Commit()
            DBdata.Close()
            Return True

        Catch ex As Exception
            ' DBdataTran is still Nothing if Open or BeginTransaction failed, so the rollback is
            ' guarded.
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        Finally
            If DBdata.State <> 0 Then
                DBdata.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Adds NumeroEtichette to ETICHETTESTAMPATE on every row of the DDT that carries the product.
    ''' For example, two rows of the product holding 3 and 0, with NumeroEtichette 2, end at 5 and
    ''' 2. A negative number lowers the counters. Zero matching rows is an error.
    ''' </summary>
    Public Function SettaEtichetteStampateRigheDDTFor(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal NumeroEtichette As Integer, _
                                                    ByVal Prodotto As String, ByVal ChiaveDDT As Integer) As Boolean
        Try

            Dim StringaSql As String = "UPDATE dt_ddtfor_rows" & _
            " SET ETICHETTESTAMPATE = ETICHETTESTAMPATE + " & CStr(NumeroEtichette) & _
            " WHERE CHIAVEDDT = " & CStr(ChiaveDDT) & _
            " AND PRODOTTO = ?"
            Dim sqlCom As New OdbcCommand(StringaSql, DBdata, DBdataTran)
            ' A Nothing product is bound as an empty string, which then matches only rows whose
            ' PRODOTTO is empty.
            sqlCom.Parameters.AddWithValue("@PRODOTTO", If(Prodotto, ""))
            Dim rowAffected As Integer = sqlCom.ExecuteNonQuery()
            If rowAffected <= 0 Then
                Throw New Exception("er_SettaEtichetteStampateRigheDDTFor_PROD_" & Prodotto & "_KDDT_" & CStr(ChiaveDDT))
            End If
            Return True

        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Same transactional wrapper as the product-based version, but it targets one row by its key.
    ''' </summary>
    Public Function SettaEtichetteStampateRigaDDTFor(ByVal NumeroEtichette As Integer, _
                                                    ByVal KRowDDT As Integer) As Boolean

        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction
            If (SettaEtichetteStampateRigaDDTFor(DBdata, DBdataTran, NumeroEtichette, KRowDDT) = False) Then
                Throw New Exception("er_SettaEtichetteStampateRigaDDTFor")
            End If
            DBdataTran.Commit()
            DBdata.Close()
            Return True

        Catch ex As Exception
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        Finally
            If DBdata.State <> 0 Then
                DBdata.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Increments the counter on the single row whose CHIAVE equals KRowDDT. If no row is updated,
    ''' the result is False.
    ''' </summary>
    Public Function SettaEtichetteStampateRigaDDTFor(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal NumeroEtichette As Integer, _
                                                    ByVal KRowDDT As Integer) As Boolean
        Try

            Dim StringaSql As String = "UPDATE dt_ddtfor_rows" & _
            " SET ETICHETTESTAMPATE = ETICHETTESTAMPATE + " & CStr(NumeroEtichette) & _
            " WHERE CHIAVE = " & CStr(KRowDDT)
            Dim sqlCom As New OdbcCommand(StringaSql, DBdata, DBdataTran)
            Dim rowAffected As Integer = sqlCom.ExecuteNonQuery()
            If rowAffected <= 0 Then
                Throw New Exception("er_SettaEtichetteStampateRigaDDTFor_Krow_" & CStr(KRowDDT))
            End If
            Return True

        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The integer flag becomes a Boolean through CBool, so 0 means visible and any non-zero value
    ''' means hidden.
    ''' </summary>
    Public Function SettaFlagNascostoRigheDDTFor(ByVal Nascosto As Integer, _
                                                    ByVal Prodotto As String, ByVal ChiaveDDT As Integer) As Boolean

        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction
            If (SettaFlagNascostoRigheDDTFor(DBdata, DBdataTran, CBool(Nascosto), Prodotto, ChiaveDDT) = False) Then
                Throw New Exception("er_SettaFlagNascostoRigheDDTFor")
            End If
            DBdataTran.Commit()
            DBdata.Close()
            Return True

        Catch ex As Exception
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        Finally
            If DBdata.State <> 0 Then
                DBdata.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Sets ETICHNASCOSTA through Utility.SetFlag, with conditions on DDT key and product collected
    ''' in a StringCollection. Unlike the label counter, it requires exactly one affected row. A
    ''' product that appears on two rows of the same DDT therefore returns False, and the outer
    ''' wrapper rolls back.
    ''' </summary>
    Public Function SettaFlagNascostoRigheDDTFor(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Nascosto As Boolean, _
                                                    ByVal Prodotto As String, ByVal ChiaveDDT As Integer) As Boolean
        Try
            Dim Where As New System.Collections.Specialized.StringCollection
            Where.Add("CHIAVEDDT=" & CStr(ChiaveDDT))
            ' The product is embedded as a literal with single quotes doubled, so O'B becomes
            ' 'O''B'.
            Where.Add("PRODOTTO='" & Replace(Prodotto, "'", "''") & "'")

            Dim RowAffected As Integer = Me.Utility.SetFlag(DBdata, DBdataTran, _
                                   "dt_ddtfor_rows", _
                                   Nascosto, _
                                   "ETICHNASCOSTA", _
                                   Where)
            ' The value returned by SetFlag is treated as the affected-row count.
            If RowAffected <> 1 Then
                Throw New Exception("er_SettaFlagNascostoRigheDDTFor_PROD_" & Prodotto & "_KDDT_" & CStr(ChiaveDDT))
            End If
            Return True

        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Opens two connections: DBdata carries the transaction for writes, and DBdataLettura is
    ''' opened without a transaction and passed along as a separate reading connection. Both are
    ''' closed in Finally whatever the outcome.
    ''' </summary>
    Public Function ConfermaArrivo(ByVal chiaveDDT As Integer, ByVal dataArrivoEff As Integer, ByVal Triangolazione As Triangolazione, _
                                   ByVal FornitoreTriangolazione As String, ByVal AllaConfermaArrivo As Boolean, ByVal ChiaveListaMov As Integer) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataLettura As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdataLettura.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataLettura.Open()
            DBdataTran = DBdata.BeginTransaction
            ' A False result from the inner ConfermaArrivo is turned into an exception that
            ' carries the DDT key, so the Catch block rolls back.
            If (ConfermaArrivo(DBdata, DBdataTran, DBdataLettura, chiaveDDT, dataArrivoEff, Triangolazione, FornitoreTriangolazione, AllaConfermaArrivo, ChiaveListaMov) = False) Then
                Throw New Exception("er_ConfermaArrivo_" & CStr(chiaveDDT))
            End If
            DBdataTran.Commit()
            DBdata.Close()
            DBdataLettura.Close()
            Return True

        Catch ex As Exception
            ' The rollback covers only work done on DBdata, because DBdataLettura was never
            ' enlisted in the transaction.
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        Finally
            If DBdata.State <> 0 Then
                DBdata.Close()
            End If
            ' The reading connection gets its own State check, so it is closed even when DBdata
            ' failed first.
            If DBdataLettura.State <> 0 Then
                DBdataLettura.Close()
            End If
        End Try
    End Function

End Class
