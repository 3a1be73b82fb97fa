' Reads proforma invoice headers linked to a delivery note (DDT) and creates new proforma
' invoices, either from given header data or by copying an existing invoice's lines, all over
' ODBC. Each public entry point that takes no connection opens its own, adds a transaction when it
' writes, and hands off to an overload that takes an open connection and optional transaction. A
' write is committed only when a positive key comes back; otherwise it is rolled back and -1 is
' returned. Errors are logged through Utility.LogRecord with Login.Utente and returned as Nothing
' or -1 rather than thrown. Login supplies the connection string, company and user, so Login and
' Utility must be set before any call.
Imports System.Data.Odbc

Partial Public Class FunzioniFattureProforma
    ''' <summary>
    ''' Holds the connection string (DBAziendaString), the company code used to filter rows
    ''' (Azienda) and the user written with each logged error (Utente).
    ''' </summary>
    Private Login As TelnoVan.TelnoVan.StrutturaLogin
    Private Utility As TelnoVan.TelnoVan

    ''' <summary>
    ''' Opens a private connection with no transaction and delegates to the transactional overload,
    ''' passing Nothing as the transaction. It returns Nothing on failure; when no row matches it
    ''' returns an empty header object instead.
    ''' </summary>
    Public Function RecuperaTestataFatturaProformaDaChiaveDDT(ByVal TipoDDT As TelnoVan.TelnoVan.TipoDDT, ByVal ChiaveDDT As Integer) As TestataFatturaProforma
        'Dichiarazione variabili
        Dim DBdata As New OdbcConnection

        Try
            'Apro DB
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            'Eseguo la query
            Dim TestataFatturaProforma As TestataFatturaProforma = RecuperaTestataFatturaProformaDaChiaveDDT(DBdata, Nothing, TipoDDT, ChiaveDDT)

            'Chiudo DB
            DBdata.Close()

            Return TestataFatturaProforma
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            ' Reached after an exception as well, so the connection is closed even if the query
            ' failed before the explicit Close.
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Uses the caller's already open connection outside any transaction. The caller keeps
    ''' ownership of the connection and must close it.
    ''' </summary>
    Public Function RecuperaTestataFatturaProformaDaChiaveDDT(ByRef DBdata As OdbcConnection, ByVal TipoDDT As TelnoVan.TelnoVan.TipoDDT, ByVal ChiaveDDT As Integer) As TestataFatturaProforma
        Try
            Return RecuperaTestataFatturaProformaDaChiaveDDT(DBdata, Nothing, TipoDDT, ChiaveDDT)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function RecuperaTestataFatturaProformaDaChiaveDDT(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal TipoDDT As TelnoVan.TelnoVan.TipoDDT, ByVal ChiaveDDT As Integer) As TestataFatturaProforma
        Try

            'Dichiarazione variabili
            Dim TestataFatturaProforma As New TestataFatturaProforma
            Dim SQL As String

            'Eseguo la Query
            SQL = "SELECT * FROM dt_fatpro_head WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) "
            SQL &= " AND TIPODDT = " & TipoDDT & " AND CHIAVEDDT=" & ChiaveDDT

            Dim Cmd As OdbcCommand = Nothing
            'Controllo se sto usando una transizione esistente
            If Not DBdataTran Is Nothing Then
                Cmd = New OdbcCommand(SQL, DBdata, DBdataTran)
            Else
                Cmd = New OdbcCommand(SQL, DBdata)
            End If
            ' Appending "" turns a Nothing company code into an empty string, so the parameter is
            ' never null.
            Cmd.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            Dim objAdapter1 As New OdbcDataAdapter(Cmd)
            Dim objTable1 As New DataTable
            objAdapter1.Fill(objTable1)

            ' If several rows match, each one overwrites the previous result and the last row
            ' returned wins. With zero rows the freshly created empty header is returned, not
            ' Nothing.
            For Each objTmpRow As DataRow In objTable1.Rows()
                TestataFatturaProforma = RiempiStrutturaTestataFatturaProforma(objTmpRow)
            Next

            Return TestataFatturaProforma

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens two connections: DBdataRead, outside the transaction, for master-data lookups, and
    ''' DBdata, inside the transaction, for every insert and update. It returns the new header key,
    ''' or -1 after rolling back.
    ''' </summary>
    Public Function CopiaFatturaProforma(ByVal KeyOrigine As Integer, ByVal NumeroFattura As String, ByVal DataFattura As Integer, ByVal CodiceIntestatario As String, ByVal IndirizzoAlternativo As String, ByVal CausaleVendita As String, ByVal ModalitaPagamento As String, ByVal Valuta As String, ByVal Cambio As Decimal, ByVal AspettoEsterioreDeiBeni1 As String, ByVal AspettoEsterioreDeiBeni2 As String, ByVal ModalitaConsegna As String, ByVal ModalitaSpedizione As String, ByVal Vettore As String, ByVal Vettore2 As String, ByVal ContattoRifFatturazione As Integer, ByVal ContattoRifSpedizione As Integer, ByVal EsenzioneIva As Integer, ByVal BancaAppoggio As String, ByVal OrigineMerce As String, ByVal ScontoPagamento As Decimal, ByVal BancaCliente As String, ByVal TempiConsegna As String, ByVal KAllestimento As Integer, ByVal TrasfNoteFondoAll As Boolean, ByVal DataDecorrenzaPag As Integer) As Integer
        'Dichiarazione variabili
        Dim DBdata As New OdbcConnection
        Dim DBdataRead As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            'Apro DB
            DBdataRead.ConnectionString = Login.DBAziendaString
            DBdataRead.Open()
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            'Apro Transizione
            DBdataTran = DBdata.BeginTransaction()

            'Aggiungo record
            Dim Chiave As Integer = CopiaFatturaProforma(DBdata, DBdataTran, DBdataRead, KeyOrigine, NumeroFattura, DataFattura, CodiceIntestatario, IndirizzoAlternativo, CausaleVendita, ModalitaPagamento, Valuta, Cambio, AspettoEsterioreDeiBeni1, AspettoEsterioreDeiBeni2, ModalitaConsegna, ModalitaSpedizione, Vettore, Vettore2, ContattoRifFatturazione, ContattoRifSpedizione, EsenzioneIva, BancaAppoggio, OrigineMerce, ScontoPagamento, BancaCliente, TempiConsegna, KAllestimento, TrasfNoteFondoAll, DataDecorrenzaPag)
            ' The inner copy already logs its own error and returns -1, so this throw only moves
            ' control to the rollback branch.
            If Chiave <= 0 Then Throw New Exception("er_CopiaFatturaProforma")

            ' Commit must come before Close. Closing first would leave the transaction uncommitted
            ' and lose the new invoice.
            DBdataTran.Commit()
            DBdata.Close()
            DBdataRead.Close()

            Return Chiave

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' DBdataTran is still Nothing when opening either connection failed, so there is
            ' nothing to roll back in that case.
            If Not DBdataTran Is Nothing Then
                DBdataTran.Rollback()
            End If
            Return -1
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
            If DBdataRead.State <> ConnectionState.Closed Then
                DBdataRead.Close()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Copia il documento di fattura proforma dato come origine su quello passato come parametri
    ''' </summary>
    Public Function CopiaFatturaProforma(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef DBdataread As OdbcConnection, ByVal KeyOrigine As Integer, ByVal NumeroFattura As String, ByVal DataFattura As Integer, ByVal CodiceIntestatario As String, ByVal IndirizzoAlternativo As String, ByVal CausaleVendita As String, ByVal ModalitaPagamento As String, ByVal Valuta As String, ByVal Cambio As Decimal, ByVal AspettoEsterioreDeiBeni1 As String, ByVal AspettoEsterioreDeiBeni2 As String, ByVal ModalitaConsegna As String, ByVal ModalitaSpedizione As String, ByVal Vettore As String, ByVal Vettore2 As String, ByVal ContattoRifFatturazione As Integer, ByVal ContattoRifSpedizione As Integer, ByVal EsenzioneIva As Integer, ByVal BancaAppoggio As String, ByVal OrigineMerce As String, ByVal ScontoPagamento As Decimal, ByVal BancaCliente As String, ByVal TempiConsegna As String, ByVal KAllestimento As Integer, ByVal TrasfNoteFondoAll As Boolean, ByVal DataDecorrenzaPag As Integer) As Integer
        'Dichiarazione variabili
        Dim FunzioniElementi As FunzioniElementi
        Dim AnagraficaIntestatario As FunzioniElementi.AnagraficaElementi
        Dim ListaIndirizzoIntestatario As ArrayList
        Dim IntestatarioFatturazione As String
        Dim ChiaveTestataFatturaProforma As Integer

        Dim FunzioniAnagrafiche As FunzioniAnagrafiche
        Dim CausaleMagazzino As FunzioniAnagrafiche.CausaleVendita
        Dim TipoDoc As PWKernel.FunzioniDocumentale
        Dim TipoDoc_Testo As String
        Dim TipoDoc_TipoCausale As String
        Dim listahidden As System.Collections.Specialized.StringCollection

        Try
            'Recupero dati intestatario
            FunzioniElementi = New FunzioniElementi(Login)
            ' The holder record is read from the non-transactional connection. A blank code means
            ' the holder was not found, and the copy stops before anything is written.
            AnagraficaIntestatario = FunzioniElementi.PrelevaAnagraficaElementi(DBdataread, CodiceIntestatario, FunzioniElementi.ModalitaRecuperoindirizzi.RecuperaDefault, False, False, False, False, False)
            If (AnagraficaIntestatario.Codice & "").Trim = "" Then Throw New Exception("er_Intestatario")
            ListaIndirizzoIntestatario = AnagraficaIntestatario.Indirizzi
            If ListaIndirizzoIntestatario.Count > 0 Then
                ' For example, if IndirizzoAlternativo is "A01" and the holder's first address
                ' code is also "A01", the value is cleared. The header then stores no alternative
                ' address when it would only repeat the holder's first one.
                If (IndirizzoAlternativo & "").Trim = (ListaIndirizzoIntestatario(0).Codice & "").trim Then
                    'Se l'indirizzo alternativo coincide con il primo indirizzo dell'intestatario, 
                    'indirizzo alternativo=''
                    IndirizzoAlternativo = ""
                End If
            End If
            IntestatarioFatturazione = AnagraficaIntestatario.ClienteFatturazione
            ' VB string equality treats Nothing as "", so a missing or empty billing customer both
            ' fall back to the holder's own code.
            If IntestatarioFatturazione = "" Then
                IntestatarioFatturazione = AnagraficaIntestatario.Codice
            End If

            'Insserisco la testata nuova
            ChiaveTestataFatturaProforma = InserisciTestataFatturaProforma_Dati(DBdata, DBdataTran, NumeroFattura, DataFattura, CodiceIntestatario, IntestatarioFatturazione, IndirizzoAlternativo, CausaleVendita, ModalitaPagamento, Valuta, Cambio, AspettoEsterioreDeiBeni1, AspettoEsterioreDeiBeni2, ModalitaConsegna, ModalitaSpedizione, Vettore, Vettore2, ContattoRifFatturazione, ContattoRifSpedizione, EsenzioneIva, BancaAppoggio, OrigineMerce, ScontoPagamento, BancaCliente, TempiConsegna, DataDecorrenzaPag, 0, 0)
            ' Every later note and row insert needs this key, so a non-positive key aborts before
            ' any of them run.
            If ChiaveTestataFatturaProforma <= 0 Then Throw New Exception("er_InserisciTestataFatturaProforma_Dati")

            'Recupero tipo doc legato alla causale di questa fattura
            FunzioniAnagrafiche = New FunzioniAnagrafiche(Login)
            CausaleMagazzino = FunzioniAnagrafiche.RecuperaCausaleVendita(DBdataread, CausaleVendita)
            ' The sales reason must exist and must map to a document type for "FATPRO".
            ' TipoDoc_Testo is only checked here for being non-empty; the note filter below uses
            ' TipoDoc_TipoCausale instead.
            If CausaleMagazzino.Codice = "" Then Throw New Exception("er_RecuperaCausaleVendita_" & CausaleVendita)
            TipoDoc = New PWKernel.FunzioniDocumentale(Login)
            TipoDoc_Testo = TipoDoc.RecuperaTipoDoc_DaCausale(DBdataread, "FATPRO", FunzioniAnagrafiche.TipoCausale.Vendita, CausaleMagazzino.TipoCausale, CausaleMagazzino.Codice)
            If TipoDoc_Testo Is Nothing OrElse TipoDoc_Testo = "" Then Throw New Exception("Er_RecuperaTipoDoc_DaCausale_FATPRO_" & CausaleVendita)
            TipoDoc_TipoCausale = "FATTURAPROFORMA"

            'Recupero le note da inserire nella riga: AREA "FONDO", non dello scadenziario, commerciali e di utente
            listahidden = New System.Collections.Specialized.StringCollection
            ' This condition text is passed to RecuperaNote in the StringCollection, restricting
            ' which holder notes are returned by their ARGOMENTONOTA value.
            listahidden.Add("ARGOMENTONOTA IN ('','SO')")
            ' ListaIndirizzoIntestatario is reused here and from now on holds Nota objects, not
            ' addresses.
            ListaIndirizzoIntestatario = FunzioniElementi.RecuperaNote(DBdataread, AnagraficaIntestatario.Codice, FunzioniCommenti.NoteDaRecuperare.Tutte, FunzioniCommenti.ModalitaRestituzioneNota.TextBox, listahidden)
            If ListaIndirizzoIntestatario.Count > 0 Then
                For Each objNota As FunzioniCommenti.Nota In ListaIndirizzoIntestatario
                    'Verifico se la nota è commerciale o no
                    Dim TipoNotaTmp As FunzioniCommenti.TipoNota = FunzioniCommenti.TipoNota.RiportataDaElemento
                    If objNota.CampiCodice("TIPONOTA") = FunzioniCommenti.TipoNota.Commerciale Then
                        TipoNotaTmp = FunzioniCommenti.TipoNota.Commerciale
                    End If

                    'Riporto le note se sono tutte commerciali o se sono indicati dei tipi del documento
                    If TipoNotaTmp = FunzioniCommenti.TipoNota.Commerciale OrElse ((objNota.CampiCodice("TIPIDOCUMENTO") & "").trim <> "" AndAlso objNota.CampiCodice("TIPIDOCUMENTO").ToString.IndexOf(TipoDoc_TipoCausale) <> -1) Then
                        'Inserisco la nota 
                        If InserisciNotaTestataFatturaProforma(DBdata, DBdataTran, ChiaveTestataFatturaProforma, objNota.CCForm, "FONDO", True, objNota.CampiCodice("ARGOMENTONOTA"), objNota.CampiCodice("DATASCADENZA"), TipoNotaTmp, False) = False Then Throw New Exception("er_InserisciNotaTestataFatturaProforma")
                    End If
                Next
            End If

            'Inserisco le note provenienti dall'Allestimento, solo se indicate da parametro
            If KAllestimento > 0 AndAlso TrasfNoteFondoAll Then
                Dim FunzioniAllestimentiVendita As New FunzioniAllestimentiVendita(Login)
                ListaIndirizzoIntestatario = FunzioniAllestimentiVendita.RecuperaNoteTestataAllestimentoVendita(DBdata, DBdataTran, KAllestimento, FunzioniCommenti.ModalitaRestituzioneNota.TextBox, FunzioniCommenti.NoteDaRecuperare.Tutte)
                For Each objNota As FunzioniCommenti.Nota In ListaIndirizzoIntestatario
                    ' Only notes whose POSIZIONE trims to "FONDO" in any letter case and whose
                    ' ALLESTIMENTO flag trims to "true" in any case are copied. Each is stored as
                    ' a user note in the FONDO area.
                    If (objNota.CampiCodice("POSIZIONE") & "").ToString.Trim.ToUpper = "FONDO" AndAlso (objNota.CampiCodice("ALLESTIMENTO") & "").ToString.Trim.ToLower = "true" Then
                        'Inserisco la nota 
                        If InserisciNotaTestataFatturaProforma(DBdata, DBdataTran, ChiaveTestataFatturaProforma, objNota.CCForm, "FONDO", True, objNota.CampiCodice("ARGOMENTONOTA"), objNota.CampiCodice("DATASCADENZA"), FunzioniCommenti.TipoNota.Utente, False) = False Then Throw New Exception("er_InserisciNotaTestataFatturaProformaDaAllestimento")
                    End If
                Next
            End If

            'Copio le righe del documento
            Dim RigheFatturaProforma As ArrayList = RecuperaRigheFatturaProforma(DBdata, DBdataTran, KeyOrigine, "", True, FunzioniCommenti.ModalitaRestituzioneNota.Html, "")
            If Not RigheFatturaProforma Is Nothing AndAlso RigheFatturaProforma IsNot DBNull.Value AndAlso RigheFatturaProforma.Count > 0 Then
                For Each ObjRiga As RigaFatturaProforma In RigheFatturaProforma
                    ' One failed row insert throws, so the copy becomes all-or-nothing once the
                    ' caller rolls back. The source row key in the message identifies the row that
                    ' failed.
                    If InserisciRigaFatturaProforma(DBdata, DBdataTran, DBdataread, ChiaveTestataFatturaProforma, NumeroFattura, DataFattura, "0", "0", ObjRiga.CausaleVendita, CodiceIntestatario, IntestatarioFatturazione, Valuta, Cambio, ObjRiga.DataConsegnaRichiesta, ObjRiga.TipoProdotto, ObjRiga.TipoRiga, ObjRiga.Prodotto, ObjRiga.UnitaMisura, ObjRiga.Quantita, ObjRiga.Prezzo, ObjRiga.Sconto1, ObjRiga.Sconto2, ObjRiga.Sconto3, ObjRiga.Sconto4, ObjRiga.Sconto5, ObjRiga.Sconto6, ObjRiga.Sconto7, ObjRiga.Sconto8, ObjRiga.Sconto9, ObjRiga.ScontoNC, "", 0, ObjRiga.CodiceIva, ObjRiga.Peso, ObjRiga.Colli, "", False, ObjRiga.Omaggio, False, True, ObjRiga.DescrizioneProdotto, ObjRiga.Consorzio, ObjRiga.Associazione, ObjRiga.AreaManager, False, ObjRiga.UMVendita, ObjRiga.QuantitaVendita, ObjRiga.PrezzoVendita, 0, 0, ScontoPagamento, ObjRiga.MadeIn, ObjRiga.OriPrefEu) <= 0 Then Throw New Exception("er_InserisciRiga_Proforma_" & ObjRiga.Chiave)
                Next
            End If

            'Aggiorno testata
            If Not AggiornaTestataFatturaProforma(DBdata, DBdataTran, ChiaveTestataFatturaProforma, True, True) Then Throw New Exception("er_AggiornaTestataFatturaProforma_" & ChiaveTestataFatturaProforma)
            Return ChiaveTestataFatturaProforma

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Opens one connection with a transaction and delegates to the overload that takes them,
    ''' passing the order, offer and DDT links through unchanged. It commits only when that overload
    ''' returns a positive key and returns -1 otherwise.
    ''' </summary>
    Public Function CreaTestataFatturaProforma(ByVal NumeroFattura As String, ByVal DataFattura As Integer, ByVal CodiceIntestatario As String, ByVal IndirizzoAlternativo As String, ByVal CausaleVendita As String, ByVal ModalitaPagamento As String, ByVal Valuta As String, ByVal Cambio As Decimal, ByVal AspettoEsterioreDeiBeni1 As String, ByVal AspettoEsterioreDeiBeni2 As String, ByVal ModalitaConsegna As String, ByVal ModalitaSpedizione As String, ByVal Vettore As String, ByVal Vettore2 As String, ByVal ContattoRifFatturazione As Integer, ByVal ContattoRifSpedizione As Integer, ByVal EsenzioneIva As Integer, ByVal BancaAppoggio As String, ByVal OrigineMerce As String, ByVal ScontoPagamento As Decimal, ByVal BancaCliente As String, ByVal TempiConsegna As String, ByVal KAllestimento As Integer, ByVal TrasfNoteFondoAll As Boolean, ByVal DataDecorrenzaPag As Integer, ByVal KOrdineVendita As Integer, ByVal KOffertaVendita As Integer, ByVal TipoDDT As TelnoVan.TelnoVan.TipoDDT, ByVal ChiaveDDT As Integer) As Integer
        'Dichiarazione variabili
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            'Apro DB
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            'Apro Transizione
            DBdataTran = DBdata.BeginTransaction()

            'Aggiungo record
            Dim ChiaveTestataFatturaProforma As Integer = CreaTestataFatturaProforma(DBdata, DBdataTran, NumeroFattura, DataFattura, CodiceIntestatario, IndirizzoAlternativo, CausaleVendita, ModalitaPagamento, Valuta, Cambio, AspettoEsterioreDeiBeni1, AspettoEsterioreDeiBeni2, ModalitaConsegna, ModalitaSpedizione, Vettore, Vettore2, ContattoRifFatturazione, ContattoRifSpedizione, EsenzioneIva, BancaAppoggio, OrigineMerce, ScontoPagamento, BancaCliente, TempiConsegna, KAllestimento, TrasfNoteFondoAll, DataDecorrenzaPag, KOrdineVendita, KOffertaVendita, TipoDDT, ChiaveDDT)
            ' A non-positive key is treated as failure, and the throw routes control to the
            ' rollback below.
            If ChiaveTestataFatturaProforma <= 0 Then Throw New Exception("er_CreaTestataFatturaProforma")

            DBdataTran.Commit()
            DBdata.Close()
            Return ChiaveTestataFatturaProforma

        Catch ex As Exception
            ' The rollback runs before the error is logged. DBdataTran is Nothing only if opening
            ' the connection or starting the transaction failed.
            If Not DBdataTran Is Nothing Then
                DBdataTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function


End Class
