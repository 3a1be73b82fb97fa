' Builds the fixed-width lines of a payment-slip export file and reads and updates installment
' rows in dt_scad. Each GeneraRecordNN method appends one line to the caller's StreamWriter and
' increments the caller's ContaRighe counter. Each line starts with a record code and
' NumeroScadenza padded to seven digits, and any exception is logged and turned into a False
' return. The check and retrieval methods come in pairs or triples: the overloads without a
' connection open their own connection, pass it to the overload that takes one, and close it in
' Finally. AggiornaPagamentoFattura reads an invoice's installments through
' PrelevaScadenzeFattura, derives a payment state from them, and writes it to the invoice head
' table inside the caller's transaction.
Imports System.Data.Odbc
Imports System.IO

Imports TelnoVan.TelnoVan
Imports TelnoVan.TelnoVan.StrutturaLogin
Imports System.Net.Mail
Imports System.Web
Imports TelnoVan


Partial Public Class FunzioniScadenziari

    ''' <summary>
    ''' Writes record 20: the company name, address and city, then the VAT number right-aligned in
    ''' 24 characters and 14 blanks. The name and address share a combined width of 48 characters. A
    ''' name longer than 24 characters is written in full, and the address field shrinks by the
    ''' overflow.
    ''' </summary>
    Private Function GeneraRecord20(ByRef DBDataRead As OdbcConnection, Azienda As FunzioniPegasoWeb.StrutturaAzienda,
                                    NumeroScadenza As Integer, ByRef ContaRighe As Integer, ByRef OutPut As StreamWriter) As Boolean
        Try

            Dim RigaDaScrivere As String = "" '1-2 Header
            RigaDaScrivere &= " 20"
            RigaDaScrivere &= NumeroScadenza.ToString.PadLeft(7, "0")

            ' Worked example: a 30-character name gives LunghezzaCampo = 24 - 6 = 18. The name
            ' takes 30 characters and the address takes 18, so the two fields still total 48.
            Dim LDenominazione As Integer = (Azienda.Descrizione & "").Trim.Length
            Dim LunghezzaCampo As Integer = 24
            If LDenominazione > 24 Then
                LunghezzaCampo -= LDenominazione - 24
            End If


            RigaDaScrivere &= (Azienda.Descrizione & "").Trim.PadRight(24, " ")

            Dim VarWord As String = (Azienda.Indirizzo & "").Trim
            ' The leading space is added only when the name overflowed, because the overflowing
            ' name carries no trailing padding to separate it from the address.
            If LunghezzaCampo < 24 Then VarWord = " " & VarWord
            If VarWord.Length > LunghezzaCampo Then VarWord = VarWord.Substring(0, LunghezzaCampo)
            RigaDaScrivere &= VarWord.PadRight(LunghezzaCampo, " ")

            ' The city is padded to 24 characters but not truncated.
            RigaDaScrivere &= (Azienda.Citta & "").Trim.PadRight(24, " ")

            Dim PartitaIva As String = Azienda.PartitaIva
            Dim PrefissoPartita As String = ""
            ' When a country is set, its two-letter prefix is looked up so it can be stripped from
            ' the VAT number. An unknown country code raises "er_nazione_<code>", which the Catch
            ' turns into a False return.
            If Azienda.Nazione > 0 Then
                Dim FunzioneAnagrafiche As New FunzioniAnagrafiche(Login)
                Dim NazioneAzienda As FunzioniAnagrafiche.Nazione = FunzioneAnagrafiche.RecuperaNazione(DBDataRead, Azienda.Nazione)
                If NazioneAzienda.Codice <= 0 Then Throw New Exception("er_nazione_" & Azienda.Nazione)
                PrefissoPartita = NazioneAzienda.PrefissoNazione2
            End If
            ' With no country, PrefissoPartita is empty: StartsWith("") is True and Remove(0, 0)
            ' leaves the number unchanged.
            If PartitaIva.StartsWith(PrefissoPartita) Then
                PartitaIva = PartitaIva.Remove(0, PrefissoPartita.Length)
            End If
            RigaDaScrivere &= (PartitaIva & "").Trim.PadLeft(24, " ") '25-48 Partita Iva Creditore
            ' " ".PadRight(14) gives exactly 14 spaces. The same idiom fills every blank field in
            ' the records below.
            RigaDaScrivere &= " ".PadRight(14, " ") '49-62 Riservato

            OutPut.WriteLine(RigaDaScrivere)
            ContaRighe += 1
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes record 30: the debtor's name in 60 characters, a fiscal identifier in 16 characters,
    ''' then 34 blanks.
    ''' </summary>
    Private Function GeneraRecord30(ByRef DBDataRead As OdbcConnection, NumeroScadenza As Integer, Intestatario As FunzioniElementi.AnagraficaElementi,
                                ByRef ContaRighe As Integer, ByRef OutPut As StreamWriter) As Boolean
        Try

            Dim RigaDaScrivere As String = "" '1-2 Header
            RigaDaScrivere &= " 30"
            RigaDaScrivere &= NumeroScadenza.ToString.PadLeft(7, "0")

            ' Names longer than 60 characters are cut to 60. "&" is replaced by the single letter
            ' "e" after padding, so the field length does not change.
            Dim LRagioneSociale As Integer = (Intestatario.RagioneSociale & "").Trim.Length
            If LRagioneSociale > 60 Then
                RigaDaScrivere &= (Intestatario.RagioneSociale & "").Trim.Substring(0, 60).PadRight(60, " ").Replace("&", "e")
            Else
                RigaDaScrivere &= (Intestatario.RagioneSociale & "").Trim.PadRight(60, " ").Replace("&", "e") '9-88 Cognome o ragione sociale
            End If


            Dim PartitaIva As String = Intestatario.PartitaIVA '9-18 Partita IVA
            ' A blank VAT number falls back to the tax code, which is written as is with no prefix
            ' stripping.
            If (PartitaIva & "").Trim = "" Then
                PartitaIva = Intestatario.CodiceFiscale
            Else
                Dim PrefissoPartita As String = ""
                If Intestatario.Nazione > 0 Then
                    Dim FunzioneAnagrafiche As New FunzioniAnagrafiche(Login)
                    Dim NazioneAzienda As FunzioniAnagrafiche.Nazione = FunzioneAnagrafiche.RecuperaNazione(DBDataRead, Intestatario.Nazione)
                    If NazioneAzienda.Codice <= 0 Then Throw New Exception("er_nazione_" & CStr(Intestatario.Nazione))
                    PrefissoPartita = NazioneAzienda.PrefissoNazione2
                End If
                ' The country lookup runs for every country, so an unknown code still fails here.
                ' Countries 148 and 188 keep their prefix; all others have it removed when the
                ' number starts with it.
                If Intestatario.Nazione = 148 OrElse Intestatario.Nazione = 188 Then
                Else
                    If PartitaIva.StartsWith(PrefissoPartita) Then
                        PartitaIva = PartitaIva.Remove(0, PrefissoPartita.Length)
                    End If
                End If
            End If
            ' PadRight only pads, so the 16-character width holds only for identifiers of up to 16
            ' characters.
            RigaDaScrivere &= PartitaIva.PadRight(16, " ")

            RigaDaScrivere &= " ".PadRight(34, " ") '29-62 Riservato

            OutPut.WriteLine(RigaDaScrivere)
            ContaRighe += 1
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes record 40 from the debtor's first address and the bank description. It needs no
    ''' database access.
    ''' </summary>
    Private Function GeneraRecord40(NumeroScadenza As Integer, Intestatario As FunzioniElementi.AnagraficaElementi, DescrizioneBanca As String,
                                    ByRef ContaRighe As Integer, ByRef OutPut As StreamWriter) As Boolean
        Try

            ' With no addresses, a new empty AnagraficaIndirizzo is used. The & "" conversions
            ' below then turn its fields into blanks, so the record is written with blank address
            ' fields instead of failing.
            Dim IntestazioneIndirizzo As New FunzioniElementi.AnagraficaIndirizzo
            If Intestatario.Indirizzi IsNot Nothing AndAlso Intestatario.Indirizzi.Count > 0 Then
                IntestazioneIndirizzo = CType(Intestatario.Indirizzi(0), FunzioniElementi.AnagraficaIndirizzo)
            End If

            Dim RigaDaScrivere As String = "" '1-2 Header
            RigaDaScrivere &= " 40"
            RigaDaScrivere &= NumeroScadenza.ToString.PadLeft(7, "0") '3-9 Identificativo del record di testa della distinta

            ' The street and house number are joined with one space. If both are empty, that
            ' single space is padded to 30 characters.
            Dim LenIndirizzo As Integer = ((IntestazioneIndirizzo.Via & "").Trim & " " & (IntestazioneIndirizzo.Civico & "").Trim).Length
            If LenIndirizzo > 30 Then
                RigaDaScrivere &= ((IntestazioneIndirizzo.Via & "").Trim & " " & (IntestazioneIndirizzo.Civico & "").Trim).Substring(0, 30).PadRight(30, " ") '10-39 Via e civico
            Else
                RigaDaScrivere &= ((IntestazioneIndirizzo.Via & "").Trim & " " & (IntestazioneIndirizzo.Civico & "").Trim).PadRight(30, " ") '10-39 Via e civico
            End If

            RigaDaScrivere &= (IntestazioneIndirizzo.CAP & "").Trim.PadRight(5, " ") '40-44 Cap

            Dim LenCitta As Integer = (IntestazioneIndirizzo.Localita & "").Trim.Length
            If LenCitta > 23 Then
                RigaDaScrivere &= (IntestazioneIndirizzo.Localita & "").Trim.Substring(0, 23).PadRight(23, " ") '45-67 Citta
            Else
                RigaDaScrivere &= (IntestazioneIndirizzo.Localita & "").Trim.PadRight(23, " ") '45-67 Citta
            End If

            ' PadLeft right-aligns the province in two characters. A longer value is not cut.
            RigaDaScrivere &= (IntestazioneIndirizzo.Provincia & "").Trim.PadLeft(2, " ") '68-69 Provincia

            ' The bank description is cut or padded to exactly 49 characters.
            Dim LenDescrizioneBanca As Integer = (DescrizioneBanca & "").Trim.Length
            If LenDescrizioneBanca > 49 Then
                RigaDaScrivere &= (DescrizioneBanca & "").Trim.Substring(0, 49).PadRight(49, " ") '45-93 Descrizione Banca
            Else
                RigaDaScrivere &= (DescrizioneBanca & "").Trim.PadRight(49, " ") '45-93 Descrizione Banca
            End If

            RigaDaScrivere &= " " '94 -94 Riservato

            OutPut.WriteLine(RigaDaScrivere)
            ContaRighe += 1
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes record 50: an 80-character descriptive text, 10 blanks, the company tax code in 16
    ''' characters, then 4 blanks.
    ''' </summary>
    Private Function GeneraRecord50(ByRef DBDataRead As OdbcConnection, Azienda As FunzioniPegasoWeb.StrutturaAzienda, NumeroScadenza As Integer,
                                    Effetto As Effetto, ListaScadenze As ArrayList, ByRef ContaRighe As Integer, ByRef OutPut As StreamWriter,
                                    RecordCigCup As String) As Boolean
        Try

            Dim RigaDaScrivere As String = "" '1-2 Header
            RigaDaScrivere &= " 50"
            RigaDaScrivere &= NumeroScadenza.ToString.PadLeft(7, "0") '3-9 Identificativo del record di testa della distinta

            ' StructScadenza is filled only when the list holds exactly one installment. The
            ' Chiave > 0 tests below therefore apply to that single installment, and longer lists
            ' are described from the whole list.
            Dim StructScadenza As New Scadenza
            If ListaScadenze.Count = 1 Then
                StructScadenza = CType(ListaScadenze(0), Scadenza)
            End If

            Dim CausaleContabile As String = ""
            ' When a CIG/CUP text is given, it leads the description, followed by the amount. In a
            ' culture where "." groups thousands, ToString("N") turns 1234.5 into 1.234,50, and
            ' the Replace turns that into 1234,50.
            If (RecordCigCup & "").Trim <> "" Then
                CausaleContabile &= RecordCigCup & " IMP:" & Effetto.Importo.ToString("N").Replace(".", "")
                If StructScadenza.Chiave > 0 Then CausaleContabile &= " scadenza " & StructScadenza.Ordine
            Else
                If StructScadenza.Chiave > 0 AndAlso Utility.IsDate(StructScadenza.DataFattura) Then
                    ' DataFattura is parsed as yyyyMMdd text and rewritten as dd-MM-yyyy after the
                    ' invoice number. An invalid date skips this branch.
                    CausaleContabile &= "Ft. " & StructScadenza.NumeroFattura & " del " & Date.ParseExact(StructScadenza.DataFattura, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd-MM-yyyy") & " IMP:" & Effetto.Importo.ToString("N").Replace(".", "") & " scadenza " & StructScadenza.Ordine
                Else
                    If ListaScadenze.Count > 1 Then
                        For Each VarScadenza As Scadenza In ListaScadenze
                            ' The invoice numbers are listed once each, separated by "/". Trace
                            ' for 12, 12, 15: "" becomes "12/"; "/12//" already contains "/12/",
                            ' so the second 12 is skipped; then "12/15/". The final trim gives
                            ' "12/15".
                            If Not ("/" & CausaleContabile & "/").Contains("/" & VarScadenza.NumeroFattura & "/") Then
                                CausaleContabile &= VarScadenza.NumeroFattura & "/"
                            End If
                        Next
                        If CausaleContabile.EndsWith("/") Then CausaleContabile = CausaleContabile.TrimEnd("/"c)
                    Else
                        ' This branch covers an empty list, or a single installment without a
                        ' positive Chiave or a valid date.
                        CausaleContabile &= "Scadenza manuale IMP:" & Effetto.Importo.ToString("N").Replace(".", "")
                    End If
                End If
            End If
            ' The description is cut or padded to exactly 80 characters, so this field's width
            ' does not depend on its content.
            If (CausaleContabile).Length > 80 Then
                CausaleContabile = CausaleContabile.Substring(0, 80)
            Else
                CausaleContabile = CausaleContabile.PadRight(80, " ")
            End If
            RigaDaScrivere &= CausaleContabile


            RigaDaScrivere &= " ".PadRight(10, " ") '10-19 Riservato

            ' Strips the country prefix from the company tax code in the same way record 20 strips
            ' it from the VAT number, with the same "er_nazione_" failure for an unknown country.
            Dim CodiceFiscaleAzienda As String = Azienda.CodiceFiscale
            Dim PrefissoCF As String = ""
            If Azienda.Nazione > 0 Then
                Dim FunzioneAnagrafiche As New FunzioniAnagrafiche(Login)
                Dim NazioneAzienda As FunzioniAnagrafiche.Nazione = FunzioneAnagrafiche.RecuperaNazione(DBDataRead, Azienda.Nazione)
                If NazioneAzienda.Codice <= 0 Then Throw New Exception("er_nazione_" & Azienda.Nazione)
                PrefissoCF = NazioneAzienda.PrefissoNazione2
            End If
            If CodiceFiscaleAzienda.StartsWith(PrefissoCF) Then
                CodiceFiscaleAzienda = CodiceFiscaleAzienda.Remove(0, PrefissoCF.Length)
            End If
            RigaDaScrivere &= (CodiceFiscaleAzienda & "").Trim.PadRight(16, " ") '20-35 Codice fiscale colui che effettua la distinta
            RigaDaScrivere &= " ".PadRight(4, " ") '36-39 Riservato

            OutPut.WriteLine(RigaDaScrivere)
            ContaRighe += 1
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes record 51: the document number and company name, followed by blank fields that total
    ''' 80 characters.
    ''' </summary>
    Private Function GeneraRecord51(Azienda As FunzioniPegasoWeb.StrutturaAzienda, NumeroScadenza As Integer, Effetto As Effetto,
                               ByRef ContaRighe As Integer, ByRef OutPut As StreamWriter) As Boolean
        Try

            Dim RigaDaScrivere As String = "" '1-2 Header
            RigaDaScrivere &= " 51"
            RigaDaScrivere &= NumeroScadenza.ToString.PadLeft(7, "0") '3-9 Identificativo del record di testa della distinta

            ' Every "E" is removed from the document number before it is zero-padded to 10 digits,
            ' so "E123" becomes "0000000123".
            RigaDaScrivere &= Effetto.NumeroDoc.ToString.Replace("E", "").PadLeft(10, "0") '10-19 Numero distinta di presentazione

            ' The company name is padded to 20 characters but not truncated.
            RigaDaScrivere &= (Azienda.Descrizione & "").Trim.PadRight(20, " ") '20-39 Nome azienda
            RigaDaScrivere &= " ".PadLeft(15, " ") '40-54 Modello
            RigaDaScrivere &= " ".PadLeft(10, " ") '55-64 Versione
            RigaDaScrivere &= " ".PadLeft(6, " ") '65-70 Data di creazione
            RigaDaScrivere &= " ".PadLeft(49, " ") '71-119 Riservato

            OutPut.WriteLine(RigaDaScrivere)
            ContaRighe += 1
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes record 70, a line that is blank apart from three "0" flags. Its width is 3 + 7 + 78 +
    ''' 12 + 3 + 17 = 120 characters.
    ''' </summary>
    Private Function GeneraRecord70(NumeroScadenza As Integer, ByRef ContaRighe As Integer, ByRef OutPut As StreamWriter) As Boolean
        Dim RigaDaScrivere As String = ""
        Try
            RigaDaScrivere &= " 70"
            RigaDaScrivere &= NumeroScadenza.ToString.PadLeft(7, "0")
            RigaDaScrivere &= " ".PadLeft(78, " ")
            RigaDaScrivere &= " ".PadLeft(12, " ")
            RigaDaScrivere &= "0" 'codice documento personalizzato
            RigaDaScrivere &= "0" 'numero documento personalizzato
            RigaDaScrivere &= "0" 'progressivo di riga documento personalizzato
            RigaDaScrivere &= " ".PadLeft(17, " ")

            OutPut.WriteLine(RigaDaScrivere)
            ContaRighe += 1
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Controlla che le scadenze non siano già in distinta e che non siano imparziali avademiche (devono essere 
    ''' associate tutte alla stessa nota di accredito)
    ''' </summary>
    ''' <param name="ElencoScadenze"></param>
    ''' <returns></returns>
    Public Function ControllaEmissioneDistintaDaScadenze(ElencoScadenze As String) As Boolean
        ' Opens its own connection and transaction for the check and commits even though it only
        ' reads. Any failure is logged, the transaction is rolled back, and False is returned;
        ' Finally closes the connection.
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            Dim RitornoControllo As Boolean = ControllaEmissioneDistintaDaScadenze(DBdata, DBdataTran, ElencoScadenze)

            DBdataTran.Commit()
            DBdata.Close()
            Return RitornoControllo
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Controlla che le scadenze non siano già in distinta e che non siano imparziali avademiche (devono essere 
    ''' associate tutte alla stessa nota di accredito)
    ''' </summary>
    ''' <param name="ElencoScadenze"></param>
    ''' <returns></returns>
    Public Function ControllaEmissioneDistintaDaScadenze(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ElencoScadenze As String) As Boolean
        ' Counts the listed installments that have TIPOPAGAMENTO 'R', are not yet assigned to a
        ' slip (CHIAVEDISTINTA = 0), and whose causale is not a credit-note causale. It returns
        ' True only when that count is zero.
        Try
            Dim FunzioneAnagrafiche As New FunzioniAnagrafiche(Login)

            ' The credit-note causali come back as comma-separated text and are rewritten as a
            ' quoted SQL list, so "A,B" becomes 'A','B'. Empty text yields NOT IN ('').
            Dim CausaliScadenzarioCliente As String = FunzioneAnagrafiche.RecuperaCausaliVenditaDaTipo(DBdata, DBdataTran, FunzioniAnagrafiche.TipoCausaleVendita.NotaAccredito)

            Dim Cmd As New OdbcCommand("", DBdata, DBdataTran)
            ' The IN list text comes from AggiungiParametriElenco, which is given Cmd, so the list
            ' is tied to this command before CommandText is set.
            Dim sSql As String = "SELECT COUNT(*) FROM  dt_scad  WHERE ( TIPOPAGAMENTO='R' AND CHIAVE IN (" & AggiungiParametriElenco(Cmd, ElencoScadenze) & ") AND CHIAVEDISTINTA = 0 AND CAUSALE NOT IN ('" & (CausaliScadenzarioCliente & "").Trim.Replace(",", "','") & "'))"
            Cmd.CommandText = sSql

            ' ExecuteScalar returns an Object. The comparison with 0 relies on late-bound
            ' conversion of the count.
            If Cmd.ExecuteScalar > 0 Then
                Return False
            Else
                Return True
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Controlla che le scadenze non siano state pagate parzialmente, saldate o abbiano stampe
    ''' </summary>
    ''' <param name="ElencoScadenze"></param>
    ''' <returns></returns>
    Public Function ControllaEliminazioneScadenze(ElencoScadenze As String) As Boolean
        ' This wrapper manages its connection and transaction in the same way as the slip-issue
        ' check above: a failure is logged, rolled back, and reported as False.
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            Dim RitornoControllo As Boolean = ControllaEliminazioneScadenze(DBdata, DBdataTran, ElencoScadenze)

            DBdataTran.Commit()
            DBdata.Close()
            Return RitornoControllo
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Controlla che le scadenze non siano state pagate parzialmente, saldate o abbiano stampe
    ''' </summary>
    ''' <param name="ElencoScadenze"></param>
    ''' <returns></returns>
    Public Function ControllaEliminazioneScadenze(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ElencoScadenze As String) As Boolean
        ' Returns True only when none of the listed installments has a PAGAMENTO value other than
        ' 'N'. Errors also yield False, without logging.
        Try
            Dim Cmd As New OdbcCommand("", DBdata, DBdataTran)
            Dim sSql As String = "SELECT COUNT(*) FROM  dt_scad  WHERE CHIAVE IN (" & AggiungiParametriElenco(Cmd, ElencoScadenze) & ") AND PAGAMENTO <>'N'"
            Cmd.CommandText = sSql
            If Cmd.ExecuteScalar > 0 Then
                Return False
            Else
                Return True
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Uses its own connection with no transaction. It returns Nothing on failure, which callers
    ''' must tell apart from an empty list, meaning no installments.
    ''' </summary>
    Public Function PrelevaScadenzeFattura(ChiaveFattura As String, TipoScadenziario As TipoScadenziario) As ArrayList
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim RitornoFunzione As ArrayList = PrelevaScadenzeFattura(DBdata, Nothing, ChiaveFattura, TipoScadenziario)

            DBdata.Close()
            Return RitornoFunzione
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function


    ''' <summary>
    ''' Passing Nothing for the transaction makes the three-argument overload create its command
    ''' without one.
    ''' </summary>
    Public Function PrelevaScadenzeFattura(ByRef DBData As OdbcConnection, ChiaveFattura As String, TipoScadenziario As TipoScadenziario) As ArrayList
        Try
            Return PrelevaScadenzeFattura(DBData, Nothing, ChiaveFattura, TipoScadenziario)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Returns every installment of one invoice for the given ledger type, except rows whose
    ''' PAGAMENTO is 'W'. Rows are mapped one to one through RiempiStrutturaScadenza, in the order
    ''' the query returns them.
    ''' </summary>
    Public Function PrelevaScadenzeFattura(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction,
                                           ChiaveFattura As String, TipoScadenziario As TipoScadenziario) As ArrayList
        Try
            Dim RitornoFunzione As New ArrayList

            ' The invoice key is embedded as a quoted literal after passing through
            ' Utility.ValidateString, not as a bound parameter.
            Dim strSQL As String = "SELECT * FROM dt_scad WHERE CHIAVEFATTURA='" & Utility.ValidateString(ChiaveFattura & "", TelnoVan.TelnoVan.MatchType.normal) & "'"
            strSQL &= " AND TIPOSCADENZIARIO=" & CInt(TipoScadenziario)
            strSQL &= " AND PAGAMENTO<>'W'"
            Dim myCommand As OdbcCommand = Nothing
            ' When the connection has a pending local transaction, ADO.NET requires the command to
            ' carry that transaction. Otherwise, execution fails with an
            ' InvalidOperationException.
            If DBdataTran Is Nothing Then
                myCommand = New OdbcCommand(strSQL, DBdata)
            Else
                myCommand = New OdbcCommand(strSQL, DBdata, DBdataTran)
            End If
            Dim MyDA As New OdbcDataAdapter(myCommand)
            Dim MyDT As New DataTable
            MyDA.Fill(MyDT)

            For Each Riga As DataRow In MyDT.Rows
                RitornoFunzione.Add(RiempiStrutturaScadenza(Riga))
            Next

            Return RitornoFunzione
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function PrelevaScadenzeAperteFattura(FiltroKFatt As Integer, TipoScadenziario As TipoScadenziario) As ArrayList
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim RitornoFunzione As ArrayList = PrelevaScadenzeAperteFattura(DBdata, Nothing, FiltroKFatt, TipoScadenziario)

            DBdata.Close()
            Return RitornoFunzione
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function


    Public Function PrelevaScadenzeAperteFattura(ByRef DBData As OdbcConnection, FiltroKFatt As Integer, TipoScadenziario As TipoScadenziario) As ArrayList
        Try
            Return PrelevaScadenzeAperteFattura(DBData, Nothing, FiltroKFatt, TipoScadenziario)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Lists open installments: STATO is empty or null, PAGAMENTO is not 'P', 'I' or 'W', and the
    ''' invoice key is non-zero. Results are ordered by invoice number. A FiltroKFatt of 0 or less
    ''' lists every invoice; a positive value restricts the list to that invoice.
    ''' </summary>
    Public Function PrelevaScadenzeAperteFattura(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction,
                                                 FiltroKFatt As Integer, TipoScadenziario As TipoScadenziario) As ArrayList
        Try
            Dim RitornoFunzione As New ArrayList

            ' DITTA matches rows with no company set or rows for the logged-in company. The
            ' company value is bound to the single ? placeholder.
            Dim strSQL As String = "SELECT * FROM dt_scad  WHERE (STATO IS NULL OR STATO='') AND (DITTA IS NULL OR DITTA='' OR DITTA=?) "
            strSQL &= " AND PAGAMENTO NOT IN('P','I','W')"
            If FiltroKFatt > 0 Then
                strSQL &= " AND CHIAVEFATTURA=" & FiltroKFatt
            End If
            strSQL &= " AND TIPOSCADENZIARIO=" & CInt(TipoScadenziario)
            strSQL &= " AND CHIAVEFATTURA<>0 ORDER BY NUMEROFATTURA"
            Dim myCommand As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                myCommand = New OdbcCommand(strSQL, DBdata)
            Else
                myCommand = New OdbcCommand(strSQL, DBdata, DBdataTran)
            End If
            ' ODBC placeholders are positional, so the "@Ditta" name is ignored. This parameter
            ' fills the only "?" in the query text.
            myCommand.Parameters.AddWithValue("@Ditta", Login.Azienda & "")
            Dim MyDA As New OdbcDataAdapter(myCommand)
            Dim MyDT As New DataTable
            MyDA.Fill(MyDT)

            For Each Riga As DataRow In MyDT.Rows
                RitornoFunzione.Add(RiempiStrutturaScadenza(Riga))
            Next

            Return RitornoFunzione
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Recomputes an invoice's payment state from its installments and updates dt_fatven_head for
    ''' customer invoices or dt_fatfor_head for the other ledger types. It runs inside the caller's
    ''' transaction, and committing or rolling back is left to the caller.
    ''' </summary>
    Public Function AggiornaPagamentoFattura(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction,
                                             ChiaveFattura As Integer, FatturaAllineata As Boolean, TipoScadenziario As TipoScadenziario) As Boolean
        Try
            Dim StatoPagamento As String = ""

            Dim Pagate As Integer = 0
            Dim NonPagate As Integer = 0
            Dim NonPresenti As Integer = 0

            ' If this lookup returns Nothing, the For Each throws, and the Catch returns False.
            Dim SQLScadenze As ArrayList = Me.PrelevaScadenzeFattura(DBdata, DBdataTran, ChiaveFattura, TipoScadenziario)
            Dim ContaScadenze As Integer = 0
            Dim TotalePagato As Decimal = 0
            Dim DataUltimoPag As Integer = 0
            For Each Scadenza As Scadenza In SQLScadenze
                ' 'N' and 'X' count as not present, 'P' and 'I' count as paid, and 'Z' counts as
                ' unpaid. Any other code is counted only in ContaScadenze and TotalePagato.
                Select Case Scadenza.AvanzamentoPagamento
                    Case "N"
                        NonPresenti += 1
                    Case "X"
                        NonPresenti += 1
                    Case "P"
                        Pagate += 1
                    Case "I"
                        Pagate += 1
                    Case "Z"
                        NonPagate += 1
                End Select
                ContaScadenze += 1
                TotalePagato += Scadenza.TotalePagato

                ' For the non-customer ledger, DataUltimoPag keeps the largest last-payment value
                ' found among the installments, and it stays 0 when none is greater.
                Select Case TipoScadenziario
                    Case PWKernel.FunzioniScadenziari.TipoScadenziario.Cliente

                    Case Else
                        Dim TempDataUltPag = RecuperaDataUltimoPagDaChiaveScadenza(DBdata, DBdataTran, Scadenza.Chiave)
                        If TempDataUltPag > DataUltimoPag Then DataUltimoPag = TempDataUltPag
                End Select
            Next

            If NonPresenti > 0 Or NonPagate > 0 Then
                If Pagate > 0 Then
                    StatoPagamento = "P"
                ElseIf NonPagate > 0 Then
                    StatoPagamento = "P"
                Else
                    StatoPagamento = "X"
                End If
            Else
                If Pagate > 0 Then
                    If FatturaAllineata Then
                        StatoPagamento = "V"
                    Else
                        StatoPagamento = "P"
                    End If
                Else
                    StatoPagamento = "X"
                End If
            End If

            Dim ValoriDaAggiornare As String = ""
            Dim sSql As String = "UPDATE "
            ' Only customer invoices store the computed state in ESITOPAGAMENTO. For other ledger
            ' types StatoPagamento is computed but not written, and the paid total is written
            ' instead.
            If TipoScadenziario = TipoScadenziario.Cliente Then
                sSql &= " dt_fatven_head  SET"
                ValoriDaAggiornare &= "  ESITOPAGAMENTO='" & StatoPagamento & "'"
            Else
                sSql &= " dt_fatfor_head  SET"
            End If
            ' With no installments, the invoice is marked as aligned and its progress is reset: to
            ' 'N' for customers and to 0 for the other ledger types.
            If ContaScadenze = 0 Then
                If ValoriDaAggiornare.Trim <> "" Then ValoriDaAggiornare &= " ,"
                ValoriDaAggiornare &= " ALLINEAMENTOSCADENZE='true' "

                If TipoScadenziario = TipoScadenziario.Cliente Then
                    ValoriDaAggiornare &= " , AVANZAMENTOPAGAMENTO='N' "
                Else
                    ValoriDaAggiornare &= " , AVANZAMENTOPAGAMENTO=0 "
                End If
            Else
                Select Case TipoScadenziario
                    Case PWKernel.FunzioniScadenziari.TipoScadenziario.Cliente

                    Case Else
                        ' The paid total is rounded to six decimals, and a decimal comma is turned
                        ' into a dot for the SQL literal, so 1234,5 becomes 1234.5.
                        ValoriDaAggiornare &= "  AVANZAMENTOPAGAMENTO=" & Math.Round(TotalePagato, 6).ToString.Replace(",", ".")
                End Select
            End If
            Select Case TipoScadenziario
                Case PWKernel.FunzioniScadenziari.TipoScadenziario.Cliente

                Case Else
                    ' The leading comma assumes an earlier assignment. Both branches above add one
                    ' for non-customer ledgers.
                    ValoriDaAggiornare &= " ,  DATAULTPAG=" & DataUltimoPag
            End Select


            sSql &= ValoriDaAggiornare & " WHERE CHIAVE='" & ChiaveFattura & "'"

            Dim DbCmd As New OdbcCommand(sSql, DBdata, DBdataTran)
            ' Returns True only when at least one invoice head row was updated. Exceptions return
            ' False without logging, and the caller decides whether to roll back.
            If DbCmd.ExecuteNonQuery() > 0 Then Return True Else Return False

        Catch ex As Exception
            Return False
        End Try
    End Function

End Class
