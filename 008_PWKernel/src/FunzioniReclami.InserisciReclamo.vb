' Manages complaint rows in dt_reclami: it lists the products and elements with open complaints,
' checks that a complaint number is not already used, decides whether a sales invoice or
' delivery-note line is still under warranty, inserts a new complaint together with its main
' comment thread, links a complaint to a parent, and records an archived PDF for a complaint. Most
' operations come as overload pairs, where the outer one opens its own connection from
' Login.DBAziendaString (plus a transaction when writing) and delegates to an overload that takes
' the caller's connection and optional transaction. Errors are logged through Utility.LogRecord
' and turned into a sentinel result (-1, False or Nothing) rather than rethrown. The DITTA company
' filter is only added when UsaDittaNuovo is set. A new complaint's key is found after the INSERT
' by the session ID written into USERINUSE, so that lookup must run on the same connection and
' transaction as the insert.
Imports System.Data.Odbc
Imports System.IO
Imports TelnoVan.TelnoVan
Imports TelnoVan.Extensions
Imports PWKernel.PianificatoreAttivitaUtility

Partial Public Class FunzioniReclami

    ''' <summary>
    ''' Builds a map from CODICEPRODOTTO to an ArrayList of distinct ELEMENTO values, taken from
    ''' complaints whose STATO is blank and whose STATORECLAMO is below 8. For example, rows
    ''' (E1,P1), (E2,P1) and (E1,P2) give P1 → [E1,E2] and P2 → [E1]. FiltraTipologie is a
    ''' comma-separated list of complaint types, and an empty string means no type filter. Returns
    ''' Nothing on any error.
    ''' </summary>
    Public Function RecuperaHashProdottiClientiReclamiAperti(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal FiltraTipologie As String) As Hashtable
        Try
            Dim ret As Hashtable = New Hashtable

            'cerco tutti gli elementi e relativi prodotti associati ai reclami aperti!
            Dim query As String = "SELECT DISTINCT ELEMENTO,CODICEPRODOTTO FROM dt_reclami WHERE   (STATO IS NULL OR STATO='')"

            If UsaDittaNuovo Then
                query += " AND (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')"
            End If

            'filtro eventuali tipologie!

            Dim parametriTipologie As New List(Of String)
            If FiltraTipologie <> "" Then
                Dim segnaposti As New List(Of String)
                ' Split does not trim, so in "1, 2" the second value is bound as " 2" with its
                ' leading space.
                For Each tipologia As String In FiltraTipologie.Split(","c)
                    segnaposti.Add("?")
                    parametriTipologie.Add(tipologia)
                Next
                ' ODBC placeholders are positional, so the values must be added later in the same
                ' order as the "?" marks; both lists are filled in this same loop, which keeps
                ' them aligned.
                query += " AND TIPOLOGIARECLAMO IN (" & String.Join(",", segnaposti) & ")"
            End If

            'filtro gli stati < 8 che indicano i reclami non ancora chiusi!
            Dim STATORECALAMO_CHIUSI As Integer = 8

            ' The comparison is strict, so status 8 itself counts as closed.
            query += " AND STATORECLAMO<" & STATORECALAMO_CHIUSI


            Dim cmd As OdbcCommand = Nothing
            ' An OdbcCommand on a connection that has a pending local transaction must be given
            ' that transaction, so it is passed whenever the caller supplied one.
            If DBdataTran Is Nothing Then
                cmd = New OdbcCommand(query, DBdata)
            Else
                cmd = New OdbcCommand(query, DBdata, DBdataTran)
            End If
            For Each tipologia As String In parametriTipologie
                cmd.Parameters.AddWithValue("?", tipologia)
            Next
            Dim rs As OdbcDataReader = cmd.ExecuteReader

            While rs.Read
                ' Keys are the boxed column values, so rows with equal product codes land on the
                ' same entry. The Contains check keeps each element listed once per product.
                If ret.ContainsKey(rs("CODICEPRODOTTO")) = True Then
                    Dim elencoelementi As ArrayList = DirectCast(ret(rs("CODICEPRODOTTO")), ArrayList)

                    If elencoelementi.Contains(rs("ELEMENTO")) = False Then
                        elencoelementi.Add(rs("ELEMENTO"))
                    End If

                    ret(rs("CODICEPRODOTTO")) = elencoelementi
                Else
                    Dim elenco As New ArrayList

                    elenco.Add(rs("ELEMENTO"))
                    ret.Add(rs("CODICEPRODOTTO"), elenco)
                End If
            End While

            rs.Close()

            Return ret
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Standalone check on a fresh connection without a transaction. A failure returns False, which
    ''' is the same result as "number already in use".
    ''' </summary>
    Public Function ControllaNumeroReclamoUnivoco(ByVal NumeroReclamo As String, ByVal KReclamo As Integer) As Boolean
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Return ControllaNumeroReclamoUnivoco(DBData, Nothing, NumeroReclamo, KReclamo)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Uses the caller's open connection with no transaction.
    ''' </summary>
    Public Function ControllaNumeroReclamoUnivoco(ByRef DBData As OdbcConnection, ByVal NumeroReclamo As String, ByVal KReclamo As Integer) As Boolean
        Try
            Return ControllaNumeroReclamoUnivoco(DBData, Nothing, NumeroReclamo, KReclamo)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Returns True when no other open complaint (blank STATO, same company when filtered) has this
    ''' NUMERORECLAMO. Pass 0 for a new complaint; pass the complaint's own key when editing, so
    ''' that its own row is ignored. For example, if number "R-10" belongs to key 5, the check
    ''' returns True with KReclamo 5 but False with 0 or 7. On error it returns Nothing, which as a
    ''' Boolean is False.
    ''' </summary>
    Public Function ControllaNumeroReclamoUnivoco(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal NumeroReclamo As String, ByVal KReclamo As Integer) As Boolean
        Try

            'controllo se il numero reclamo è o meno già stato assegnato!
            Dim query As String = "SELECT NUMERORECLAMO FROM dt_reclami WHERE (STATO IS NULL OR STATO='')"

            If UsaDittaNuovo Then
                query += " AND (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')"
            End If

            query += " AND NUMERORECLAMO='" & Utility.ValidateString(NumeroReclamo) & "'"

            'il controllo è inteso SEMPRE verificando se esista o meno un reclamo con numero X diverso da quello in oggetto, per verificarne l'univocità!
            If KReclamo <> 0 Then
                ' Excluding the complaint's own key lets a saved complaint keep its number on
                ' re-save without clashing with itself.
                query += " AND CHIAVE<>" & KReclamo
            End If

            Dim cmd As OdbcCommand = Nothing

            If DBDataTran Is Nothing Then
                cmd = New OdbcCommand(query, DBData)
            Else
                cmd = New OdbcCommand(query, DBData, DBDataTran)
            End If

            ' ExecuteScalar returns Nothing when no row matches, and concatenating with "" turns
            ' that into an empty string. Only the first matching row is read.
            Dim numeroesistente As String = CStr(cmd.ExecuteScalar & "")


            'if numeroesistente is nothing or empty the numero reclamo can be used!

            If (numeroesistente & "").Trim = "" Then
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection and delegates with no transaction. Garanzia is ByRef and is only
    ''' changed when a warranty result is reached; errors are logged and leave it untouched.
    ''' </summary>
    Public Sub VerificaSeInGaranzia(ByVal Krow As Integer, ByVal TipoDocRiga As String, ByRef Garanzia As GaranziaReclamo)
        Dim DBData As New OdbcConnection

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Call VerificaSeInGaranzia(DBData, Nothing, Krow, TipoDocRiga, Garanzia)

            DBData.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Uses the caller's connection without a transaction.
    ''' </summary>
    Public Sub VerificaSeInGaranzia(ByRef DBData As OdbcConnection, ByVal Krow As Integer, ByVal TipoDocRiga As String, ByRef Garanzia As GaranziaReclamo)
        Try


            Call VerificaSeInGaranzia(DBData, Nothing, Krow, TipoDocRiga, Garanzia)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Loads the document line with key Krow according to TipoDocRiga ("FATVEN" for an invoice
    ''' line, "DDTVEN" for a delivery-note line), then hands both row objects to the row-based
    ''' overload. Krow ≤ 0 does nothing. Any other type code loads neither row and still delegates
    ''' with the newly constructed objects.
    ''' </summary>
    Public Sub VerificaSeInGaranzia(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Krow As Integer, ByVal TipoDocRiga As String, ByRef Garanzia As GaranziaReclamo)
        Try
            Dim ObjRowFat As New FunzioniFattureVendita.RigaFattura
            Dim ObjRowDDT As New FunzioniDDTVendita.RigaDDT

            Dim FunzDocVen As New FunzioniFattureVendita(Login)
            Dim FunzDDT As New FunzioniDDTVendita(Login)

            Dim DatiParam As Dictionary(Of String, String) = Utility.GetParameters("GestioneReclami", "", True)

            'verifico che la riga del documento non sia già un reclamo! NON DOVRKE' MAI ESSRRE+ UN RECLAMO AGGANCIATO AD UN RECLAMO

            'a livello fatture e ddt vendita non ce ne è bisogno perchè le varie tipologie di documento NON li creo da eventuali resi e reclami!

            If Krow > 0 Then
                Select Case TipoDocRiga
                    Case "FATVEN"
                        ObjRowFat = FunzDocVen.RecuperaRigaFatturaVendita(DBData, DBDataTran, Krow, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)

                        ' A line that cannot be found is raised as an exception, which is logged
                        ' and leaves Garanzia unchanged.
                        If ObjRowFat.Chiave <= 0 Then
                            Throw New Exception("er_RecuperaRigaFatturaVendita_" & Krow)
                        End If

                    Case "DDTVEN"
                        ObjRowDDT = FunzDDT.RecuperaRigaDDTVendita(DBData, DBDataTran, Krow, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)

                        If ObjRowDDT.Chiave <= 0 Then
                            Throw New Exception("er_RecuperaRigaDDTVendita_" & Krow)
                        End If
                End Select

                ' Only one of the two objects was loaded. The overload below checks the invoice
                ' first, so it decides which document is used.
                Call VerificaSeInGaranzia(DBData, DBDataTran, ObjRowDDT, ObjRowFat, Garanzia)
            End If

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub


    ''' <summary>
    ''' Sets the warranty in order of precedence. A non-blank VALGARANZIADEF parameter wins
    ''' outright. Otherwise, when MESIGARANZIA is above 0, a reference date is chosen: the invoice
    ''' date, or for a delivery-note line the date of the invoice line linked through CHIAVERIGADDT,
    ''' or failing that the delivery-note date. Garanzia becomes GaranziaPreviaVerifica while that
    ''' date plus the months has not passed.
    ''' </summary>
    Public Sub VerificaSeInGaranzia(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal ObjRowDDT As FunzioniDDTVendita.RigaDDT, ByVal ObjRowFat As FunzioniFattureVendita.RigaFattura, ByRef Garanzia As GaranziaReclamo)
        Try

            Dim DatiParam As Dictionary(Of String, String) = Utility.GetParameters("GestioneReclami", "", True)

            'se c'è il parametro VALGARANZIADEF valorizzato lo uso come valore della garanzia
            'nel caso faccio return dunque per indicare che la garanzia è già stata definita!!
            If DatiParam.ContainsKey("VALGARANZIADEF") AndAlso (DatiParam("VALGARANZIADEF") & "").Trim <> "" Then
                ' The parameter is read as an integer and cast to the enum; a non-numeric value
                ' throws, which is logged and leaves Garanzia unchanged.
                Garanzia = CType(CInt((DatiParam("VALGARANZIADEF") & "").Trim), GaranziaReclamo)

                Exit Sub
            End If

            Dim NumMesiGaranzia As Integer = 0
            ' A zero or negative month count leaves the date check off; a non-numeric value throws
            ' and is logged.
            If DatiParam.ContainsKey("MESIGARANZIA") AndAlso (DatiParam("MESIGARANZIA") & "").Trim <> "" AndAlso Int32.Parse((DatiParam("MESIGARANZIA") & "").Trim) > 0 Then
                NumMesiGaranzia = Int32.Parse((DatiParam("MESIGARANZIA") & "").Trim)
            End If

            If NumMesiGaranzia > 0 Then
                Dim Data As String = ""

                ' If neither row has a positive key, Data stays empty and ParseExact below throws;
                ' the error is logged and Garanzia is left as it was.
                If ObjRowFat.Chiave > 0 Then
                    Data = CStr(ObjRowFat.DataFattura)
                ElseIf ObjRowDDT.Chiave > 0 Then
                    'qui da DDT perchè la riga non è abbinata ad alcuna fattura
                    Dim query As String = "SELECT DATAFATTURA FROM dt_fatven_rows WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND CHIAVERIGADDT=" & ObjRowDDT.Chiave

                    Dim cmd As New OdbcCommand(query, DBData, DBDataTran)
                    ' If several invoice lines reference the delivery-note line, only the first
                    ' returned date is used.
                    Data = CStr(cmd.ExecuteScalar & "")

                    'se data è vuoto allora lo prendo dal documento!
                    If (Data & "").Trim = "" Then
                        Data = CStr(ObjRowDDT.DataDDT)
                    End If
                End If

                ' Document dates are held as yyyyMMdd, the same format DATACREAZIONE is written in
                ' by the insert below.
                Dim dataok As Date = Date.ParseExact(Data, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo)

                ' With 12 months and a document dated on the 15th, the line stays in warranty up
                ' to and including the 15th of the same month one year later. An expired date sets
                ' nothing, so Garanzia keeps the value it came in with.
                If dataok.AddMonths(NumMesiGaranzia) >= Date.Today Then
                    Garanzia = GaranziaReclamo.GaranziaPreviaVerifica
                End If
            End If



        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Opens a connection and a transaction, delegates to the overload below, and commits only for
    ''' a positive key. The inner overload catches its own errors and returns -1, so the throw for a
    ''' key ≤ 0 is what triggers the rollback here. Returns the new key or -1.
    ''' </summary>
    Public Function InserisciReclamo(ByVal NumeroReclamo As String, ByVal DataReclamo As Integer, ByVal TipologiaReclamo As Integer, ByVal Elemento As String, ByVal CodiceProdotto As String, ByVal QtaReclamo As Decimal, ByVal SegnalazioneCliente As String, ByVal ChiaveDDT As Integer, ByVal ChiaveRigaDDT As Integer, ByVal ChiaveFatturaOri As Integer, ByVal ChiaveRigaFattOri As Integer, ByVal ChiaveLotto As Integer, ByVal NumeroLotto As String, ByVal DataLotto As Integer, ByVal Motivo As String, ByVal CategoriaDifetto As String, ByVal Casistica As String, ByVal TipoInstallazione As String, ByVal KReclamoPadre As Integer, ByVal Garanzia As GaranziaReclamo, ByVal TipoRitiro As TipoRitiroReclamo, ByVal Commento As String, ByVal NumeroReclamoCliente As String) As Integer
        Dim DBData As New OdbcConnection
        Dim DBTran As OdbcTransaction = Nothing

        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            DBTran = DBData.BeginTransaction

            Dim Chiave As Integer = InserisciReclamo(DBData, DBTran, NumeroReclamo, DataReclamo, TipologiaReclamo, Elemento, CodiceProdotto, QtaReclamo, SegnalazioneCliente, ChiaveDDT, ChiaveRigaDDT, ChiaveFatturaOri, ChiaveRigaFattOri, ChiaveLotto, NumeroLotto, DataLotto, Motivo, CategoriaDifetto, Casistica, TipoInstallazione, KReclamoPadre, Garanzia, TipoRitiro, Commento, NumeroReclamoCliente)

            If Chiave <= 0 Then
                Throw New Exception("er_InserisciReclamo")
            End If


            DBTran.Commit()
            DBData.Close()

            Return Chiave
        Catch ex As Exception
            Call Utility.LogRecord(ex, Login.Utente)
            If DBTran IsNot Nothing Then
                DBTran.Rollback()
            End If
            Return -1
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Inserts one complaint row within the caller's transaction, reads back its key, loads its
    ''' complaint type and creates the main comment thread for the users to be notified. Every
    ''' column is listed: values not known yet are written as empty strings, zeros, -1 or NULL
    ''' placeholders. Does not commit. Returns the new CHIAVE or -1.
    ''' </summary>
    Public Function InserisciReclamo(ByVal DBdata As OdbcConnection, ByVal DBdataTran As OdbcTransaction, ByVal NumeroReclamo As String, ByVal DataReclamo As Integer, ByVal TipologiaReclamo As Integer, ByVal Elemento As String, ByVal CodiceProdotto As String, ByVal QtaReclamo As Decimal, ByVal SegnalazioneCliente As String, ByVal ChiaveDDT As Integer, ByVal ChiaveRigaDDT As Integer, ByVal ChiaveFatturaOri As Integer, ByVal ChiaveRigaFattOri As Integer, ByVal ChiaveLotto As Integer, ByVal NumeroLotto As String, ByVal DataLotto As Integer, ByVal Motivo As String, ByVal CategoriaDifetto As String, ByVal Casistica As String, ByVal TipoInstallazione As String, ByVal KReclamoPadre As Integer, ByVal Garanzia As GaranziaReclamo, ByVal TipoRitiro As TipoRitiroReclamo, ByVal Commento As String, ByVal NumeroReclamoCliente As String) As Integer
        Try
            'creo il reclamo in dt_reclami!
            'qui tutte le voci che sono vuote ed inserite in seguito sono inserite come campi ma vuote!

            Dim query As String

            ' The VALUES below are built in exactly this column order, so adding a column means
            ' adding a value at the same position.
            query = "INSERT INTO dt_reclami (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,STATO,DITTA,NUMERORECLAMO,DATARECLAMO,TIPOLOGIARECLAMO,ELEMENTO,CODICEPRODOTTO,STATORECLAMO,QUANTITARECLAMO,SEGNALAZIONECLIENTE,CHIAVEDDT,CHIAVERIGADDT,KFATTORI,KRIGAFATTORI,"
            query += "CHIAVELOTTO,NUMEROLOTTO,DATALOTTO,DATACREAZIONE,USERCREAZIONE,INVIATOAS400,QTARIC,COLLIRIC,DATARIC,DESCANALISI,DATAANALISI,USERANALISI,ESITO,CODICECAUSA,DETTAGLIOCAUSA,RESPONSABILITA,ARCHIVIATO,STATOCHIUSURA,NOTACHIUSURA,DATACHIUSURA,USERCHIUSURA,CATEGORIADIFETTO,MOTIVO,QTADIFETTOSI,"
            query += "KORDINESOST,KFATTURA,GARANZIA,NUMAZCORR,DATAAZCORR,CODICERITIRO,DATARITIRO,DITTAORIGINE,CASISTICA,TIPOINSTALL,KRECLAMOPADRE,TIPOANALISI,MAGADESTCOMPONENTI,USERACCETTAZ,DATAACCETTAZ,TIPORITIRO,OREANALISI,ROTAZIONEMANUALE,COLLEGAMENTOOFFLINE,RIPROGRAMMAZIONE,ALLARME,FUNZIONAMENTO,TESTANALISI,COMMENTO,NRECLAMOCLIE,VISETICHCLIE,NOTAMAGAZZINO)"

            ' Writes INUSE 0 and USERINUSE set to the session ID, which the key lookup after the
            ' insert depends on, then the audit fields and an empty STATO.
            query += " VALUES(0,'" & Login.SessionID & "','',CURRENT_TIMESTAMP,'" & Login.Utente & "','" & Login.ApplicazioneDelTab & "','',"

            ' DITTA holds the company only when UsaDittaNuovo is set, while DITTAORIGINE further
            ' down always receives Login.Azienda.
            If UsaDittaNuovo Then
                query += "'" & Login.Azienda & "',"
            Else
                query += "'',"
            End If

            query += "'" & Utility.ValidateString(NumeroReclamo) & "',"

            query += CStr(DataReclamo) & ","
            query += CStr(TipologiaReclamo) & ","
            query += "'" & Utility.ValidateString(Elemento) & "',"
            query += "'" & Utility.ValidateString(CodiceProdotto) & "',"

            ' STATORECLAMO starts at 0, so a new complaint counts as open for the below-8 filter
            ' in RecuperaHashProdottiClientiReclamiAperti.
            query += CStr(0) & ","

            ' The quantity is rounded to 6 decimals, and a comma decimal separator is replaced so
            ' the SQL literal stays numeric: 2.1234567 becomes "2,123457" under an Italian culture
            ' and is sent as 2.123457.
            query += Math.Round(QtaReclamo, 6).ToString.Replace(",", ".") & ","
            query += "'" & Utility.ValidateString(SegnalazioneCliente & "", MatchType.MemoText) & "',"
            query += CStr(ChiaveDDT) & ","
            query += CStr(ChiaveRigaDDT) & ","
            query += CStr(ChiaveFatturaOri) & ","
            query += CStr(ChiaveRigaFattOri) & ","
            query += CStr(ChiaveLotto) & ","
            query += "'" & Utility.ValidateString(NumeroLotto) & "',"
            query += CStr(DataLotto) & ","
            ' DATACREAZIONE is today's date as a yyyyMMdd number.
            query += Date.Today.ToString("yyyyMMdd") & ","
            query += "'" & Utility.ValidateString(Login.Utente) & "',"
            query += "0,"

            ' QTARIC, COLLIRIC and DATARIC start at zero.
            query += "0,0,0,"

            ' The analysis fields (description, date, user, outcome, cause, responsibility) start
            ' blank, and ARCHIVIATO starts at 0.
            query += "'',0,'','','','','',0,"
            ' The closure state, note, date and user start blank or zero.
            query += "'','',0,'',"
            query += "'" & Utility.ValidateString(CategoriaDifetto) & "',"
            query += "'" & Utility.ValidateString(Motivo) & "',"
            ' QTADIFETTOSI, KORDINESOST and KFATTURA start at zero.
            query += "0,0,0,"
            ' CStr on the enum writes its numeric value into GARANZIA.
            query += CStr(Garanzia) & ",'',0,'',0,'" & Login.Azienda & "',"
            query += "'" & Utility.ValidateString(Casistica) & "',"
            query += "'" & Utility.ValidateString(TipoInstallazione) & "',"
            query += CStr(KReclamoPadre) & ","
            ' TIPOANALISI starts at -1, and DATAACCETTAZ is the one column written as SQL NULL.
            query += CStr(-1) & ",'','',NULL,"
            query += CStr(TipoRitiro) & ",0,"
            query += "'','','','','','',"

            query += "'" & Utility.ValidateSQL(Commento) & "',"
            query += "'" & Utility.ValidateSQL(NumeroReclamoCliente) & "',"
            query += "0,''"

            query += ")"

            Dim cmd As New OdbcCommand(query, DBdata, DBdataTran)
            ' Any row count other than exactly one aborts the insert.
            If cmd.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_InserisciReclamo")
            End If

            Dim KReg As Integer = 0

            ' The new key is the highest CHIAVE among the rows carrying this session ID. This
            ' query runs inside the same transaction so that the uncommitted row is visible to it.
            query = "Select MAX(CHIAVE) FROM dt_reclami WHERE USERINUSE='" & Login.SessionID & "'"

            cmd = New OdbcCommand(query, DBdata, DBdataTran)

            Dim res As String = CStr(cmd.ExecuteScalar & "")
            If res <> "" Then
                KReg = Int32.Parse(res)
            End If

            'verifico se ci sono utenti a cui notificare la creazione del reclamo ed insert delle informazioni in dt_reclami_comment!

            Dim ObjTipoReclamo As TipologiaReclamo = RecuperaTipologiaReclamo(DBdata, DBdataTran, TipologiaReclamo, False)

            ' An unknown complaint type fails the whole insert, and the outer overload then rolls
            ' back the row.
            If ObjTipoReclamo.Chiave <= 0 Then
                Throw New Exception("er_RecuperaTIpoReclamo_" & TipologiaReclamo)
            End If

            ' Merges the five comma-separated notification lists (sales, quality, warehouse,
            ' administration, closing). Union drops duplicates, so "a,b" and "b,c" yield a, b, c.
            ' The result goes through WhereNotEmpty before it is joined back with commas.
            Dim elencoutentinotifiche As String = String.Join(",", (ObjTipoReclamo.UserNotificaComm.Split(",").Union(ObjTipoReclamo.UserNotificaQual.Split(",")).Union(ObjTipoReclamo.UserNotificaMaga.Split(",")).Union(ObjTipoReclamo.UserNotificaAmmi.Split(",")).Union(ObjTipoReclamo.UserNotificaClose.Split(","))).WhereNotEmpty)

            'creo la conversazione principale del reclamo con gli utenti da notificare!
            If InserisciTestataCommenti(DBdata, DBdataTran, KReg, "Conversazione principale", elencoutentinotifiche, TipologiaConversazione.Principale, True) <= 0 Then
                ' If the main conversation cannot be created, the whole insert fails and the
                ' complaint row is rolled back by the transaction owner.
                Throw New Exception("er_InserisciTestataCommenti_" & KReg)
            End If

            Return KReg
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function


#Region "ARCHIVIAZIONE DOCUMENTALE DOC FORNITO DA MAIL"
    ''' <summary>
    ''' Registers a PDF document for complaint KReclamo in the document archive through
    ''' FunzioniDocumentale.SalvaFile_insert. The description is in Italian or English depending on
    ''' Login.Lingua, and DataReclamo is reformatted from yyyyMMdd to dd/MM/yyyy for it. Returns
    ''' False if the save returns a key ≤ 0 or anything throws.
    ''' </summary>
    Private Function InserisciReclamo_ArchiviaDoc(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal KReclamo As Integer, ByVal tipoDoc As String, ByVal NumeroReclamo As String, ByVal DataReclamo As Integer, ByVal tipoRiferimento As String, ByVal codeRiferimento As String, ByVal EleIntestatario As String) As Boolean
        Try
            Dim Versione As Integer = -1
            Dim Estensione As String = "pdf"

            Dim DescrizioneDoc As String = ""

            If Login.Lingua.ToUpper = "IT" Then
                DescrizioneDoc += "Reclamo n. " & NumeroReclamo & " del " & Date.ParseExact(CStr(DataReclamo), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy")
            Else
                DescrizioneDoc += "Complaint n." & NumeroReclamo & " del " & Date.ParseExact(CStr(DataReclamo), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy")
            End If

            Dim FunzDoc As New FunzioniDocumentale(Login)

            Dim ChiaveFileSalvato As Integer = FunzDoc.SalvaFile_insert(DBdata, DBdataTran, "", KReclamo, DescrizioneDoc, tipoDoc, NumeroReclamo, tipoRiferimento, codeRiferimento, Login.Utente, Versione, Estensione, DataReclamo, FunzioniDocumentale.TipoPercorso.PWArchivio, 0, EleIntestatario, Date.Now, 0)

            If ChiaveFileSalvato <= 0 Then
                Throw New Exception("er_SalvaFile_insert")
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Opens a connection and a transaction, delegates the update, and commits only when it
    ''' succeeds. Errors are logged under "PWNET" rather than the current user.
    ''' </summary>
    Public Function AttribuisciKregTestata(ByVal Kreg As Integer, ByVal KRegTestata As Integer) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            DBdataTran = DBdata.BeginTransaction


            If AttribuisciKregTestata(DBdata, DBdataTran, Kreg, KRegTestata) = False Then
                Throw New Exception("er_AttribuisciKregTestata_" & Kreg)
            End If

            DBdataTran.Commit()
            DBdata.Close()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If

            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Sets KRECLAMOPADRE on complaint Chiave to KRegTestata and refreshes the PWUTENTE, PWDATA and
    ''' PWPROGRAMMA audit fields. If no row matches (missing key, or another company when the DITTA
    ''' filter applies), it returns False.
    ''' </summary>
    Public Function AttribuisciKregTestata(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer, ByVal KRegTestata As Integer) As Boolean
        Try

            'aggiorno i campi relativi al controllo di concorrenza ed eventualmente
            'La ditta

            Dim Stringadiupdate As String = "UPDATE dt_reclami"

            Stringadiupdate += " SET PWUTENTE='" & Login.Utente & "',"
            Stringadiupdate += " PWDATA=CURRENT_TIMESTAMP,"
            Stringadiupdate += " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"

            Stringadiupdate += " KRECLAMOPADRE=" & KRegTestata

            Stringadiupdate += " WHERE CHIAVE=" & Chiave

            If UsaDittaNuovo Then
                Stringadiupdate += " AND (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')"
            End If

            Dim cmd As New OdbcCommand(Stringadiupdate, DBdata, DBdataTran)
            If cmd.ExecuteNonQuery <= 0 Then
                Throw New Exception("er_AttribuisciKregTestata")
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Opens two connections to the same company database: DBData is used without a transaction,
    ''' and DBDataScritt carries the transaction. Both are passed to the overload that does the
    ''' work. The transaction is committed only for a positive key; otherwise it is rolled back and
    ''' -1 is returned. Both connections are closed in Finally.
    ''' </summary>
    Public Function CreaReclamoDaRigaOrdine(ByVal NumeroReclamo As String, ByVal DataReclamo As Integer, ByVal TipologiaReclamo As Integer, ByVal CategoriaDifetto As String, ByVal QtaReclamo As Decimal, ByVal KrigaDDT As Integer, ByVal MotivoReclamo As String, ByVal Casistica As String, ByVal TipoInstallazione As String, ByVal KReclamoPadre As Integer, ByVal TipoRitiro As TipoRitiroReclamo, ByVal Intestatario As String) As Integer
        Dim DBData As New OdbcConnection
        Dim DBDataScritt As New OdbcConnection
        Dim DBTran As OdbcTransaction = Nothing

        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            DBDataScritt.ConnectionString = Login.DBAziendaString
            DBDataScritt.Open()

            ' Only the writing connection is enlisted in the transaction, so only work done
            ' through DBDataScritt is covered by the rollback.
            DBTran = DBDataScritt.BeginTransaction

            Dim KReg As Integer = CreaReclamoDaRigaOrdine(DBData, DBDataScritt, DBTran, NumeroReclamo, DataReclamo, TipologiaReclamo, CategoriaDifetto, QtaReclamo, KrigaDDT, MotivoReclamo, Casistica, TipoInstallazione, KReclamoPadre, TipoRitiro, Intestatario)

            If KReg <= 0 Then
                Throw New Exception("er_CreaReclamoDaRigaOrdine_KrigaDDT_" & KrigaDDT)
            End If

            DBTran.Commit()

            DBDataScritt.Close()
            DBData.Close()

            Return KReg
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBTran IsNot Nothing Then
                DBTran.Rollback()
            End If

            Return -1
        Finally
            If DBDataScritt.State <> ConnectionState.Closed Then
                DBDataScritt.Close()
            End If

            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function


End Class
