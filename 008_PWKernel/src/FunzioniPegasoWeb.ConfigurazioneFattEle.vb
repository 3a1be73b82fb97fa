' Reads the electronic-invoice configuration for the logged-in company from pw_conf_fattele and
' pw_conf_fattele_suppl and turns each matching row into a ConfigFattEle or ConfigFattEleSuppl
' record. Each lookup has three public overloads that chain together: the simplest opens its own
' connection from Login.DBAziendaString, the middle one passes Nothing as the transaction, and the
' fullest one runs the SQL on the connection and transaction it is given. The main lookup works in
' two queries: the first picks the most specific matching key of element, causale and LOCEST, and
' the second loads the rows with exactly that key. Rows are mapped by the private Riempi
' functions. Every method catches its exceptions, logs them with Login.Utente and returns an empty
' record instead of throwing.
Imports System.Xml.Serialization
Imports System.IO
Imports System.Data.SqlClient
Imports TelnoVan.TelnoVan
Imports System.IO.Directory
Imports System.Web.HttpUtility
Imports System.Security.Cryptography
Imports Ionic.Zip
Imports System.Web
Imports System.ServiceModel
Imports TelnoVan
Imports PWKernel.API.API000


Partial Public Class FunzioniPegasoWeb


#Region "Configurazione"

    ''' <summary>
    ''' Maps the row that the enumerator currently points at, so the caller must already have called
    ''' MoveNext. Columns are read by name. An exception from any column, such as a missing column
    ''' or a value that cannot be converted, is logged and turns the whole row into an empty
    ''' ConfigFattEle.
    ''' </summary>
    Private Function RiempiStrutturaConfigFattEle(ByVal RigheDati As IEnumerator) As ConfigFattEle

        Try

            Dim RecConfFattEle As New ConfigFattEle
            RecConfFattEle.Chiave = RigheDati.Current("CHIAVE")
            RecConfFattEle.LocEst = RigheDati.Current("LOCEST")
            RecConfFattEle.Causale = RigheDati.Current("CAUSALE")
            RecConfFattEle.Elemento = RigheDati.Current("ELEMENTO")
            RecConfFattEle.RifOrdini = RigheDati.Current("RIFORDINI")
            RecConfFattEle.NsDDT = RigheDati.Current("NSDDT")
            RecConfFattEle.RifAttivita = RigheDati.Current("RIFATTIVITA")
            RecConfFattEle.Vettore = RigheDati.Current("VETTORE")
            RecConfFattEle.Pdf = RigheDati.Current("PDF")
            RecConfFattEle.Contratto = RigheDati.Current("CONTRATTO")
            RecConfFattEle.CompetenzaServizi = RigheDati.Current("COMPETENZASERVIZI")

            ' PRODOTTI holds a comma-separated list of "code-value" tokens. For example,
            ' "1-ABC,2-8001234567890" gives a Pegaso entry "ABC" and an Ean entry "8001234567890".
            ' The list always starts empty, so a blank column leaves Prodotti as an empty,
            ' non-null list.
            RecConfFattEle.Prodotti = New ArrayList
            Dim ValoreProdotto As String = RigheDati.Current("PRODOTTI")
            If Not (ValoreProdotto & "").Trim = "" Then
                Dim RecProdotti As New ConfigProdotto
                For Each Prodotto As String In ((ValoreProdotto & "").Trim.Split(","))
                    ' A fresh record for each token means that a token which fails any check keeps
                    ' an empty Valore and is skipped below. Without it, the previous token's
                    ' product would be added again.
                    RecProdotti = New ConfigProdotto
                    If Not (Prodotto & "").Trim = "" Then
                        ' Tokens with no dash or a non-numeric prefix are ignored, and so are
                        ' numeric codes outside 1 to 5. Only the segment after the first dash
                        ' becomes the value, so "1-AB-C" stores "AB".
                        If Not (Prodotto & "").Trim.IndexOf("-") = -1 Then
                            Dim CodiceTipo As Integer = -1
                            If Integer.TryParse((Prodotto & "").Trim.Split("-")(0), CodiceTipo) Then
                                Select Case CodiceTipo
                                    Case 1  'Prod pegaso
                                        ' The token has already been trimmed as a whole, so "1-"
                                        ' or "1- " leaves an empty second segment and no product
                                        ' is created.
                                        If Not (Prodotto & "").Trim.Split("-")(1) = "" Then
                                            RecProdotti = New ConfigProdotto
                                            RecProdotti.Prodotto = TipoProdotto.Pegaso
                                            RecProdotti.Valore = (Prodotto & "").Trim.Split("-")(1)
                                        End If
                                    Case 2  'Ean
                                        If Not (Prodotto & "").Trim.Split("-")(1) = "" Then
                                            RecProdotti = New ConfigProdotto
                                            RecProdotti.Prodotto = TipoProdotto.Ean
                                            RecProdotti.Valore = (Prodotto & "").Trim.Split("-")(1)
                                        End If
                                    Case 3  'RifCli
                                        If Not (Prodotto & "").Trim.Split("-")(1) = "" Then
                                            RecProdotti = New ConfigProdotto
                                            RecProdotti.Prodotto = TipoProdotto.RiferimentoCliente
                                            RecProdotti.Valore = (Prodotto & "").Trim.Split("-")(1)
                                        End If
                                    Case 4  'Commessa
                                        If Not (Prodotto & "").Trim.Split("-")(1) = "" Then
                                            RecProdotti = New ConfigProdotto
                                            RecProdotti.Prodotto = TipoProdotto.Commessa
                                            RecProdotti.Valore = (Prodotto & "").Trim.Split("-")(1)
                                        End If
                                    Case 5  'Desc
                                        If Not (Prodotto & "").Trim.Split("-")(1) = "" Then
                                            RecProdotti = New ConfigProdotto
                                            RecProdotti.Prodotto = TipoProdotto.Descrizione
                                            RecProdotti.Valore = (Prodotto & "").Trim.Split("-")(1)
                                        End If
                                End Select

                            End If
                        End If
                    End If

                    ' Only entries that reached a Case branch with a non-blank value are added.
                    If Not (RecProdotti.Valore & "").Trim = "" Then
                        RecConfFattEle.Prodotti.Add(RecProdotti)
                    End If
                Next
            End If

            ' The remaining scalar columns are copied as they are. Column and property names do
            ' not always match; for example, CREARIGAPESI feeds RigaPesi.
            RecConfFattEle.TipoDato = RigheDati.Current("TIPODATO")
            RecConfFattEle.RifTesto = RigheDati.Current("RIFTESTO")
            RecConfFattEle.RifNumero = RigheDati.Current("RIFNUMERO")
            RecConfFattEle.NumeroDecimali = RigheDati.Current("NUMERODECIMALI")
            RecConfFattEle.IndizzoResa = RigheDati.Current("INDIZZORESA")
            RecConfFattEle.UM = RigheDati.Current("UM")
            RecConfFattEle.TipoDatoCessioneEDI = RigheDati.Current("TIPODATOCESSIONEEDI")
            RecConfFattEle.TipoCessioneEDI = RigheDati.Current("TIPOCESSIONEEDI")
            RecConfFattEle.PrefissoInCausale = RigheDati.Current("PREFISSOINCAUSALE")
            RecConfFattEle.ValoreInCausale = RigheDati.Current("VALOREINCAUSALE")
            RecConfFattEle.PrefissoRifFattEle = RigheDati.Current("PREFISSORIFFATTELE")
            RecConfFattEle.TipoRifFattEle = RigheDati.Current("TIPORIFFATTELE")
            RecConfFattEle.DichEsen = RigheDati.Current("DICHESEN")
            RecConfFattEle.NoStornoOmaggi = RigheDati.Current("NOSTORNOOMAGGI")
            RecConfFattEle.RegexOrdinePW = RigheDati.Current("REGEXORDINEPW")
            RecConfFattEle.RegexDDTPW = RigheDati.Current("REGEXDDTPW")
            RecConfFattEle.QtaStornoOmaggiZero = RigheDati.Current("QTASTORNOOMAGGIZERO")
            RecConfFattEle.RigaPesi = RigheDati.Current("CREARIGAPESI")
            RecConfFattEle.IgnoraScadenzeZero = RigheDati.Current("IGNORASCADENZEZERO")
            RecConfFattEle.StampaLotti = RigheDati.Current("STAMPALOTTI")
            RecConfFattEle.TipoDatoLotti = RigheDati.Current("TIPODATOLOTTI")
            RecConfFattEle.UsaUMVendita = RigheDati.Current("USAUMVENDITA")

            Return RecConfFattEle

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return New ConfigFattEle
        End Try

    End Function

    ''' <summary>
    ''' Uses the same row-mapping pattern for the supplementary configuration. Here only product
    ''' codes 1 to 3 are recognised, so tokens with codes 4 or 5 are dropped without error.
    ''' </summary>
    Private Function RiempiStrutturaConfigFattEleSuppl(ByVal RigheDati As IEnumerator) As ConfigFattEleSuppl

        Try

            Dim RecConfFattEleSuppl As New ConfigFattEleSuppl
            RecConfFattEleSuppl.Chiave = RigheDati.Current("CHIAVE")
            RecConfFattEleSuppl.Elemento = RigheDati.Current("ELEMENTO")
            RecConfFattEleSuppl.RifOrdini = RigheDati.Current("RIFORDINI")
            RecConfFattEleSuppl.DDT = RigheDati.Current("DDT")

            RecConfFattEleSuppl.Prodotti = New ArrayList
            Dim ValoreProdotto As String = RigheDati.Current("PRODOTTI")
            If Not (ValoreProdotto & "").Trim = "" Then
                Dim RecProdotti As New ConfigProdotto
                For Each Prodotto As String In ((ValoreProdotto & "").Trim.Split(","))
                    RecProdotti = New ConfigProdotto
                    If Not (Prodotto & "").Trim = "" Then
                        If Not (Prodotto & "").Trim.IndexOf("-") = -1 Then
                            Dim CodiceTipo As Integer = -1
                            If Integer.TryParse((Prodotto & "").Trim.Split("-")(0), CodiceTipo) Then
                                Select Case CodiceTipo
                                    Case 1  'Prod pegaso
                                        If Not (Prodotto & "").Trim.Split("-")(1) = "" Then
                                            RecProdotti = New ConfigProdotto
                                            RecProdotti.Prodotto = TipoProdotto.Pegaso
                                            RecProdotti.Valore = (Prodotto & "").Trim.Split("-")(1)
                                        End If
                                    Case 2  'Ean
                                        If Not (Prodotto & "").Trim.Split("-")(1) = "" Then
                                            RecProdotti = New ConfigProdotto
                                            RecProdotti.Prodotto = TipoProdotto.Ean
                                            RecProdotti.Valore = (Prodotto & "").Trim.Split("-")(1)
                                        End If
                                    Case 3  'RifCli
                                        If Not (Prodotto & "").Trim.Split("-")(1) = "" Then
                                            RecProdotti = New ConfigProdotto
                                            RecProdotti.Prodotto = TipoProdotto.RiferimentoCliente
                                            RecProdotti.Valore = (Prodotto & "").Trim.Split("-")(1)
                                        End If
                                End Select

                            End If
                        End If
                    End If

                    If Not (RecProdotti.Valore & "").Trim = "" Then
                        RecConfFattEleSuppl.Prodotti.Add(RecProdotti)
                    End If
                Next
            End If

            Return RecConfFattEleSuppl

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return New ConfigFattEleSuppl
        End Try

    End Function

    ''' <summary>
    ''' Recupera la configurazione per la FE
    ''' </summary>
    Public Function RecuperaConfigurazioneFattEle(ByVal LocEst As FunzioniAnagrafiche.LocaEst, ByVal Causale As String, ByVal Elemento As String) As ConfigFattEle

        ' This overload owns the connection it opens. Finally closes it only if an exception left
        ' it open, because the normal path has already closed it before returning.
        Dim DBData As New Odbc.OdbcConnection
        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim RecApp As ConfigFattEle = RecuperaConfigurazioneFattEle(DBData, LocEst, Causale, Elemento)
            DBData.Close()

            Return RecApp

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return New ConfigFattEle
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Recupera la configurazione per la FE
    ''' </summary>
    Public Function RecuperaConfigurazioneFattEle(ByRef DBData As Odbc.OdbcConnection, ByVal LocEst As FunzioniAnagrafiche.LocaEst, ByVal Causale As String, ByVal Elemento As String) As ConfigFattEle
        ' Runs the lookup outside any transaction by passing Nothing to the full overload.
        Try
            Return RecuperaConfigurazioneFattEle(DBData, Nothing, LocEst, Causale, Elemento)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return New ConfigFattEle
        End Try
    End Function

    ''' <summary>
    ''' Recupera la configurazione per la FE
    ''' </summary>
    Public Function RecuperaConfigurazioneFattEle(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal LocEst As FunzioniAnagrafiche.LocaEst, ByVal Causale As String, ByVal Elemento As String) As ConfigFattEle

        Try

            ' The first query only decides which key to use. Rows with an empty or null DITTA
            ' apply to every company, and only rows whose STATO is empty or null are considered.
            Dim Condizione As String = "SELECT LOCEST, CAUSALE, ELEMENTO FROM pw_conf_fattele WHERE (DITTA IS NULL OR DITTA = '' OR DITTA  = ?) AND (STATO IS NULL OR STATO = '') "

            ' LOCEST 0 always matches, as does the requested value. The value 2 is also accepted
            ' when the requested LocEst is neither Locale nor Nessuno. The enum is appended to the
            ' SQL text rather than bound as a parameter.
            Condizione &= " AND (LOCEST =" & 0 & " OR LOCEST = " & LocEst
            If Not LocEst = FunzioniAnagrafiche.LocaEst.Locale AndAlso Not LocEst = FunzioniAnagrafiche.LocaEst.Nessuno Then
                Condizione &= " OR LOCEST=" & 2
            End If
            Condizione &= ")"

            ' An empty CAUSALE or ELEMENTO in a row works as a wildcard, so both generic and
            ' specific rows come back.
            Condizione &= " AND (CAUSALE = '' OR CAUSALE = ? )"

            Condizione &= " AND (ELEMENTO = '' OR ELEMENTO = ? )"

            ' Descending order puts non-empty values ahead of empty wildcards, with ELEMENTO
            ' weighed first, then CAUSALE, then the highest LOCEST. For element "V01", a row
            ' ("V01", "", 0) sorts before a row ("", "X", 0).
            Condizione &= " ORDER BY ELEMENTO DESC, CAUSALE DESC, LOCEST DESC"

            Dim DbCommand As Odbc.OdbcCommand = Nothing
            If DBDataTran Is Nothing Then
                DbCommand = New Odbc.OdbcCommand(Condizione, DBData)
            Else
                DbCommand = New Odbc.OdbcCommand(Condizione, DBData, DBDataTran)
            End If
            ' ODBC binds by position to the "?" markers, so parameters must be added in
            ' placeholder order (DITTA, CAUSALE, ELEMENTO). The names passed here are not used for
            ' matching.
            DbCommand.Parameters.AddWithValue("DITTA", Login.Azienda & "")
            DbCommand.Parameters.AddWithValue("CAUSALE", Utility.ValidateString(Causale, MatchType.Intero) & "")
            DbCommand.Parameters.AddWithValue("ELEMENTO", Utility.ValidateString(Elemento, MatchType.Intero) & "")

            ' If no row matches, these defaults stay in place and the second query searches for
            ' LOCEST Nessuno with an empty causale and element.
            Dim LoceBase As FunzioniAnagrafiche.LocaEst = FunzioniAnagrafiche.LocaEst.Nessuno
            Dim CausaleBase As String = ""
            Dim ElementoBase As String = ""

            Dim Adattatore As New Odbc.OdbcDataAdapter(DbCommand)
            Dim TabellaRiferimenti As New DataTable
            Adattatore.Fill(TabellaRiferimenti)

            Dim DatiRifDatiDDT As IEnumerator = TabellaRiferimenti.Rows.GetEnumerator
            ' Only the first row, the most specific one, is read; Exit While stops after it.
            While DatiRifDatiDDT.MoveNext
                LoceBase = DatiRifDatiDDT.Current("LOCEST")
                CausaleBase = DatiRifDatiDDT.Current("CAUSALE")
                ElementoBase = DatiRifDatiDDT.Current("ELEMENTO")
                Exit While
            End While

            ' The second query loads full rows for exactly the key chosen above. The LOCEST value
            ' is placed in the SQL text, while causale and element are bound as parameters.
            Condizione = "SELECT * FROM pw_conf_fattele WHERE (DITTA IS NULL OR DITTA = '' OR DITTA  = ?) AND (STATO IS NULL OR STATO = '') "
            Condizione &= " AND LOCEST = " & LoceBase
            Condizione &= " AND CAUSALE = ?"
            Condizione &= " AND ELEMENTO = ?"

            If DBDataTran Is Nothing Then
                DbCommand = New Odbc.OdbcCommand(Condizione, DBData)
            Else
                DbCommand = New Odbc.OdbcCommand(Condizione, DBData, DBDataTran)
            End If
            DbCommand.Parameters.AddWithValue("DITTA", Login.Azienda & "")
            DbCommand.Parameters.AddWithValue("CAUSALE", Utility.ValidateString(CausaleBase, MatchType.Intero) & "")
            DbCommand.Parameters.AddWithValue("ELEMENTO", Utility.ValidateString(ElementoBase, MatchType.Intero) & "")

            ' The adapter and table are replaced so that rows from the first query do not mix with
            ' the full rows.
            Adattatore = New Odbc.OdbcDataAdapter(DbCommand)
            TabellaRiferimenti = New DataTable
            Adattatore.Fill(TabellaRiferimenti)
            Dim DatiRifDati As IEnumerator = TabellaRiferimenti.Rows.GetEnumerator

            Dim RecConfFattEle As New ConfigFattEle
            ' Each row overwrites the previous result, so when several rows share the key, the
            ' last one returned wins. With no rows, the empty ConfigFattEle created above is
            ' returned.
            While DatiRifDati.MoveNext

                RecConfFattEle = RiempiStrutturaConfigFattEle(DatiRifDati)

            End While

            Return RecConfFattEle

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return New ConfigFattEle
        End Try

    End Function

    ''' <summary>
    ''' Recupera la struttura di configurazione delle fatture elettroniche supplettive
    ''' </summary>
    Public Function RecuperaConfigurazioneFattEleSuppl(ByVal Elemento As String) As ConfigFattEleSuppl

        ' This overload owns its connection in the same way as the main lookup, closing it in
        ' Finally if an exception left it open.
        Dim DBData As New Odbc.OdbcConnection
        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim RecApp As ConfigFattEleSuppl = RecuperaConfigurazioneFattEleSuppl(DBData, Nothing, Elemento)
            DBData.Close()

            Return RecApp

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return New ConfigFattEleSuppl
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Recupera la struttura di configurazione delle fatture elettroniche supplettive
    ''' </summary>
    Public Function RecuperaConfigurazioneFattEleSuppl(ByRef DBData As Odbc.OdbcConnection, ByVal Elemento As String) As ConfigFattEleSuppl
        ' Delegates to the full overload without a transaction.
        Try
            Return RecuperaConfigurazioneFattEleSuppl(DBData, Nothing, Elemento)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return New ConfigFattEleSuppl
        End Try
    End Function

    ''' <summary>
    ''' Recupera la struttura di configurazione delle fatture elettroniche supplettive
    ''' </summary>
    Public Function RecuperaConfigurazioneFattEleSuppl(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal Elemento As String) As ConfigFattEleSuppl

        Try

            ' Done in one statement: the subquery takes MAX(ELEMENTO) among active rows whose
            ' element is empty or equal to the request. Because any non-empty string sorts above
            ' the empty one, a specific element beats the wildcard. The outer query then loads the
            ' rows with that element.
            Dim Condizione As String = "SELECT * FROM pw_conf_fattele_suppl WHERE (DITTA IS NULL OR DITTA = '' OR DITTA  = ?) AND (STATO IS NULL OR STATO = '') "
            Condizione &= " AND ELEMENTO = (SELECT MAX(ELEMENTO) FROM pw_conf_fattele_suppl WHERE (DITTA IS NULL OR DITTA = '' OR DITTA  = ?) AND (STATO IS NULL OR STATO = '') "
            Condizione &= " AND (ELEMENTO = '' OR ELEMENTO = ? ))"

            Dim DbCommand As Odbc.OdbcCommand = Nothing
            If DBDataTran Is Nothing Then
                DbCommand = New Odbc.OdbcCommand(Condizione, DBData)
            Else
                DbCommand = New Odbc.OdbcCommand(Condizione, DBData, DBDataTran)
            End If
            ' The company filter appears in both the outer query and the subquery, so the company
            ' code is bound twice. Positional order is DITTA, DITTA2, ELEMENTO.
            DbCommand.Parameters.AddWithValue("DITTA", Login.Azienda & "")
            DbCommand.Parameters.AddWithValue("DITTA2", Login.Azienda & "")
            DbCommand.Parameters.AddWithValue("ELEMENTO", Utility.ValidateString(Elemento, MatchType.Intero) & "")

            Dim Adattatore As New Odbc.OdbcDataAdapter(DbCommand)
            Dim TabellaRiferimenti As New DataTable
            Adattatore.Fill(TabellaRiferimenti)
            Dim DatiRifDati As IEnumerator = TabellaRiferimenti.Rows.GetEnumerator

            Dim RecConfFattEle As New ConfigFattEleSuppl
            ' As in the main lookup, the last row read wins. With no rows, an empty
            ' ConfigFattEleSuppl is returned.
            While DatiRifDati.MoveNext

                RecConfFattEle = RiempiStrutturaConfigFattEleSuppl(DatiRifDati)

            End While

            Return RecConfFattEle

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return New ConfigFattEleSuppl
        End Try

    End Function

#End Region


End Class
