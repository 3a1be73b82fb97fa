' Creates DDT headers in dt_ddttra_head and manages the session record lock that decides whether a
' header opens for editing or read-only. CreaTestataDDTTrasporto checks the sale reason, draws a
' number when none is given, inserts the row through InserisciTestataDDTTrasporto and copies
' element and reason notes onto it, all inside the caller's connection and transaction. Each
' public method without a connection opens one from Login.DBAziendaString, runs the matching
' transactional overload, and commits or rolls back. Locks are identified by the session in
' USERINUSE and the program name GestioneDDTTrasporto: BloccaRecordDDT writes them,
' SbloccaRecordDDT filters on them and ImpostaModalitaDDT reads them to choose the mode.
Imports System.Data.Odbc
Imports TelnoVan
Imports TelnoVan.TelnoVan
Imports PWKernel.FunzioniAnagrafiche

Partial Public Class FunzioniDDTTrasporto

#Region " Gestione testata "

    ''' <summary>
    ''' Returns the CHIAVE of the new header, or -1 after logging any failure. It neither commits
    ''' nor rolls back, so on -1 the caller must roll back DBdataTran to discard a header inserted
    ''' before a later step failed. NumeroDDT is ByRef, so a number drawn here is passed back to the
    ''' caller.
    ''' </summary>
    Public Function CreaTestataDDTTrasporto(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef DBDataRead As OdbcConnection, ByRef NumeroDDT As String, ByVal DataDDT As Integer, _
                                            ByVal TipoElemento As String, ByVal CodiceElemento As String, ByVal MagazzinoOrigine As String, ByVal MagazzinoDestinazione As String, _
                                            ByVal Causale As String, ByVal IndirizzoAlternativo As String, ByVal DataOraSpedizione As Date, ByVal ModalitaConsegna As String, _
                                            ByVal ModalitaSpedizione As String, ByVal Vettore As String, ByVal Vettore2 As String, _
                                            ByVal PesoNetto As Decimal, ByVal PesoLordo As Decimal, ByVal NumeroColli As Integer, _
                                            ByVal AspettoEsterioreBeni1 As String, ByVal AspettoEsterioreBeni2 As String, _
                                            ByVal UMPeso As String, ByVal NumeroPallet As Integer, ByVal PesoPallet As Decimal, ByVal ContattoRifFatturazione As Integer, ByVal ContattoRifSpedizione As Integer, ByVal TotaleVolume As Decimal _
                    ) As Integer

        Dim iRis As Integer
        Dim Funzioni As FunzioniPegasoWeb
        Dim FunzioniAnag As FunzioniAnagrafiche
        Dim CausaleVendita As CausaleVendita
        Dim kTestataDDT As Integer
        Dim FunzioniDocumentale As FunzioniDocumentale
        Dim TipoDoc As String
        Dim TipoRiferimento As String
        Dim FunzioneElementi As FunzioniElementi
        Dim Sottofiltro As System.Collections.Specialized.StringCollection
        Dim Note As ArrayList
        Dim listaChiaviArray As ArrayList
        Dim cNumDDT As String

        Try

            Funzioni = New FunzioniPegasoWeb(Login)

            FunzioniAnag = New FunzioniAnagrafiche(Login)

            ' An unknown reason comes back with an empty Codice, which aborts before any number is
            ' drawn or row written.
            CausaleVendita = FunzioniAnag.RecuperaCausaleVendita(DBDataRead, Causale)
            If CausaleVendita.Codice = "" Then Throw New Exception("er_RecuperaCausaleVendita_" & Causale)

            ' Only an empty NumeroDDT triggers numbering. A number supplied by the caller is
            ' inserted as given, without the ControllaNumeroDDTTrasporto check.
            If NumeroDDT = "" Then
                listaChiaviArray = Nothing
                ' Numbering is keyed on the "DDTTRA" document kind plus the reason's type, code
                ' and the DDT date. It runs inside the same transaction, so the drawn number
                ' belongs to the same unit of work as the header.
                NumeroDDT = Funzioni.calcolaNumDoc(DBdata, DBdataTran, "DDTTRA", FunzioniAnagrafiche.TipoCausale.Vendita, CausaleVendita.TipoCausale, CausaleVendita.Codice, DataDDT, "", 0, "", "", listaChiaviArray, True, False)
                If NumeroDDT = "" Then Throw New Exception("er_CalcolaNumDoc")

                ' A non-empty result describes a problem with the drawn number and is appended to
                ' the error code.
                cNumDDT = Me.ControllaNumeroDDTTrasporto(DBdata, DBdataTran, NumeroDDT, DataDDT, CausaleVendita, 0, True)
                If cNumDDT <> "" Then Throw New Exception("er_ControllaNumeroDDTTrasporto_" & cNumDDT)
            End If

            ' PesoDerivato is always written as 0 at creation.
            kTestataDDT = InserisciTestataDDTTrasporto(DBdata, DBdataTran, NumeroDDT, DataDDT, _
                                                       TipoElemento, CodiceElemento, MagazzinoOrigine, MagazzinoDestinazione, _
                                                       Causale, IndirizzoAlternativo, DataOraSpedizione, ModalitaConsegna, ModalitaSpedizione, Vettore, Vettore2, 0, PesoNetto, PesoLordo, NumeroColli, AspettoEsterioreBeni1, AspettoEsterioreBeni2, _
                                                       UMPeso, NumeroPallet, PesoPallet, ContattoRifFatturazione, ContattoRifSpedizione, TotaleVolume)
            If kTestataDDT <= 0 Then Throw New Exception("er_InserisciTestataDDTTrasporto")

            FunzioniDocumentale = New FunzioniDocumentale(Login)
            ' The document type must resolve from the reason, or the creation aborts with the
            ' reason code in the message.
            TipoDoc = FunzioniDocumentale.RecuperaTipoDoc_DaCausale(DBDataRead, "DDTTRA", TipoCausale.Vendita, CausaleVendita.TipoCausale, CausaleVendita.Codice)
            If TipoDoc Is Nothing OrElse TipoDoc = "" Then Throw New Exception("Er_RecuperaTipoDoc_DaCausale_DDTTRA_" & Causale)
            TipoRiferimento = "DDTTRASPORTO"

            'archiviazione note di elemento o di causale
            FunzioneElementi = New FunzioniElementi(Login)
            ' Only element notes whose ARGOMENTONOTA is empty or 'PO' are fetched.
            Sottofiltro = New System.Collections.Specialized.StringCollection
            Sottofiltro.Add("ARGOMENTONOTA IN ('','PO')")
            Note = FunzioneElementi.RecuperaNote(DBDataRead, CodiceElemento, FunzioniCommenti.NoteDaRecuperare.Tutte, FunzioniCommenti.ModalitaRestituzioneNota.TextBox, Sottofiltro)
            If Note.Count > 0 Then
                For Each Nota As FunzioniCommenti.Nota In Note
                    ' Each note defaults to RiportataDaElemento; a note whose TIPONOTA is
                    ' Commerciale keeps that type.
                    Dim TipoNota As FunzioniCommenti.TipoNota = FunzioniCommenti.TipoNota.RiportataDaElemento
                    If Nota.CampiCodice.Item("TIPONOTA") = FunzioniCommenti.TipoNota.Commerciale Then TipoNota = FunzioniCommenti.TipoNota.Commerciale
                    ' Notes already tagged RiportataDaCausale are skipped here; the reason's own
                    ' note is handled separately below.
                    If Nota.CampiCodice.Item("TIPONOTA") = FunzioniCommenti.TipoNota.RiportataDaCausale Then
                        'escludi le note riportate da causale vendita.
                    ElseIf TipoNota = FunzioniCommenti.TipoNota.Commerciale OrElse (Nota.CampiCodice.Item("TIPIDOCUMENTO") & "").Trim <> "" AndAlso Not Nota.CampiCodice.Item("TIPIDOCUMENTO").ToString.IndexOf(TipoRiferimento) = -1 Then
                        ' Because AndAlso binds before OrElse, commercial notes are always copied.
                        ' Other notes are copied only when TIPIDOCUMENTO is non-blank and contains
                        ' DDTTRASPORTO: for example, "DDTVENDITA;DDTTRASPORTO" copies the note and
                        ' an empty value does not. Each copy goes to the FONDO position, and a
                        ' failed insert aborts the whole creation.
                        If Not InserisciNotaTestataDDTTrasporto(DBdata, DBdataTran, kTestataDDT, Nota.Testo, "FONDO", True, Nota.CampiCodice.Item("ARGOMENTONOTA"), Nota.CampiCodice.Item("DATASCADENZA"), TipoNota, False) Then Throw New Exception("er_InserisciNotaTestataDDTTrasporto")
                    End If
                Next
            End If

            ' The reason's note is copied only when the reason has a code and a note, and its
            ' RiportaNotaSuTipiDoc list contains DDTTRASPORTO. It is stored as RiportataDaCausale
            ' with no topic and a zero expiry.
            If (CausaleVendita.Codice & "").Trim <> "" AndAlso (CausaleVendita.Nota & "").Trim <> "" Then
                If (CausaleVendita.RiportaNotaSuTipiDoc & "").Trim <> "" AndAlso Not CausaleVendita.RiportaNotaSuTipiDoc.IndexOf(TipoRiferimento) = -1 Then
                    If Not InserisciNotaTestataDDTTrasporto(DBdata, DBdataTran, kTestataDDT, CausaleVendita.Nota, "FONDO", True, "", 0, FunzioniCommenti.TipoNota.RiportataDaCausale, False) Then Throw New Exception("er_InserisciNotaTestataDDTTrasporto")
                End If
            End If

            iRis = kTestataDDT
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            iRis = -1
        End Try
        Return iRis
    End Function

    ''' <summary>
    ''' Builds one INSERT by string concatenation and then reads back the key. Returns the new
    ''' CHIAVE, 1 when the read-back yields no value, or -1 on any failure.
    ''' </summary>
    Private Function InserisciTestataDDTTrasporto(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal NumeroDDT As String, ByVal DataDDT As Integer, _
                                                  ByVal TipoElemento As String, ByVal CodiceElemento As String, ByVal MagazzinoOrigine As String, ByVal MagazzinoDestinazione As String, _
                                                  ByVal Causale As String, ByVal IndirizzoAlternativo As String, ByVal DataOraSpedizione As Date, ByVal ModalitaConsegna As String, _
                                                  ByVal ModalitaSpedizione As String, ByVal Vettore As String, ByVal Vettore2 As String, ByVal PesoDerivato As Decimal, ByVal PesoNetto As Double, ByVal PesoLordo As Double, _
                                                  ByVal NumeroColli As Integer, ByVal AspettoEsterioreBeni1 As String, ByVal AspettoEsterioreBeni2 As String, _
                                                  ByVal UMPeso As String, ByVal NumeroPallet As Integer, ByVal PesoPallet As Decimal, ByVal ContattoRifFatturazione As Integer, ByVal ContattoRifSpedizione As Integer, ByVal TotaleVolume As Decimal _
                    ) As Integer

        Dim iRis As Integer
        Dim Serio As String
        Dim Cmd As OdbcCommand
        Dim Insert As String
        Dim Stringa As String

        Try

            Insert = "INSERT INTO dt_ddttra_head (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,"
            Insert += "CHIAVE,NUMERODDT,DATADDT,TIPOELEMENTO,CODICEELEMENTO,MAGAZZINOORIGINE,MAGAZZINODESTINAZIONE,CAUSALE,"
            Insert += "INDIRIZZOALTERNATIVO,DATAORASPEDIZIONE,MODALITACONSEGNA,MODALITASPEDIZIONE,VETTORE,VETTORE2,"
            Insert += "PESODERIVATO,PESONETTO,PESOLORDO,NUMEROCOLLI,ASPETTOESTERIOREBENI1,ASPETTOESTERIOREBENI2,STAMPATO,INVIATO,"
            Insert += "CHIAVIORDINICONTOLAVOROCOLLEGATI,RIFERIMENTICOMMESSE,STATODDT,UMPESO,PRESENZARIGHELIBERETEMP,NUMEROPALLET,PESOPALLET,CONTATTORIFFATTURAZIONE,CONTATTORIFSPEDIZIONE,TOTALEVOLUME,USERCREAZIONE,DATACREAZIONE,INVIATALISTAASSOCIATA,INVIATOFLUSSO)"
            ' The row is stamped with the current session in USERINUSE, and the key lookup after
            ' the insert depends on it. Login.Azienda goes into DITTA, and STATO starts empty.
            Insert = Insert & " VALUES(0,'" & Login.SessionID & "','',"
            Insert = Insert & "CURRENT_TIMESTAMP,'" & Login.Utente & "','" & Login.ApplicazioneDelTab & "',"
            Insert = Insert & "'" & Utility.ValidateString(Login.Azienda, MatchType.AllInText) & "','',"
            ' CHIAVE is computed inside the statement as one more than the current maximum, or 1
            ' on an empty table. For example, a highest key of 41 gives 42. The alias NEWK lets
            ' the subquery read the table being inserted into.
            Insert = Insert & "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_ddttra_head AS NEWK),"
            Insert = Insert & "'" & Utility.ValidateString(NumeroDDT, MatchType.AllInText) & "',"
            Insert = Insert & DataDDT & ","
            Insert = Insert & "'" & Utility.ValidateString(TipoElemento, MatchType.AllInText) & "',"
            Insert = Insert & "'" & Utility.ValidateString(CodiceElemento, MatchType.AllInText) & "',"
            Insert = Insert & "'" & Utility.ValidateString(MagazzinoOrigine, MatchType.AllInText) & "',"
            Insert = Insert & "'" & Utility.ValidateString(MagazzinoDestinazione, MatchType.AllInText) & "',"
            Insert = Insert & "'" & Utility.ValidateString(Causale, MatchType.AllInText) & "',"
            Insert = Insert & "'" & Utility.ValidateString(IndirizzoAlternativo, MatchType.AllInText) & "',"
            ' CDate(Nothing) is the default Date value, so an unset shipping time is stored as
            ' NULL. Any other value is written as an invariant-culture 'yyyy-MM-dd HH:mm:ss'
            ' literal.
            If DataOraSpedizione = CDate(Nothing) Then
                Insert = Insert & "NULL,"
            Else
                Insert = Insert & "'" & DataOraSpedizione.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "',"
            End If
            Insert = Insert & "'" & Utility.ValidateString(ModalitaConsegna, MatchType.AllInText) & "',"
            Insert = Insert & "'" & Utility.ValidateString(ModalitaSpedizione, MatchType.AllInText) & "',"
            Insert = Insert & "'" & Utility.ValidateString(Vettore, MatchType.AllInText) & "',"
            Insert = Insert & "'" & Utility.ValidateString(Vettore2, MatchType.AllInText) & "',"
            ' Decimals are rounded to six places and formatted with the current culture, so a
            ' comma separator is swapped for a dot. For example, 12,5 under an Italian culture
            ' becomes 12.5.
            Insert = Insert & Math.Round(PesoDerivato, 6).ToString.Replace(",", ".") & ","
            Insert = Insert & Math.Round(PesoNetto, 6).ToString.Replace(",", ".") & ","
            Insert = Insert & Math.Round(PesoLordo, 6).ToString.Replace(",", ".") & ","
            Insert = Insert & NumeroColli & ","
            Insert = Insert & "'" & Utility.ValidateString(AspettoEsterioreBeni1, MatchType.AllInText) & "',"
            Insert = Insert & "'" & Utility.ValidateString(AspettoEsterioreBeni2, MatchType.AllInText) & "',"
            ' Fixed initial state, in column order: STAMPATO 'false', INVIATO 'N', empty
            ' CHIAVIORDINICONTOLAVOROCOLLEGATI and RIFERIMENTICOMMESSE, STATODDT 'A', then UMPESO,
            ' then PRESENZARIGHELIBERETEMP 'false'.
            Insert = Insert & "'" & "false" & "',"
            Insert = Insert & "'" & "N" & "',"
            Insert = Insert & "'" & "" & "',"
            Insert = Insert & "'" & "" & "',"
            Insert = Insert & "'" & "A" & "','" & Utility.ValidateString(UMPeso, MatchType.AllInText) & "',"
            Insert = Insert & "'" & "false" & "',"
            Insert = Insert & NumeroPallet & ","
            Insert = Insert & Math.Round(PesoPallet, 6).ToString.Replace(",", ".") & ","
            Insert = Insert & ContattoRifFatturazione & ","
            Insert = Insert & ContattoRifSpedizione & ","
            Insert = Insert & Math.Round(TotaleVolume, 6).ToString.Replace(",", ".") & ","
            Insert = Insert & "'" & Login.Utente & "',"
            ' DATACREAZIONE uses the application server clock, while PWDATA above uses the
            ' database CURRENT_TIMESTAMP.
            Insert = Insert & "'" & Date.Now.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "',"
            ' INVIATALISTAASSOCIATA and INVIATOFLUSSO both start at 0.
            Insert = Insert & "0,"
            Insert = Insert & "0)"
            Cmd = New OdbcCommand(Insert, DBdata, DBdataTran)
            ' Exactly one affected row is required; any other count is treated as failure.
            If Cmd.ExecuteNonQuery <> 1 Then Throw New Exception("er_InserisciTestataDDTTrasporto")

            ' 1 remains the result only if the read-back below returns nothing.
            iRis = 1

            ' The new key is read back as the highest CHIAVE stamped with this session. It uses
            ' the same transaction, so the uncommitted row is visible. A scalar of "42" parses to
            ' 42.
            Stringa = "SELECT MAX(CHIAVE) FROM dt_ddttra_head WHERE USERINUSE = '" & Login.SessionID & "'"
            Cmd = New OdbcCommand(Stringa, DBdata, DBdataTran)
            Serio = Cmd.ExecuteScalar & ""
            If Serio <> "" Then iRis = Integer.Parse(Serio)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            iRis = -1
        End Try
        Return iRis
    End Function

    ''' <summary>
    ''' Registers an archived PDF for a header, with a description built from the number and date.
    ''' dataDoc must be an eight-character yyyyMMdd string: it is parsed for the description and
    ''' also passed as an integer. Any other form throws, is logged and gives False.
    ''' </summary>
    Private Function CreaTestataDDTTrasporto_ArchiviaDoc(ByRef DBData As Odbc.OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal kTestata As Integer, ByVal tipoDoc As String, ByVal numeroDoc As String, ByVal dataDoc As String, ByVal tipoRiferimento As String, ByVal codeRiferimento As String, ByVal EleIntestatario As String) As Boolean
        Dim funzionidocumentale As FunzioniDocumentale
        Dim iRis As Boolean
        Dim cDesc As String
        Dim iGrado As Integer
        Dim cTipoFile As String


        Try
            iGrado = -1
            cTipoFile = "pdf"
            cDesc = ""

            ' A login language of IT, or a blank one, gives the Italian description; any other
            ' gives the English one. Both show the date as dd/MM/yyyy.
            If (Login.Lingua & "").ToUpper = "IT" OrElse (Login.Lingua & "").Trim = "" Then
                cDesc = cDesc & "DDT " & numeroDoc & " del " & DateTime.ParseExact(dataDoc, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy")
            Else
                cDesc = cDesc & "Delivery note " & numeroDoc & " date " & DateTime.ParseExact(dataDoc, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy")
            End If

            funzionidocumentale = New FunzioniDocumentale(Login)
            ' The record is filed under the PWArchivio path type with grade -1 and file type pdf.
            ' A result of zero or less counts as failure.
            Dim esito As Integer = funzionidocumentale.SalvaFile_insert(DBData, DBdataTran, "", kTestata, cDesc, tipoDoc, numeroDoc, tipoRiferimento, codeRiferimento, Login.Utente, iGrado, cTipoFile, CInt(dataDoc), FunzioniDocumentale.TipoPercorso.PWArchivio, 0, EleIntestatario, Date.Now, 0)
            If esito <= 0 Then
                Throw New Exception("er_SalvaFile_insert")
            Else
                iRis = True
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            iRis = False
        End Try
        Return iRis
    End Function

    ''' <summary>
    ''' Opens its own connection and transaction, so the lock is committed independently of any
    ''' other work. On failure it rolls back, logs and returns False.
    ''' </summary>
    Public Function BloccaRecordDDT(ByVal ChiaveDDT As Integer) As Boolean

        Dim iRis As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            If Not Me.BloccaRecordDDT(DBdata, DBdataTran, ChiaveDDT) Then Throw New Exception("er_BloccaRecordDDTInTransito")

            DBdataTran.Commit()
            DBdata.Close()

            iRis = True
        Catch ex As Exception
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            iRis = False
        Finally
            ' Closes the connection on every path, including when Commit or Rollback throws.
            If DBdata.State <> Data.ConnectionState.Closed Then DBdata.Close()
        End Try

        Return iRis
    End Function

    ''' <summary>
    ''' Locks the header identified by CHIAVE under program GestioneDDTTrasporto. When the row
    ''' already carries a lock, whoever holds it, nothing is written and True is returned. True
    ''' therefore does not show which session holds the lock; ImpostaModalitaDDT checks the holder
    ''' itself.
    ''' </summary>
    Public Function BloccaRecordDDT(ByRef DBData As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveDDT As Integer) As Boolean
        Dim iRis As Boolean

        Try
            Dim keys As New System.Collections.Specialized.StringCollection()
            keys.Add("CHIAVE=" & ChiaveDDT)
            If Not Utility.IsDBRecordLock(DBData, DBdataTran, keys, "dt_ddttra_head", True).isLock Then
                If Not Utility.DBRecordLock(DBData, DBdataTran, "dt_ddttra_head", keys, True, "SessionID", "GestioneDDTTrasporto", True) Then Throw New Exception("er_BloccaRecord")
            End If

            iRis = True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            iRis = False
        End Try
        Return iRis
    End Function

    ''' <summary>
    ''' SessionID defaults to the literal "SessionID", which the overload reads as meaning the
    ''' current session.
    ''' </summary>
    Public Function SbloccaRecordDDT(ByVal SbloccaInteroLogin As Boolean, Optional ByVal SessionID As String = "SessionID") As Boolean

        Dim iRis As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            If Not Me.SbloccaRecordDDT(DBdata, DBdataTran, SbloccaInteroLogin, SessionID) Then Throw New Exception("er_SbloccaRecordDDTInTransito")

            DBdataTran.Commit()
            DBdata.Close()

            iRis = True
        Catch ex As Exception
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            iRis = False
        Finally
            If DBdata.State <> Data.ConnectionState.Closed Then DBdata.Close()
        End Try

        Return iRis
    End Function

    ''' <summary>
    ''' Releases GestioneDDTTrasporto locks by session rather than by key. With SbloccaInteroLogin,
    ''' every USERINUSE that starts with Login.IDLogin is matched. Otherwise only the current
    ''' session, or the SessionID passed, is matched.
    ''' </summary>
    Public Function SbloccaRecordDDT(ByRef DBData As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal SbloccaInteroLogin As Boolean, Optional ByVal SessionID As String = "SessionID") As Boolean
        Dim iRis As Boolean

        Try

            Dim Keys As New System.Collections.Specialized.StringCollection

            If SbloccaInteroLogin Then
                Keys.Add("USERINUSE LIKE'" & Login.IDLogin & "%'")
            Else
                If SessionID = "SessionID" Then
                    Keys.Add("USERINUSE='" & Login.SessionID & "'")
                Else
                    Keys.Add("USERINUSE='" & SessionID & "'")
                End If
            End If
            ' The program filter leaves locks taken by other programs on the same table untouched.
            Keys.Add("PRGINUSE='GestioneDDTTrasporto'")

            ' Same call as in BloccaRecordDDT, but with the lock flag False and with conditions
            ' instead of a key.
            If Not Utility.DBRecordLock(DBData, DBdataTran, "dt_ddttra_head", Keys, False, "SessionID", "GestioneDDTTrasporto", True) Then Throw New Exception("er_DBRecordLock")

            iRis = True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            iRis = False
        End Try

        Return iRis
    End Function

    ''' <summary>
    ''' Wraps the transactional overload in its own connection. The transaction is committed
    ''' whatever mode comes back, so a lock taken or released there persists. On a connection or
    ''' commit failure, the enum's zero value is returned.
    ''' </summary>
    Public Function ImpostaModalitaDDT(ByVal ChiaveDDT As Integer, ByRef RecordLock As TelnoVan.TelnoVan.RecordLock, Optional ByVal ModalitaDaImpostare As String = "") As ModalitaScheda

        Dim iRis As ModalitaScheda
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            iRis = ImpostaModalitaDDT(DBdata, DBdataTran, ChiaveDDT, RecordLock, ModalitaDaImpostare)

            DBdataTran.Commit()
            DBdata.Close()

        Catch ex As Exception
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            iRis = Nothing
        Finally
            If DBdata.State <> Data.ConnectionState.Closed Then DBdata.Close()
        End Try

        Return iRis
    End Function

    ''' <summary>
    ''' Chooses Modifica or Visualizza and takes or releases the lock to match. RecordLock goes back
    ''' to the caller holding the state read before any change. ModalitaDaImpostare is compared
    ''' case-insensitively, and any value other than visualizza or modifica keeps the current
    ''' situation.
    ''' </summary>
    Public Function ImpostaModalitaDDT(ByRef DBData As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveDDT As Integer, ByRef RecordLock As TelnoVan.TelnoVan.RecordLock, Optional ByVal ModalitaDaImpostare As String = "") As ModalitaScheda
        Dim iRis As ModalitaScheda

        Try
            iRis = Nothing

            Dim Chiavi As New System.Collections.Specialized.StringCollection
            Chiavi.Add("CHIAVE=" & ChiaveDDT)

            RecordLock = Utility.IsDBRecordLock(DBData, DBdataTran, Chiavi, "dt_ddttra_head", True)

            If RecordLock.isLock Then
                ' The lock is held by this session. Asking for visualizza releases it, and since
                ' the release works by session it drops every GestioneDDTTrasporto lock of this
                ' session, not only this key. If the release fails, the mode stays Modifica.
                If RecordLock.UserCode = Login.SessionID Then
                    If ModalitaDaImpostare.ToLower = "visualizza" Then
                        If Me.SbloccaRecordDDT(DBData, DBdataTran, False) Then
                            iRis = ModalitaScheda.Visualizza
                        Else
                            iRis = ModalitaScheda.Modifica
                        End If
                    Else
                        iRis = ModalitaScheda.Modifica
                    End If
                Else
                    ' A lock held by another session forces read-only, whatever mode was
                    ' requested.
                    iRis = ModalitaScheda.Visualizza
                End If
            Else
                ' The record is free. Only an explicit modifica request takes the lock, falling
                ' back to Visualizza if locking fails.
                If ModalitaDaImpostare.ToLower = "modifica" Then
                    If BloccaRecordDDT(DBData, DBdataTran, ChiaveDDT) Then
                        iRis = ModalitaScheda.Modifica
                    Else
                        iRis = ModalitaScheda.Visualizza
                    End If
                Else
                    iRis = ModalitaScheda.Visualizza
                End If
            End If

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' On error the enum's zero value is returned, and RecordLock keeps whatever was
            ' assigned before the failure.
            iRis = Nothing
        End Try
        Return iRis
    End Function

    ''' <summary>
    ''' Runs the header update in its own connection and transaction through the overload that takes
    ''' them. It commits only when that overload returns True; otherwise it rolls back, logs and
    ''' returns False.
    ''' </summary>
    Public Function ModificaTestataDDTTrasporto(ByVal ChiaveDDT As Integer, ByVal NumeroDDT As String, ByVal DataDDT As Integer, _
                                                ByVal Causale As String, ByVal IndirizzoAlternativo As String, _
                                                ByVal ModalitaConsegna As String, ByVal ModalitaSpedizione As String, ByVal Vettore As String, ByVal Vettore2 As String, _
                                                ByVal PesoNetto As Double, ByVal PesoLordo As Double, ByVal NumeroColli As Integer, _
                                                ByVal AspettoEsterioreBeni As String, ByVal AspettoEsterioreBeni2 As String, ByVal DataOraSpedizione As Date, ByVal UMPeso As String, ByVal NumeroPallet As Integer, ByVal PesoPallet As Decimal, ByVal ContattoRifFatturazione As Integer, ByVal ContattoRifSpedizione As Integer, ByVal UtilizzoContatoreDDTVendita As Boolean, ByVal TotaleVolume As Decimal) As Boolean

        Dim iRis As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            If Not Me.ModificaTestataDDTTrasporto(DBdata, DBdataTran, ChiaveDDT, NumeroDDT, DataDDT, Causale, IndirizzoAlternativo, ModalitaConsegna, ModalitaSpedizione, Vettore, Vettore2, PesoNetto, PesoLordo, NumeroColli, AspettoEsterioreBeni, AspettoEsterioreBeni2, DataOraSpedizione, UMPeso, NumeroPallet, PesoPallet, ContattoRifFatturazione, ContattoRifSpedizione, UtilizzoContatoreDDTVendita, TotaleVolume) Then Throw New Exception("er_ModificaTestataDDTTrasporto")

            DBdataTran.Commit()
            DBdata.Close()

            iRis = True
        Catch ex As Exception
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            iRis = False
        Finally
            If DBdata.State <> Data.ConnectionState.Closed Then DBdata.Close()
        End Try

        Return iRis
    End Function

#End Region

End Class
