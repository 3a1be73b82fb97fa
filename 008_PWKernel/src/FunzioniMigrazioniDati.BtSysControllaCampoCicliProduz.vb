Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Imports System.IO
Imports System.Web
Imports System.Globalization
Imports OfficeOpenXml
Imports OfficeOpenXml.Style

Partial Public Class FunzioniMigrazioniDati

#Region " STRUTTURE COLLEGATE AI CICLI DI PRODUZIONE "
    ''' <summary>
    ''' effettua il controllo del valore passato in standard PW, 
    ''' se è tutto ok, ritorna una stringa vuota, 
    ''' se c'è un problema ritorna una stringa esplicativa che rappresenta l'errore 
    ''' (da riportare nella colonna ERRORI del file excel sotto le colonne di dettaglio)
    ''' </summary>
    ''' <param name="DBData">connessione odbc da usare</param>
    ''' <param name="DBDataTran">transazione utilizzata</param>
    ''' <param name="NomeCella">nome della colonna del file excel (in pratica il campo della tabella di destinazione che si vuole compilare/impostare)</param>
    ''' <param name="ValoreCella">stringa che contiene il valore in ingresso e in uscita, in alcuni casi si effettuano delle conversioni, per cui in ingresso viene passato il valore "grezzo" e in uscita quello "pulito" 
    ''' (ad esempio, le unita di misura utilizzate vengono ricodificate per risultare standard) 
    ''' </param>
    ''' <param name="DataBolla">Data della bolla di riferimento</param>
    ''' <param name="Provenienza">stringa che rappresenta il gestionale provenienza del dato, da passare in low case ad esempio "btsys"</param>
    Public Function BTSYS_ControllaCampoCicliProduz(ByRef DBData As OdbcConnection,
                                             ByRef DBDataTran As OdbcTransaction,
                                             ByVal NomeCella As String,
                                             ByRef ValoreCella As String,
                                             ByVal CodiceEleTab As String,
                                             ByVal DescEleTab As String,
                                             ByVal DataBolla As Integer,
                                             ByVal Provenienza As String) As String
        Try
            Dim QRY As String = ""
            Dim CMD As OdbcCommand = Nothing
            Dim TOT As Integer = 0
            Dim FunzioniElementi As New FunzioniElementi(Me.Login)
            Dim FunzioniProdotti As New FunzioniProdotti(Me.Login)
            Dim FunzioniAnagrafiche As New FunzioniAnagrafiche(Me.Login)
            Dim ClienteExcel As String = ""
            Dim TipoCampoPw As String = ""
            Dim CampoNumerico As Boolean = False
            Dim DatiDestinazione As FunzioniElementi.AnagraficaElementi = Nothing

            ' The mapped type decides both how an empty cell is treated and which check runs
            ' below. A column not listed here gets no check and is accepted as it is.
            Select Case NomeCella
                Case "COD_BET" : TipoCampoPw = "betoniera"
                Case "NR_BOLLA" : TipoCampoPw = "bolle" : CampoNumerico = True
                Case "DATE_ID" : TipoCampoPw = "datetoint" : CampoNumerico = True
                Case "ID", "SOTTOCIC", "T_CICLO", "PT_CARICO", "END_CIC", "FRM_FLAG", "CONS_BET", "CONS_RAW", "CONS_CVT", "ISM_STAT", "ID_HDR", "ID_DOS", "ESTR__", "CHG___", "OK_UMI", "UMI_H", "ASS_H", "TRASF" : TipoCampoPw = "int" : CampoNumerico = True
                Case "COD_CLI" : TipoCampoPw = "cliente" : CampoNumerico = True
                Case "COD_DST" : TipoCampoPw = "destinazione" : CampoNumerico = True
                Case "M3", "R_GIRI_OMO", "R_TIME_OMO", "MAS_VOL", "DIAM_INE", "RAPP_HC", "SET1M_", "RIL___", "PS_SPEC", "UMI_P", "ASS_P" : TipoCampoPw = "decimal" : CampoNumerico = True
                Case "ANNOFISC" : TipoCampoPw = "year" : CampoNumerico = True
                Case "ID_IMP" : TipoCampoPw = "impianto"
                Case "TIPO__" : TipoCampoPw = "tipoprodotto"
                Case "UM____" : TipoCampoPw = "unitamisura"
            End Select

            ' check su valori vuoti
            If CampoNumerico = True Then
                If TipoCampoPw = "decimal" OrElse TipoCampoPw = "year" OrElse TipoCampoPw = "int" Then
                    If (ValoreCella & "").Trim = "" Then ValoreCella = "0"
                ElseIf TipoCampoPw = "boolean" Then
                    If (ValoreCella & "").Trim = "" OrElse (ValoreCella & "").ToLower.Trim = "false" Then
                        ValoreCella = "0"
                    ElseIf (ValoreCella & "").ToLower.Trim = "true" OrElse (ValoreCella & "").ToLower.Trim = "x" Then
                        ValoreCella = "1"
                    End If
                Else
                    If (ValoreCella & "").Trim = "" Then
                        ' Every message ends with a comma, so the messages for several cells can
                        ' be chained in the ERRORI column.
                        Return NomeCella & "  cella vuota,"
                    End If
                End If
            End If

            'esegue dei controlli solo se il campo è parte di una struttura nota
            Select Case TipoCampoPw
                Case "unitamisura"
                    ' Each source system has its own recoding into the standard unit codes. For
                    ' any other source the value is checked as it arrives.
                    If Provenienza = "btsys" Then
                        ValoreCella = BTSYS_CodificaUM(ValoreCella)
                    ElseIf Provenienza = "de" Then
                        ValoreCella = DE_CodificaUM(ValoreCella)
                    ElseIf (Provenienza & "").Trim = "btwin" Then
                        ValoreCella = BTWIN_CodificaUM(ValoreCella)
                    End If

                    ' If the recoding leaves the value empty, no check is made and the cell is
                    ' accepted empty.
                    If ValoreCella <> "" Then
                        QRY = "SELECT COUNT(*) FROM an_unitmisura WHERE CODICE='" & Utility.ValidateString(ValoreCella, TelnoVan.TelnoVan.MatchType.AsString) & "'"
                        CMD = New Odbc.OdbcCommand(QRY, DBData, DBDataTran)
                        TOT = CMD.ExecuteScalar
                        If TOT = 0 Then
                            Return NomeCella & " " & ValoreCella & " unita misura non valida,"
                        End If
                    End If
                Case "tipoprodotto"
                    ' Only btsys product types are recoded; other sources are looked up unchanged.
                    If Provenienza = "btsys" Then
                        ValoreCella = BTSYS_CodificaTipoProd(ValoreCella)
                    End If
                    If ValoreCella <> "" Then
                        QRY = "SELECT COUNT(*) FROM an_prod_fam WHERE CODICE='" & Utility.ValidateString(ValoreCella, TelnoVan.TelnoVan.MatchType.AsString) & "'"
                        CMD = New Odbc.OdbcCommand(QRY, DBData, DBDataTran)
                        TOT = CMD.ExecuteScalar
                        If TOT = 0 Then
                            Return NomeCella & " " & ValoreCella & " tipo prod. non valido,"
                        End If
                    End If
                Case "betoniera"
                    ' An exact match on the code is tried first. Only a purely numeric code that
                    ' fails it gets a second try, padded to three digits. For example, "7" becomes
                    ' "007" and "0012" becomes "012". The cell is rewritten only when that padded
                    ' code is the one that is found.
                    If (ValoreCella & "").Trim <> "" Then
                        QRY = "SELECT COUNT(*) FROM an_garrorel_betoniere WHERE CODICE='" & Utility.ValidateString(ValoreCella, TelnoVan.TelnoVan.MatchType.AsString) & "'"
                        CMD = New Odbc.OdbcCommand(QRY, DBData, DBDataTran)
                        TOT = CMD.ExecuteScalar
                        If TOT = 0 Then
                            Dim AppN As Integer = 0
                            If Integer.TryParse((ValoreCella & "").Trim(), AppN) Then
                                QRY = "SELECT COUNT(*) FROM an_garrorel_betoniere WHERE CODICE='" & Utility.ValidateString(AppN.ToString().PadLeft(3, "0"), TelnoVan.TelnoVan.MatchType.AsString) & "'"
                                CMD = New Odbc.OdbcCommand(QRY, DBData, DBDataTran)
                                TOT = CMD.ExecuteScalar
                                If TOT = 0 Then
                                    Return NomeCella & " " & ValoreCella & " betoniera non trovata,"
                                Else
                                    ValoreCella = AppN.ToString().PadLeft(3, "0")
                                End If
                            Else
                                Return NomeCella & " " & ValoreCella & " betoniera non trovata,"
                            End If
                        End If
                    End If
                Case "int"
                    Dim Appo As Integer = 0
                    ' The parse uses the current culture's number format, and so does the decimal
                    ' parse below.
                    If Not Integer.TryParse(ValoreCella, Appo) Then
                        Return NomeCella & " " & ValoreCella & " int non valido,"
                    End If
                Case "decimal"
                    Dim Appo As Decimal = 0
                    If Not Decimal.TryParse(ValoreCella, Appo) Then
                        Return NomeCella & " " & ValoreCella & " decimal non valido,"
                    End If
                Case "datetoint"
                    Dim ValoreCellaAppo As DateTime = Nothing
                    Dim PatternSource As String = ""
                    ' Only pegaso and btsys set a date pattern. For any other source the exact
                    ' parse cannot succeed, so the date is always reported as invalid. The cell
                    ' keeps its original text; only the format is checked.
                    If Provenienza = "pegaso" Then
                        PatternSource = "yyyyMMdd"
                    ElseIf Provenienza = "btsys" Then
                        PatternSource = "yyyyMMdd"
                    End If
                    ' Both checks must pass: the exact yyyyMMdd parse, and the utility check on
                    ' the re-formatted date.
                    If Not (DateTime.TryParseExact(ValoreCella.Trim, PatternSource, New DateTimeFormatInfo, DateTimeStyles.None, ValoreCellaAppo) AndAlso Utility.IsDate(ValoreCellaAppo.ToString("yyyyMMdd"))) Then
                        Return NomeCella & " " & ValoreCella & " data non valida,"
                    End If
                Case "boolean"
                    Dim Appo As Boolean = False

                    If ValoreCella <> 0 AndAlso ValoreCella <> 1 AndAlso Not Boolean.TryParse(ValoreCella, Appo) Then
                        Return NomeCella & " " & ValoreCella & " boolean non valido,"
                    End If
                Case "year"
                    If ValoreCella <> "" Then
                        Dim Appo As Integer = 0
                        ' An empty cell was already turned into "0" above, so this accepts any
                        ' year from 0 to 9999 inclusive.
                        If Not Integer.TryParse(ValoreCella, Appo) OrElse Appo < 0 OrElse Appo > 9999 Then
                            Return NomeCella & " " & ValoreCella & " anno non valido,"
                        End If
                    End If
                Case "bolle"
                    ' A note matches only if it has no status, belongs to the current company or
                    ' to none, and has the same number and date. DataBolla is put into the text as
                    ' a plain integer.
                    QRY = "select count(*) from dt_ddtven_head where " & _
                    "(STATO IS NULL or STATO='') AND " & _
                    "(DITTA IS NULL OR DITTA ='' OR DITTA=?) AND " & _
                    "NUMERODDT=? AND " & _
                    "DATADDT=" & DataBolla
                    CMD = New Odbc.OdbcCommand(QRY, DBData, DBDataTran)
                    CMD.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
                    CMD.Parameters.AddWithValue("@NUMERODDT", (ValoreCella & "").Trim)
                    If CMD.ExecuteScalar <= 0 Then
                        ' Unlike the other messages, this one starts with the value rather than
                        ' the column name.
                        Return ValoreCella & " bolla non presente,"
                    End If
                Case "cliente"
                    ' Only pegaso and btsys set a code to look up. btsys codes are rebuilt as "C"
                    ' plus five zero-padded digits, so "123" becomes "C00123".
                    If Provenienza = "pegaso" Then
                        ClienteExcel = (ValoreCella & "").Trim
                    ElseIf Provenienza = "btsys" Then
                        ClienteExcel = (ValoreCella & "").Trim
                        ClienteExcel = "C" & ClienteExcel.PadLeft(5, "0")
                    End If
                    'devo effettuare il check selettivo su cliente != destinazione,
                    'ovvero il cliente deve essere censito in anagrafica clienti.
                    DatiDestinazione = FunzioniElementi.PrelevaAnagraficaElementi(DBData, DBDataTran, ClienteExcel, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, False, False, False, False)
                    If (DatiDestinazione.Codice & "").Trim = "" Then
                        'errore tablla anagrafica non trovato
                        Return NomeCella & " " & ValoreCella & " cliente non in anagrafica,"
                    End If
                    ' A POTENCLIE record is followed through its alias code. The alias must
                    ' resolve to a CLIENTE, and the cell is then rewritten to that client's code.
                    ' A record of any other type passes with the cell unchanged.
                    If DatiDestinazione.Tipo = "POTENCLIE" Then
                        ' siccome nei nuovi transfer i clienti sono lasciati vuoti e non si mette più il codice del cliente
                        ' nel campo destinazione ma dentro al campo cliente, questo controllo viene attivato solo se si arriva
                        ' da BTWIN e si sta gestendo il deposito, negli altri casi dà errore se si inserisce nel file di BTSYS,
                        ' Pegaso e i movimenti di trasferimento nei prodotti non tipizzati la destinazione anzichè in COD_DST
                        DatiDestinazione = FunzioniElementi.PrelevaAnagraficaElementi(DBData, DBDataTran, DatiDestinazione.AliasCodice, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, False, False, False, False)
                        If (DatiDestinazione.Codice & "").Trim = "" OrElse DatiDestinazione.Tipo <> "CLIENTE" Then
                            'errore tablla anagrafica non trovato
                            Return NomeCella & " " & ValoreCella & " cliente non in anagrafica,"
                        Else
                            ValoreCella = DatiDestinazione.Codice
                        End If
                    ElseIf DatiDestinazione.Tipo = "CLIENTE" Then
                        ValoreCella = DatiDestinazione.Codice
                    End If
                Case "destinazione"
                    If Provenienza = "pegaso" Then
                        ClienteExcel = (ValoreCella & "").Trim
                    ElseIf Provenienza = "btsys" Then
                        ClienteExcel = (ValoreCella & "").Trim
                    End If
                    'devo effettuare il check selettivo su cliente != destinazione,
                    'ovvero il cliente deve essere censito in anagrafica clienti.
                    DatiDestinazione = FunzioniElementi.PrelevaAnagraficaElementi(DBData, DBDataTran, ClienteExcel, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, False, False, False, False)
                    If (DatiDestinazione.Codice & "").Trim = "" Then
                        'errore tablla anagrafica non trovato
                        Return NomeCella & " " & ValoreCella & " destinazione non in anagrafica,"
                    End If
                    ' A PTDE record is followed through its alias code the same way, and the alias
                    ' must resolve to a CLIENTE. The message then says cliente, not destinazione.
                    ' Records of other types pass unchanged.
                    If DatiDestinazione.Tipo = "PTDE" Then
                        ' siccome nei nuovi transfer le destinazioni sono lasciate vuote e non si mette più il codice della destinazione
                        ' nel campo cliente ma dentro al campo destinazione, questo controllo viene attivato solo se si arriva
                        ' da BTWIN e si sta gestendo il deposito, negli altri casi dà errore se si inserisce nel file di BTSYS,
                        ' Pegaso e i movimenti di trasferimento nei prodotti non tipizzati la destinazione anzichè in COD_DST
                        DatiDestinazione = FunzioniElementi.PrelevaAnagraficaElementi(DBData, DBDataTran, DatiDestinazione.AliasCodice, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, False, False, False, False)
                        If (DatiDestinazione.Codice & "").Trim = "" OrElse DatiDestinazione.Tipo <> "CLIENTE" Then
                            'errore tablla anagrafica non trovato
                            Return NomeCella & " " & ValoreCella & " cliente non in anagrafica,"
                        Else
                            ValoreCella = DatiDestinazione.Codice
                        End If
                    ElseIf DatiDestinazione.Tipo = "CLIENTE" Then
                        ValoreCella = DatiDestinazione.Codice
                    End If
                Case "impianto"
                    'controllo impianto
                    If ValoreCella <> "" Then
                        QRY = "SELECT COUNT(*) FROM an_prz_impianti WHERE CODICE='" & Utility.ValidateString(ValoreCella, TelnoVan.TelnoVan.MatchType.AsString) & "'"
                        CMD = New Odbc.OdbcCommand(QRY, DBData, DBDataTran)
                        TOT = CMD.ExecuteScalar
                        If TOT = 0 Then
                            Return NomeCella & " " & ValoreCella & " impianto non valido,"
                        End If
                    End If
            End Select

            ' An empty string means the cell passed. ValoreCella may have been rewritten to its
            ' standard form along the way.
            Return ""
        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            Return NomeCella & " " & ex.Message & ","
        End Try
    End Function

    ''' <summary>
    ''' Aggiorna stato e note di errore per le bolle concilate
    ''' </summary>
    Public Function BTSYS_AggiornaHeadEsitoCicliProduz(ByRef DBData As OdbcConnection,
                                ByRef DBDataTran As OdbcTransaction,
                                ByVal Id_HDR As Integer,
                                ByVal Id_Imp As String,
                                ByVal Tabella As String) As Boolean
        Try
            Dim NoteEsitoHead As String = ""
            Dim EsitoHead As EsitoImportBtSys = EsitoImportBtSys.NoErrori
            Dim NoteEsitoRow As String = ""
            Dim NoteEsito As String = ""
            Dim EsitoFinale As EsitoImportBtSys = EsitoImportBtSys.NoErrori
            Dim DDT_CMD As Odbc.OdbcCommand = Nothing
            Dim DDT_QRY As String = ""
            ' Tabella is a prefix; the _head and _rows suffixes are appended to it. It is put into
            ' the SQL text as it is, while ID_IMP goes in as a parameter.
            DDT_QRY = "SELECT ESITO,NOTAESITO FROM " & Tabella & "_head WHERE ID=" & Id_HDR & " AND ID_IMP=?"
            DDT_CMD = New Odbc.OdbcCommand(DDT_QRY, DBData, DBDataTran)
            DDT_CMD.Parameters.AddWithValue("@ID_IMP", Id_Imp & "")
            Dim Reader As OdbcDataReader = DDT_CMD.ExecuteReader
            ' If no head row matches, the outcome stays NoErrori and the head notes stay empty.
            While Reader.Read
                NoteEsitoHead = (Reader("NOTAESITO") & "").trim
                EsitoHead = CInt((Reader("ESITO") & "").trim)
            End While
            Reader.Close()
            DDT_QRY = "SELECT NOTAESITO FROM " & Tabella & "_rows WHERE ID_HDR=" & Id_HDR & " AND ID_IMP=?"
            DDT_CMD = New Odbc.OdbcCommand(DDT_QRY, DBData, DBDataTran)
            DDT_CMD.Parameters.AddWithValue("@ID_IMP", Id_Imp & "")
            ' The notes from the rows are appended after the head notes, separated by a comma only
            ' when both are present.
            Dim RowReader As OdbcDataReader = DDT_CMD.ExecuteReader
            While RowReader.Read
                Dim NotaRiga As String = (RowReader("NOTAESITO") & "").Trim
                If NotaRiga <> "" Then
                    If NoteEsitoRow <> "" Then NoteEsitoRow = NoteEsitoRow & ","
                    NoteEsitoRow = NoteEsitoRow & NotaRiga
                End If
            End While
            RowReader.Close()
            NoteEsito = NoteEsitoHead
            If (NoteEsitoRow & "").Trim <> "" Then
                If (NoteEsito & "").Trim <> "" Then
                    NoteEsito = NoteEsito & "," & NoteEsitoRow
                Else
                    NoteEsito = NoteEsito & NoteEsitoRow
                End If
            End If

            ' BollaGiaImportata, BollaDuplicata and Importato are kept as they are. Any other
            ' outcome is recalculated: Corretto when the merged notes are empty, ConErrori
            ' otherwise.
            Select Case EsitoHead
                Case EsitoImportBtSys.BollaGiaImportata, EsitoImportBtSys.BollaDuplicata
                    EsitoFinale = EsitoHead
                Case Else
                    If EsitoHead <> EsitoImportBtSys.Importato Then
                        If (NoteEsito & "").Trim = "" Then
                            EsitoFinale = EsitoImportBtSys.Corretto
                        Else
                            EsitoFinale = EsitoImportBtSys.ConErrori
                        End If
                    Else
                        EsitoFinale = EsitoHead
                    End If
            End Select

            DDT_QRY = "UPDATE " & Tabella & "_head SET"
            ' The merged notes and the final outcome go into the FULL columns. ESITO and NOTAESITO
            ' are left untouched.
            DDT_QRY = DDT_QRY & " NOTAESITOFULL='" & Utility.ValidateString(NoteEsito, TelnoVan.TelnoVan.MatchType.AsString) & "',"
            DDT_QRY = DDT_QRY & " ESITOFULL=" & EsitoFinale
            DDT_QRY = DDT_QRY & "  WHERE ID=" & Id_HDR & " AND ID_IMP=?"
            DDT_CMD = New Odbc.OdbcCommand(DDT_QRY, DBData, DBDataTran)
            DDT_CMD.Parameters.AddWithValue("@ID_IMP", Id_Imp & "")
            ' When no head row is updated, the exception is caught below, logged, and the function
            ' returns False.
            If DDT_CMD.ExecuteNonQuery < 1 Then
                Throw New Exception("er_BTSYS_AggiornaHeadEsitoCicliProduz__" & Id_HDR & "_" & Id_Imp)
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        End Try
    End Function

#End Region

End Class
