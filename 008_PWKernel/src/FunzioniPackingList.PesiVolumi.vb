' Stores and reads pallet weight and volume rows for three document kinds, each kept in its own
' table chosen by TabellaPesiVolumi, and builds a packing list from a sales delivery note. Both
' public readers go through LeggiPesiVolumiPallet and differ only in the column they filter on and
' in what they return on error. InserisciPesiVolumiPallet first books a warehouse movement when a
' reason code is given, then inserts the row carrying that movement's key, then can refresh the
' document totals, all inside the caller's transaction. CreaPackingListDaDDT numbers the packing
' list, writes the header, counter, notes and one row per delivery note row, then rebuilds the
' header totals. The public methods log errors and return a sentinel instead of throwing, so
' callers must check the result and roll back.
Partial Public Class FunzioniPackingList

    ''' <summary>
    ''' Maps the document kind to its table name. Any value not listed falls out of the Select and
    ''' reaches the Throw.
    ''' </summary>
    Private Function TabellaPesiVolumi(ByVal Documento As DocPesiVolumiPallet) As String
        Select Case Documento
            Case DocPesiVolumiPallet.AllestimentoVendita : Return "dt_allven_pevo"
            Case DocPesiVolumiPallet.DDTVendita : Return "dt_ddtven_pevo"
            Case DocPesiVolumiPallet.DDTTrasporto : Return "dt_ddttra_pevo"
        End Select
        Throw New Exception("er_DocPesiVolumiPallet_" & Documento)
    End Function

    ''' <summary>
    ''' Nothing and DBNull both read as 0. So a null CHIAVEMOVIMENTO reads the same as the 0 that
    ''' the insert stores when no movement was booked.
    ''' </summary>
    Private Shared Function Num(ByVal V As Object) As Decimal
        Return If(V Is Nothing OrElse IsDBNull(V), 0D, CDec(V))
    End Function

    ''' <summary>
    ''' Campo is concatenated into the SQL as the column name. Valore is bound as the only ODBC
    ''' parameter, and rows come back ordered by CHIAVE.
    ''' </summary>
    Private Function LeggiPesiVolumiPallet(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Documento As DocPesiVolumiPallet, ByVal Campo As String, ByVal Valore As Integer) As ArrayList
        Dim Lista As New ArrayList
        Dim Cmd As New OdbcCommand("SELECT * FROM " & TabellaPesiVolumi(Documento) & " WHERE " & Campo & "=? ORDER BY CHIAVE", DBdata, DBdataTran)
        Cmd.Parameters.AddWithValue("@K", Valore)
        Using Rd As OdbcDataReader = Cmd.ExecuteReader()
            While Rd.Read()
                Dim P As New PesiVolumiPallet
                ' CHIAVE and CHIAVEDOC go through CInt directly, so a null in either throws. The
                ' other numeric columns go through Num, which reads null as 0.
                P.Chiave = CInt(Rd("CHIAVE")) : P.ChiaveDoc = CInt(Rd("CHIAVEDOC")) : P.ChiaveMovimento = CInt(Num(Rd("CHIAVEMOVIMENTO")))
                ' Appending an empty string turns a DBNull text column into an empty string
                ' instead of throwing.
                P.CodiceProdotto = Rd("CODICEPRODOTTO") & "" : P.Quantita = Num(Rd("QUANTITA"))
                P.DimLunPallet = Num(Rd("DIMLUNPALLET")) : P.DimLarPallet = Num(Rd("DIMLARPALLET")) : P.DimAltPallet = Num(Rd("DIMALTPALLET"))
                P.DimensioniPallet = Rd("DIMENSIONIPALLET") & "" : P.VolumePallet = Num(Rd("VOLUMEPALLET")) : P.PesoPallet = Num(Rd("PESOPALLET"))
                P.Causale = Rd("CAUSALE") & ""
                Lista.Add(P)
            End While
        End Using
        Return Lista
    End Function

    'Riga pesi/volumi pallet per chiave; Chiave=0 se non trovata o su errore.
    Public Function RecuperaPesiVolumiPallet(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer, ByVal Documento As DocPesiVolumiPallet) As PesiVolumiPallet
        Try
            ' Only the first row of the list is used.
            Dim Lista As ArrayList = LeggiPesiVolumiPallet(DBdata, DBdataTran, Documento, "CHIAVE", Chiave)
            If Lista.Count > 0 Then Return CType(Lista(0), PesiVolumiPallet)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
        ' A missing row and a failed read both end here, so callers cannot tell them apart.
        Return New PesiVolumiPallet
    End Function

    'Tutte le righe pesi/volumi pallet del documento; Nothing su errore.
    Public Function RecuperaListaPesiVolumiPallet(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveDoc As Integer, ByVal Documento As DocPesiVolumiPallet) As ArrayList
        Try
            ' A document with no rows gives an empty list, not Nothing. Nothing means the read
            ' failed.
            Return LeggiPesiVolumiPallet(DBdata, DBdataTran, Documento, "CHIAVEDOC", ChiaveDoc)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    'Inserisce la riga pallet (con il movimento di magazzino se c'è la causale) e restituisce la chiave; -1 su errore.
    Public Function InserisciPesiVolumiPallet(ByRef dbDataRead As OdbcConnection, ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveDoc As Integer, ByVal Documento As DocPesiVolumiPallet,
                                              ByVal CodiceProdotto As String, ByVal Quantita As Decimal, ByVal DimLunPallet As Decimal, ByVal DimLarPallet As Decimal, ByVal DimAltPallet As Decimal, ByVal DimensioniPallet As String,
                                              ByVal VolumePallet As Decimal, ByVal PesoPallet As Decimal, ByVal Causale As String, Optional ByVal AggiornaTestataDocumento As Boolean = True) As Integer
        Try
            ' The licence check comes before any movement or insert, so a failed check writes
            ' nothing.
            If Not Login.validLicense Then Throw New Exception("er_validLicense")
            Dim Tabella As String = TabellaPesiVolumi(Documento)
            Dim ChiaveMovimento As Integer = 0
            ' A reason code that is Nothing, empty or whitespace skips the movement, and the row
            ' keeps CHIAVEMOVIMENTO=0.
            If If(Causale, "").Trim <> "" Then
                ChiaveMovimento = InserisciMovimentoMagazzinoPesiVolumiPallet(dbDataRead, DBdata, DBdataTran, ChiaveDoc, Documento, CodiceProdotto, Quantita, Causale)
                If ChiaveMovimento < 0 Then Throw New Exception("er_InserisciMovimentoMagazzinoPesiVolumiPallet_" & ChiaveDoc & "_" & Documento)
            End If
            ' The next key is the highest CHIAVE plus one, so keys 1 to 7 give 8. An empty table
            ' has a NULL MAX, which COALESCE turns into 1.
            Dim Chiave As Integer = CInt(New OdbcCommand("SELECT COALESCE(MAX(CHIAVE)+1,1) FROM " & Tabella, DBdata, DBdataTran).ExecuteScalar())
            ' INUSE, USERINUSE, PRGINUSE, PWDATA and STATO are literals. The fifteen question
            ' marks take, in order, PWUTENTE, PWPROGRAMMA, DITTA and the twelve columns from
            ' CHIAVE to CAUSALE.
            Dim Cmd As New OdbcCommand("INSERT INTO " & Tabella & " (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,CHIAVEDOC,CHIAVEMOVIMENTO,CODICEPRODOTTO,QUANTITA," &
                "DIMLUNPALLET,DIMLARPALLET,DIMALTPALLET,DIMENSIONIPALLET,VOLUMEPALLET,PESOPALLET,CAUSALE) VALUES(0,'','',CURRENT_TIMESTAMP,?,?,?,'',?,?,?,?,?,?,?,?,?,?,?,?)", DBdata, DBdataTran)
            ' Decimals are rounded to six places, so 1.23456789 becomes 1.234568. Strings that are
            ' Nothing become empty.
            For Each V As Object In New Object() {If(Login.Utente, ""), If(Login.ApplicazioneDelTab, ""), If(Login.Azienda, ""), Chiave, ChiaveDoc, ChiaveMovimento, If(CodiceProdotto, ""),
                    Math.Round(Quantita, 6), Math.Round(DimLunPallet, 6), Math.Round(DimLarPallet, 6), Math.Round(DimAltPallet, 6), If(DimensioniPallet, ""), Math.Round(VolumePallet, 6), Math.Round(PesoPallet, 6), If(Causale, "")}
                ' The names run @P0 to @P14 from the running count, but ODBC binds by position, so
                ' this array order must match the column list.
                Cmd.Parameters.AddWithValue("@P" & Cmd.Parameters.Count, V)
            Next
            If Cmd.ExecuteNonQuery() <> 1 Then Throw New Exception("er_InserisciPesiVolumiPallet_" & ChiaveDoc & "_" & Documento)
            ' With False the document totals are left unchanged. With True a failed refresh makes
            ' the whole insert return -1.
            If AggiornaTestataDocumento AndAlso Not AggiornaTotaliPesiVolumiDcoumento(DBdata, DBdataTran, ChiaveDoc, Documento) Then
                Throw New Exception("er_AggiornaTotaliPesiVolumiDcoumento_" & ChiaveDoc & "_" & Documento)
            End If
            Return Chiave
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    'Movimento di magazzino del pallet sul magazzino e alla data del documento; restituisce la chiave del movimento, -1 su errore.
    Public Function InserisciMovimentoMagazzinoPesiVolumiPallet(ByRef dbDataRead As OdbcConnection, ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveDoc As Integer,
                                                                ByVal Documento As DocPesiVolumiPallet, ByVal CodiceProdotto As String, ByVal Quantita As Decimal, ByVal Causale As String) As Integer
        Try
            ' For a sales preparation the DDT key, number and type keep these defaults, so the
            ' movement carries no delivery note reference.
            Dim Magazzino As String = "", Data As Integer = 0, TipoEl As String = "", Elemento As String = ""
            Dim ChiaveDDT As Integer = 0, NumeroDDT As String = "", TipoDoc As TipoDDT = TipoDDT.Nessuno
            Select Case Documento
                Case DocPesiVolumiPallet.AllestimentoVendita
                    Dim T As FunzioniAllestimentiVendita.TestataAllestimentoVendita = New FunzioniAllestimentiVendita(Login).RecuperaTestataAllestimentoVendita(DBdata, DBdataTran, ChiaveDoc)
                    Magazzino = T.Magazzino : Data = T.DataAllestimento : Elemento = T.Intestatario : TipoEl = "C"
                Case DocPesiVolumiPallet.DDTVendita
                    Dim T As FunzioniDDTVendita.TestataDDTVendita = New FunzioniDDTVendita(Login).RecuperaTestataDDTVendita(DBdata, DBdataTran, ChiaveDoc)
                    Magazzino = T.Magazzino : Data = T.DataDDT : Elemento = T.IntestatarioOriginale : TipoEl = "C"
                    ChiaveDDT = ChiaveDoc : NumeroDDT = T.NumeroDDT : TipoDoc = TipoDDT.Vendita
                Case DocPesiVolumiPallet.DDTTrasporto
                    Dim T As FunzioniDDTTrasporto.TestataDDTTrasporto = New FunzioniDDTTrasporto(Login).RecuperaTestataDDTTrasporto(DBdata, DBdataTran, ChiaveDoc)
                    ' A transport note takes its counterpart type from its header, while the other
                    ' two kinds use customer "C".
                    Magazzino = T.MagazzinoOrigine : Data = T.DataDDT : Elemento = T.CodiceElemento : TipoEl = T.TipoElemento
                    ChiaveDDT = ChiaveDoc : NumeroDDT = T.NumeroDDT : TipoDoc = TipoDDT.DDTTrasporto
                Case Else
                    Throw New Exception("er_DocPesiVolumiPallet_" & Documento)
            End Select
            Dim FMag As New FunzioniMagazzino(Login)
            Dim CausaleMag As FunzioniMagazzino.CausaliMovimentoMagazzino = FMag.RecuperaInformazioniCausaliMovimentoMagazzino(dbDataRead, Causale)
            ' An unknown reason code gives a record with a blank Codice, and that is treated as an
            ' error.
            If If(CausaleMag.Codice, "").Trim = "" Then Throw New Exception("er_RecuperaInformazioniCausaliMovimentoMagazzino_" & Causale)
            Dim Prodotto As FunzioniProdotti.Prodotto = New FunzioniProdotti(Login).PrelevaProdotto(DBdata, DBdataTran, CodiceProdotto)
            ' The product's unit of measure goes with the quantity. The DDT date is passed only
            ' when a DDT key is set, and 0 otherwise.
            Dim Chiave As Integer = FMag.InserisciMovimentoMagazzino(DBdata, DBdataTran, Magazzino, CodiceProdotto, CausaleMag, Prodotto.UnitaMisura, Quantita, 0, Data, TipoEl, Elemento, 0, 0,
                ChiaveDDT, 0, NumeroDDT, If(ChiaveDDT > 0, Data, 0), TipoDoc, 0, 0, "", 0, TipoOrdine.Nessuno, 0, 0, TipoFattura.Nessuno, "", 0, "", 0, 0, "", 0, 0, 0, 0, "", "", "", 0)
            ' A key of 0 or below from the movement insert is turned into an error, and the method
            ' returns -1.
            If Chiave <= 0 Then Throw New Exception("er_InserisciMovimentoMagazzino_" & CodiceProdotto)
            Return Chiave
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

End Class

Partial Public Class FunzioniPackingList

    'Packing list da DDT di vendita: testata dal DDT, una riga per riga DDT (prodotti con peso), note dell'intestatario; restituisce la chiave, -1 su errore.
    Public Function CreaPackingListDaDDT(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveDDT As Integer) As Integer
        Try
            Dim FDDT As New FunzioniDDTVendita(Login)
            Dim T As FunzioniDDTVendita.TestataDDTVendita = FDDT.RecuperaTestataDDTVendita(DBdata, DBdataTran, ChiaveDDT)
            If T.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataDDTVendita_" & ChiaveDDT)
            Dim NumeroDaUtilizzare As ArrayList = Nothing
            ' The number is computed for the PKLIST reason on the DDT date. NumeroDaUtilizzare is
            ' passed on to SettaContatoreNumeroPackingList once the header exists.
            Dim Numero As String = New FunzioniPegasoWeb(Login).calcolaNumDoc(DBdata, DBdataTran, "PKLIST", FunzioniAnagrafiche.TipoCausale.Nessuno, "", "", T.DataDDT, "", 0, "", "", NumeroDaUtilizzare, True, False)
            ' Appending an empty string lets a Nothing result count as blank instead of throwing.
            If (Numero & "").Trim = "" Then Throw New Exception("ER_calcolaNumDoc_PKLIST")
            Dim Chiave As Integer = InserisciTestataPackingList(DBdata, DBdataTran, Numero, T.DataDDT, 0, "", 0, TipoDDT.Vendita, ChiaveDDT, T.NumeroDDT, T.DataDDT,
                                                                T.IntestatarioOriginale, T.ClienteFatturazione, T.IndirizzoAlternativo)
            If Chiave <= 0 Then Throw New Exception("er_InserisciTestataPackingList")
            ' The counter year is the first four digits of the DDT date, read as an integer in
            ' yyyyMMdd form.
            If Not SettaContatoreNumeroPackingList(DBdata, DBdataTran, Numero, CInt(T.DataDDT.ToString.Substring(0, 4)), NumeroDaUtilizzare) Then Throw New Exception("ER_SettaContatoreNumeroPackingList")
            If Not InserisciNoteTestataDaElemento(DBdata, DBdataTran, Chiave, T.IntestatarioOriginale, CStr(ChiaveDDT)) Then Throw New Exception("er_InserisciNoteTestataDaElemento_" & T.IntestatarioOriginale)
            Dim FProd As New FunzioniProdotti(Login)
            ' Collo counts product rows only, so they get package numbers 1, 2, 3. Other rows
            ' reuse the last number, or 0 before the first product.
            Dim Collo As Integer = 0
            For Each Riga As FunzioniDDTVendita.RigaDDT In FDDT.RecuperaRigheDDTVendita(DBdata, DBdataTran, ChiaveDDT, "", False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
                Dim Peso As Decimal = 0
                If Riga.TipoRiga = TipoRigaCicloAttivo.Prodotto Then
                    Dim P As FunzioniProdotti.Prodotto = FProd.PrelevaProdotto(DBdata, DBdataTran, Riga.Prodotto)
                    ' The weight is the quantity times the product's unit weight after
                    ' ConversionePesoProdotti. For example, 10 units at a converted 2.5 give 25,
                    ' stored as both net and gross with unit "KG".
                    Peso = Riga.Quantita * Utility.ConversionePesoProdotti(DBdata, P.UnitaMisuraPeso, P.Peso)
                    Collo += 1
                End If
                ' Non-product rows are still written, with zero weight. Both ends of the package
                ' range are set to Collo.
                If InserisciRigaPackingList(DBdata, DBdataTran, Chiave, 0, 0, TipoDDT.Vendita, ChiaveDDT, Riga.Chiave, Riga.Prodotto, Riga.TipoRiga, Riga.Quantita, 0, 0, "", 0, "", "", 0,
                                            Collo, Collo, Riga.Quantita, "KG", Peso, Peso, 0, 0, 0, "", 0, , , , , , , Riga.DescrizioneProdotto) <= 0 Then Throw New Exception("er_InserisciRigaPackingList_" & Riga.Chiave)
            Next
            ' The header totals are rebuilt from the rows just written, so the package total
            ' equals the highest Collo.
            If Not AggiornaTestataPackingList(DBdata, DBdataTran, Chiave) Then Throw New Exception("er_AggiornaTestataPackingList")
            Return Chiave
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Writes already made stay in the caller's transaction, and the caller must roll them
            ' back on -1.
            Return -1
        End Try
    End Function

End Class
