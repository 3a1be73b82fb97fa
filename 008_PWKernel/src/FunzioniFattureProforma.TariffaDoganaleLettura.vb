' Reads and updates proforma invoice data over ODBC. It marks an invoice as prepared, re-derives
' row VAT codes from exemption declarations, reads customs tariff rows and starts the customs
' tariff recalculation. Most methods work inside the caller's connection and transaction. On error
' they log through Utility.LogRecord and return False or Nothing instead of throwing, so callers
' must check the result and decide whether to commit or roll back. The overloads without a
' transaction open their own connection from Login.DBAziendaString and close it in Finally. Audit
' columns PWUTENTE and PWPROGRAMMA come from Login, with an empty string when the value is
' Nothing.
Imports System.Data.Odbc

Partial Public Class FunzioniFattureProforma

#Region "Fatture Proforma"
    ''' <summary>
    ''' Marks one proforma header as prepared by the given user on the given date and clears its
    ''' printed flag, so it must be printed again. It succeeds only when exactly one header row with
    ''' that key is updated. Commit and rollback are left to the owner of DBdataTran.
    ''' </summary>
    Public Function ModificaPreparazioneFatturaProforma(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveFattura As Integer, ByVal Utente As String, ByVal Data As Integer) As Boolean
        Try

            Dim SQLString As String

            ' CHIAVE and PREPARATODATA are concatenated into the SQL as numbers; only the text
            ' values go through ? parameters.
            SQLString = "UPDATE dt_fatpro_head SET"
            'dati PW
            SQLString += " PWDATA=CURRENT_TIMESTAMP,"
            SQLString += " PWUTENTE=?,"
            SQLString += " PWPROGRAMMA=?,"
            SQLString += " STAMPATO='false',"
            SQLString += " PREPARATOUSER=?,"
            SQLString += " PREPARATODATA=" & CStr(Data)
            SQLString += " WHERE CHIAVE=" & ChiaveFattura

            Dim SQLCommand As OdbcCommand = New OdbcCommand(SQLString, DBdata, DBdataTran)
            ' ODBC binds ? markers by position, not by name, so these three parameters must be
            ' added in the same order as PWUTENTE, PWPROGRAMMA and PREPARATOUSER appear in the
            ' SQL.
            SQLCommand.Parameters.AddWithValue("PWUTENTE", If(Login.Utente, ""))
            SQLCommand.Parameters.AddWithValue("PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))
            SQLCommand.Parameters.AddWithValue("PREPARATOUSER", If(Utente, ""))

            Dim NumRec As Integer = SQLCommand.ExecuteNonQuery()

            ' Zero rows means no header has that key. Converting that into an exception makes the
            ' method return False instead of reporting success.
            If NumRec <> 1 Then
                Throw New Exception("er_ModificaPreparazioneFatturaProforma_" & ChiaveFattura)
            End If

            Return True

        Catch ex As Exception
            ' The error is only logged here; the caller must roll back its own transaction when it
            ' gets False.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Chooses the exemption declaration that applies to the invoice's billing customer, date,
    ''' company-currency total and sales causale. It then either stores that declaration on the
    ''' header or recomputes the row VAT codes through the four-argument overload.
    ''' </summary>
    Public Function RicalcolaEsenzioneIVAFatturaProforma(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveFattura As Integer) As Boolean
        Try

            Dim ClsElemento As New PWKernel.FunzioniElementi(Login)

            Dim TestataFattura As TestataFatturaProforma = RecuperaTestataFatturaProforma(DBdata, DBdataTran, ChiaveFattura)

            Dim kDichiarazioneEsenzione As Integer = 0
            ' The list can hold several declarations for the customer. Only the first one is used,
            ' and the ordering comes from RecuperaDichiarazioniEsenzioniDisponibili.
            Dim ListaDichiarazioni As ArrayList = ClsElemento.RecuperaDichiarazioniEsenzioniDisponibili(DBdata, DBdataTran, TestataFattura.ClienteFatturazione, TestataFattura.DataFattura, TestataFattura.TotaleValAzienda, TestataFattura.Causale, FunzioniAnagrafiche.TipoCausale.Vendita)
            For Each Dichiarazione As FunzioniElementi.DichiarazioneEsenzione In ListaDichiarazioni
                'Possono esserci più dichiarazioni di esenzione per cliente
                'Prende la prima gestita sempre (ordine DataFine)
                kDichiarazioneEsenzione = Dichiarazione.Codice
                Exit For
            Next
            ' The header is rewritten only when a declaration was found and the header's current
            ' EsenzioneIVA is zero or positive. Every other case goes to the row recalculation.
            If kDichiarazioneEsenzione > 0 AndAlso TestataFattura.EsenzioneIVA >= 0 Then
                ' Every header field is passed back exactly as it was read; only the exemption
                ' declaration is replaced with kDichiarazioneEsenzione. Colli and Pallet are
                ' converted to Integer for the call.
                If Not ModificaTestataFatturaProforma(DBdata, DBdataTran, TestataFattura.Chiave, TestataFattura.NumeroFattura, TestataFattura.DataFattura, TestataFattura.Causale, TestataFattura.Valuta, TestataFattura.Cambio, TestataFattura.IndirizzoAlternativo, TestataFattura.ModalitaPagamento, TestataFattura.AspettoEsterioreDeiBeni1, TestataFattura.AspettoEsterioreDeiBeni2, TestataFattura.ModalitaConsegna, TestataFattura.ModalitaSpedizione, TestataFattura.Vettore, TestataFattura.Vettore2, Convert.ToInt32(TestataFattura.Colli), Convert.ToInt32(TestataFattura.Pallet), TestataFattura.PesoNetto, TestataFattura.PesoLordo, TestataFattura.PesoPallet, TestataFattura.ContattoRifFatturazione, TestataFattura.ContattoRiFSpedizione, kDichiarazioneEsenzione, TestataFattura.BancaAppoggio, TestataFattura.OrigineMerce, TestataFattura.ScontoPagamento, TestataFattura.BancaCliente, TestataFattura.TempiConsegna, TestataFattura.DataDecorrenzaPag) Then
                    Throw New Exception("er_ModificaTestataFatturaProforma_" & TestataFattura.Chiave)
                End If
            Else
                ' With no declaration found, kDichiarazioneEsenzione is 0, so the overload
                ' recomputes each row's VAT from price lists. If a declaration was found but the
                ' header's EsenzioneIVA is negative, the positive code is passed and every row
                ' gets that declaration's VAT code.
                If Not RicalcolaEsenzioneIVAFatturaProforma(DBdata, DBdataTran, ChiaveFattura, kDichiarazioneEsenzione) Then
                    Throw New Exception("er_RicalcolaEsenzioneIVAFatturaProforma_" & ChiaveFattura)
                End If
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Sets CODICEIVA on the invoice rows and then refreshes the header through
    ''' AggiornaTestataFatturaProforma, so header totals follow the new row codes. A positive
    ''' EsenzioneIVA applies one declaration's VAT code to all rows. Zero or a negative value
    ''' resolves a code row by row.
    ''' </summary>
    Public Function RicalcolaEsenzioneIVAFatturaProforma(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveFattura As Integer, ByVal EsenzioneIVA As Integer) As Boolean
        Try

            Dim ClsElemento As New PWKernel.FunzioniElementi(Login)
            Dim ClsListini As New PWKernel.FunzioniListini(Login)

            If EsenzioneIVA > 0 Then
                'Nuova Gestione effettuata a seguito cambiamento dichiarazione esenzione tramite tabella disponibilità tra IVA e Dichiarazione di Esenzione alternativa

                Dim DichiarazioneEsenzione As FunzioniElementi.DichiarazioneEsenzione = ClsElemento.PrelevaDichiarazioneEsenzione(DBdata, DBdataTran, EsenzioneIVA)
                ' A Codice of 0 or less is treated as "declaration not found", and the whole
                ' recalculation fails before any row is touched.
                If Not (DichiarazioneEsenzione.Codice > 0) Then
                    Throw New Exception("ER_PrelevaDichiarazioneEsenzione_" & EsenzioneIVA)
                End If

                'Aggiorno la tabella righe
                Dim SQLString As String = "UPDATE dt_fatpro_rows"
                SQLString += " SET PWDATA=CURRENT_TIMESTAMP,"
                SQLString += " PWUTENTE=?,"
                SQLString += " PWPROGRAMMA=?,"
                SQLString += " CODICEIVA=?"
                ' This branch filters only by invoice key, so rows of every type get the
                ' declaration's code, unlike the per-row branch below.
                SQLString += " WHERE CHIAVEFATTURA=" & ChiaveFattura
                Dim SQLCommand As OdbcCommand = New OdbcCommand(SQLString, DBdata, DBdataTran)
                SQLCommand.Parameters.AddWithValue("PWUTENTE", If(Login.Utente, ""))
                SQLCommand.Parameters.AddWithValue("PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))
                SQLCommand.Parameters.AddWithValue("CODICEIVA", (DichiarazioneEsenzione.AssoggettamentoFiscale & "").Trim)

                Dim NumRec As Integer = SQLCommand.ExecuteNonQuery()
                ' Any count, including zero for an invoice with no rows, is accepted here, because
                ' the number of rows is not known in advance.
                If Not NumRec >= 0 Then
                    Throw New Exception("er_RicalcolaEsenzioneIVAFatturaProforma_" & ChiaveFattura)
                End If

            Else
                ' Builds a comma-separated list of the integer values of the four row types, in
                ' the form "n1,n2,n3,n4", so only those rows are loaded. Other row types keep
                ' their current VAT code.
                Dim TipoRig As String = (CType(TelnoVan.TelnoVan.TipoRigaCicloAttivo.Articoli, Integer)).ToString & "," & _
                    (CType(TelnoVan.TelnoVan.TipoRigaCicloAttivo.NoteStraordinarie, Integer)).ToString & "," & _
                    (CType(TelnoVan.TelnoVan.TipoRigaCicloAttivo.Abbuoni, Integer)).ToString & "," & _
                    (CType(TelnoVan.TelnoVan.TipoRigaCicloAttivo.Bolli, Integer)).ToString

                'Recupero le righe fattura per riga
                Dim ArrayRighe As ArrayList = RecuperaRigheFatturaProforma(DBdata, DBdataTran, ChiaveFattura, "", False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox, TipoRig)
                For Each RigaDati As RigaFatturaProforma In ArrayRighe
                    Dim AssoggettamentoIva As New FunzioniAnagrafiche.AssoggettamentoFiscale
                    Dim ProdottoArticolo As String = ""
                    Dim ProdottoNota As String = ""
                    ' Article rows pass their product as an article code and allowance rows pass
                    ' it as a note code. Extraordinary-note and stamp rows pass both as empty
                    ' strings.
                    Select Case RigaDati.TipoRiga
                        Case TelnoVan.TelnoVan.TipoRigaCicloAttivo.Articoli
                            ProdottoArticolo = RigaDati.Prodotto
                        Case TelnoVan.TelnoVan.TipoRigaCicloAttivo.Abbuoni
                            ProdottoNota = RigaDati.Prodotto
                    End Select
                    ' EsenzioneIVA is 0 or negative on this path. The result also depends on the
                    ' billing customer, the free-goods flag and the sales causale.
                    AssoggettamentoIva = ClsListini.RecuperaAssoggettamentoIva(DBdata, DBdataTran, RigaDati.ClienteFatturazione, ProdottoArticolo, ProdottoNota, EsenzioneIVA, RigaDati.Omaggio, FunzioniAnagrafiche.TipoCausale.Vendita)
                    Dim CodiceAssoggettamentoFiscale As String = (AssoggettamentoIva.Codice & "").Trim()
                    ' An empty code means no VAT treatment could be resolved for the row. The
                    ' whole recalculation then fails instead of leaving a blank VAT code.
                    If CodiceAssoggettamentoFiscale = "" Then
                        Throw New Exception("er_NO_IVA")
                    End If

                    'Aggiorno la tabella righe
                    Dim SQLString As String = "UPDATE dt_fatpro_rows"
                    SQLString += " SET PWDATA=CURRENT_TIMESTAMP,"
                    SQLString += " PWUTENTE=?,"
                    SQLString += " PWPROGRAMMA=?,"
                    SQLString += " CODICEIVA=?"
                    SQLString += " WHERE CHIAVE=" & RigaDati.Chiave
                    Dim SQLCommand As OdbcCommand = New OdbcCommand(SQLString, DBdata, DBdataTran)
                    SQLCommand.Parameters.AddWithValue("PWUTENTE", If(Login.Utente, ""))
                    SQLCommand.Parameters.AddWithValue("PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))
                    SQLCommand.Parameters.AddWithValue("CODICEIVA", CodiceAssoggettamentoFiscale)

                    Dim NumRec As Integer = SQLCommand.ExecuteNonQuery()
                    ' Each row is updated by its own key, so anything other than one affected row
                    ' means the row disappeared after it was read.
                    If NumRec <> 1 Then
                        Throw New Exception("er_RicalcolaEsenzioneIVAFatturaProforma_Riga_" & RigaDati.Chiave)
                    End If
                Next
            End If

            'Aggiorno la testata
            If Not AggiornaTestataFatturaProforma(DBdata, DBdataTran, ChiaveFattura, True, False) Then
                Throw New Exception("er_AggiornaTestataFatturaProforma_" & ChiaveFattura)
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region

#Region "Tariffe Doganali"
    ''' <summary>
    ''' Copies the columns of the current DataRow into a tariff structure. Current is Object, so
    ''' each name lookup is resolved at run time. A missing column or a failed conversion is logged,
    ''' and the method returns Nothing instead of a partly filled structure.
    ''' </summary>
    Private Function RiempiStrutturaTariffaDoganaleFtPro(ByVal RigheDati As IEnumerator) As TariffaDoganaleFtPro
        Try
            Return New TariffaDoganaleFtPro With {.Chiave = RigheDati.Current("CHIAVE"),
                                                  .ChiaveFattura = RigheDati.Current("CHIAVEFATTURA"),
                                                  .CodiceTariffa = RigheDati.Current("CODICETARIFFA"),
                                                  .Qta = RigheDati.Current("QTA"),
                                                  .PesoNetto = RigheDati.Current("PESONETTO"),
                                                  .PesoLordo = RigheDati.Current("PESOLORDO"),
                                                  .ValoreMerc = RigheDati.Current("VALOREMERC"),
                                                  .ValoreAgg = RigheDati.Current("VALOREAGG"),
                                                  .VaTot = RigheDati.Current("VATOT"),
                                                  .Valuta = RigheDati.Current("VALUTA"),
                                                  .Cambio = RigheDati.Current("CAMBIO"),
                                                  .ValoreMercVA = RigheDati.Current("VALOREMERCVA"),
                                                  .ValoreAggVa = RigheDati.Current("VALOREAGGVA"),
                                                  .VaTotVA = RigheDati.Current("VATOTVA"),
                                                  .MadeIn = RigheDati.Current("MADEIN")}
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens a private connection, reads the tariff without a transaction and closes the
    ''' connection. The Finally block closes it even when the read throws.
    ''' </summary>
    Public Function RecuperaTariffaDoganaleFtPro(ByVal Chiave As Integer) As TariffaDoganaleFtPro
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim Tariffa As TariffaDoganaleFtPro
            Dim DBdataTran As OdbcTransaction = Nothing

            Tariffa = RecuperaTariffaDoganaleFtPro(DBdata, DBdataTran, Chiave)

            DBdata.Close()

            Return Tariffa

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Uses the caller's open connection with no transaction by passing Nothing to the full
    ''' overload.
    ''' </summary>
    Public Function RecuperaTariffaDoganaleFtPro(ByRef DBdata As OdbcConnection, ByVal Chiave As Integer) As TariffaDoganaleFtPro
        Try

            Dim DBdataTran As OdbcTransaction = Nothing

            Return RecuperaTariffaDoganaleFtPro(DBdata, DBdataTran, Chiave)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Reads one customs tariff row by its key. If no row matches, the freshly constructed empty
    ''' TariffaDoganaleFtPro is returned, not Nothing. Nothing is returned only when an error
    ''' occurs.
    ''' </summary>
    Public Function RecuperaTariffaDoganaleFtPro(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer) As TariffaDoganaleFtPro
        Try
            Dim Tariffa As New TariffaDoganaleFtPro

            Dim SQLString As String = "SELECT * FROM dt_fatpro_tarif WHERE CHIAVE=" & Chiave
            Dim SQLCommand As OdbcCommand = Nothing
            ' The command joins the transaction only when one is given, so the same method works
            ' both inside and outside a transaction.
            If DBdataTran Is Nothing Then
                SQLCommand = New OdbcCommand(SQLString, DBdata)
            Else
                SQLCommand = New OdbcCommand(SQLString, DBdata, DBdataTran)
            End If
            Dim SqlDaDati As New OdbcDataAdapter(SQLCommand)
            Dim DatiDati As New DataTable
            SqlDaDati.Fill(DatiDati)

            Dim MyRigaTariffa As IEnumerator
            MyRigaTariffa = DatiDati.Rows.GetEnumerator()
            ' CHIAVE should match at most one row. If several matched, each pass overwrites
            ' Tariffa and the last row read is returned.
            While MyRigaTariffa.MoveNext
                Tariffa = RiempiStrutturaTariffaDoganaleFtPro(MyRigaTariffa)
            End While

            Return Tariffa

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection, loads the tariff rows of one invoice and always closes the
    ''' connection in Finally.
    ''' </summary>
    Public Function RecuperaRigheTariffaDaKFattura(ByVal KFattura As Integer) As ArrayList
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim Tariffa As ArrayList
            Dim DBdataTran As OdbcTransaction = Nothing

            Tariffa = RecuperaRigheTariffaDaKFattura(DBdata, DBdataTran, KFattura)

            DBdata.Close()

            Return Tariffa

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Runs on the caller's connection without a transaction.
    ''' </summary>
    Public Function RecuperaRigheTariffaDaKFattura(ByRef DBdata As OdbcConnection, ByVal KFattura As Integer) As ArrayList
        Try
            Dim Tariffa As ArrayList
            Dim DBdataTran As OdbcTransaction = Nothing

            Tariffa = RecuperaRigheTariffaDaKFattura(DBdata, DBdataTran, KFattura)

            Return Tariffa

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns every active tariff row of the invoice for the current company. An invoice with no
    ''' such rows gives an empty list, and Nothing is returned only on error. An entry can be
    ''' Nothing if mapping that row failed.
    ''' </summary>
    Public Function RecuperaRigheTariffaDaKFattura(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal KFattura As Integer) As ArrayList
        Try
            Dim ArrayTariffa As New ArrayList

            Dim Tariffa As TariffaDoganaleFtPro

            ' Rows with a non-empty STATO are skipped. Rows with an empty or NULL DITTA are shared
            ' by all companies, and the rest must match Login.Azienda.
            Dim SQLString As String = "SELECT * FROM dt_fatpro_tarif WHERE (STATO IS NULL OR STATO='') AND (DITTA IS NULL OR DITTA='' OR DITTA=?) AND CHIAVEFATTURA=" & KFattura
            Dim SQLCommand As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                SQLCommand = New OdbcCommand(SQLString, DBdata)
            Else
                SQLCommand = New OdbcCommand(SQLString, DBdata, DBdataTran)
            End If
            ' If Login.Azienda is Nothing, an empty string is bound, so only rows without a
            ' company match.
            SQLCommand.Parameters.AddWithValue("DITTA", If(Login.Azienda, ""))
            Dim SqlDaDati As New OdbcDataAdapter(SQLCommand)
            Dim DatiDati As New DataTable
            SqlDaDati.Fill(DatiDati)

            Dim MyRigaTariffa As IEnumerator
            MyRigaTariffa = DatiDati.Rows.GetEnumerator()
            ' List order follows the order the driver returns the rows in, since the query has no
            ' ORDER BY.
            While MyRigaTariffa.MoveNext
                Tariffa = RiempiStrutturaTariffaDoganaleFtPro(MyRigaTariffa)
                ArrayTariffa.Add(Tariffa)
            End While

            Return ArrayTariffa

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Runs the recalculation as one unit. It commits on success and rolls back on any failure,
    ''' including a False result from the worker overload.
    ''' </summary>
    Public Function RicalcolaTariffaDoganale(ByVal ChiaveFattura As Integer) As Boolean
        Dim DBdata As New OdbcConnection
        ' Two separate connections are opened. Only DBdataTran carries the transaction, while
        ' DBdata is passed to the worker as an additional connection without a transaction.
        Dim DBdataTran As New OdbcConnection
        Dim Transazione As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            DBdataTran.ConnectionString = Login.DBAziendaString
            DBdataTran.Open()
            Transazione = DBdataTran.BeginTransaction

            ' The transactional connection and its transaction come first and the plain connection
            ' comes third, matching the order used by the overload below.
            If Not RicalcolaTariffaDoganale(DBdataTran, Transazione, DBdata, ChiaveFattura) Then

                Throw New Exception("er_InserisciTarifaDoganaleFattura")
            End If

            Transazione.Commit()

            DBdataTran.Close()
            DBdata.Close()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Transazione is still Nothing if opening a connection or starting the transaction
            ' failed, so a rollback is tried only once a transaction exists.
            If Not Transazione Is Nothing Then Transazione.Rollback()
            Return False
        Finally
            If DBdataTran.State <> ConnectionState.Closed Then DBdataTran.Close()
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Runs the recalculation inside the caller's transaction and adds its own extra connection for
    ''' the worker. It neither commits nor rolls back, so on False the caller must undo the work.
    ''' </summary>
    Public Function RicalcolaTariffaDoganale(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveFattura As Integer) As Boolean
        ' This connection is opened here and closed in Finally, so it never outlives the call even
        ' when the worker throws.
        Dim DBdataDelLoop As New OdbcConnection
        Try

            DBdataDelLoop.ConnectionString = Login.DBAziendaString
            DBdataDelLoop.Open()

            If Not RicalcolaTariffaDoganale(DBdata, DBdataTran, DBdataDelLoop, ChiaveFattura) Then

                Throw New Exception("er_InserisciTarifaDoganaleFattura")
            End If

            DBdataDelLoop.Close()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdataDelLoop.State <> ConnectionState.Closed Then DBdataDelLoop.Close()
        End Try
    End Function

#End Region

End Class
