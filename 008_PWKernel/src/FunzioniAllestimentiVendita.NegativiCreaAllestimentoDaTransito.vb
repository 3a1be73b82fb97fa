' Builds sales preparations (allestimenti) from in-transit rows and detects and reports stock
' shortfalls (negativi). VerificaNegativo takes one row at a time. It subtracts the row quantity
' from the stock cached per warehouse and product, and records each product that goes below zero
' as a semicolon-separated string in a per-preparation table. InserisciNotificaNegativi later
' parses those strings into an HTML notification for the configured users. The public
' CreaAllestimentoDaRigheInTransito and DaRigheInTranstitoARigheAllestimento overloads form
' layers: the outer ones open a connection and transaction, commit or roll back, and delegate to
' overloads that work on a caller-supplied connection and transaction.
Imports System.Data.Odbc
Imports Siberix.ReportWriter
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniAllestimentiVendita

    ''' <summary>
    ''' Returns False only when an exception is caught and logged. A shortage does not make it
    ''' return False; it is reported only through HashAllestimenti. The three ByRef hashtables carry
    ''' state between calls for successive rows, so callers must pass the same instances for every
    ''' row they want checked together.
    ''' </summary>
    Private Function VerificaNegativo(ByRef DBdataRead As OdbcConnection, ByVal RigaAllestimento As RigaAllestimentoInTransito, ByRef HashGiacenzeProdottoMagazzino As Hashtable, ByRef HashGiacenzeOriginaleProdottoMagazzino As Hashtable, ByRef HashSommaUtilizzoProd As Hashtable, ByVal HashAllestimenti As Hashtable, ByVal ChiaveAllestiemento As Integer) As Boolean
        Try
            Dim ObjFunzMagazzino As New FunzioniMagazzino(Login)
            Dim HashAllestimentoCorrente As Hashtable = Nothing

            ' Negatives for each preparation live in their own inner table, keyed by trimmed
            ' product code. A new table is created here, but it is attached to HashAllestimenti
            ' only further down, once a shortage is found.
            If HashAllestimenti.ContainsKey(ChiaveAllestiemento) Then
                HashAllestimentoCorrente = HashAllestimenti.Item(ChiaveAllestiemento)
            Else
                HashAllestimentoCorrente = New Hashtable
            End If

            Dim NewGiacenzaMagazzino As New FunzioniMagazzino.GiacenzaProdottoAMagazzino
            Dim OldGiacenzaMagazzino As New FunzioniMagazzino.GiacenzaProdottoAMagazzino

            '#Controllo negativo
            If HashGiacenzeProdottoMagazzino.ContainsKey(RigaAllestimento.Magazzino + "-" + RigaAllestimento.Prodotto.Trim) Then 'Controllo se la giacenza relativa prodotto e magazzino è in gestione ad hash
                'Seè già in hash la giacenza relativa a prodotto e magazzino la riprendo
                NewGiacenzaMagazzino = HashGiacenzeProdottoMagazzino.Item(RigaAllestimento.Magazzino + "-" + RigaAllestimento.Prodotto.Trim)
            Else
                'Se non è in hash la rileggo
                NewGiacenzaMagazzino = ObjFunzMagazzino.RecuperaGiacenzaProdotto(DBdataRead, RigaAllestimento.Magazzino, RigaAllestimento.Prodotto.Trim, Nothing, Nothing, Nothing, False)
                ' On first read, the retrieved stock is stored in both tables under the
                ' "Magazzino-Prodotto" key. The originals table keeps the value that is later
                ' reported as the available quantity.
                HashGiacenzeProdottoMagazzino.Add(RigaAllestimento.Magazzino + "-" + RigaAllestimento.Prodotto.Trim, NewGiacenzaMagazzino)
                HashGiacenzeOriginaleProdottoMagazzino.Add(RigaAllestimento.Magazzino + "-" + RigaAllestimento.Prodotto.Trim, NewGiacenzaMagazzino)
            End If

            ' The row quantity is taken off the stock read for this warehouse and product, so a
            ' result below zero means the row asks for more than is available.
            NewGiacenzaMagazzino.Quantita -= RigaAllestimento.Quantita

            ' This key is always present here, because the branch above adds it to the originals
            ' table whenever it is missing from the working table.
            OldGiacenzaMagazzino = HashGiacenzeOriginaleProdottoMagazzino.Item(RigaAllestimento.Magazzino + "-" + RigaAllestimento.Prodotto.Trim)

            '#Gestione per Hash
            HashGiacenzeProdottoMagazzino.Item(RigaAllestimento.Prodotto.Trim) = NewGiacenzaMagazzino

            ' Usage is summed per trimmed product code only, not per warehouse. For example, two
            ' rows of 6 and 7 units of the same product give a total of 13, and that total is what
            ' the shortage record reports as the quantity taken.
            If HashSommaUtilizzoProd.ContainsKey(RigaAllestimento.Prodotto.Trim) Then
                HashSommaUtilizzoProd(RigaAllestimento.Prodotto.Trim) += RigaAllestimento.Quantita
            Else
                HashSommaUtilizzoProd.Add(RigaAllestimento.Prodotto.Trim, RigaAllestimento.Quantita)
            End If

            ' The record has five fields: product, warehouse, original stock, cumulative usage and
            ' the literal tag "giacenzamagazzino". InserisciNotificaNegativi splits on ";" and
            ' reads them by position 0 to 4, so the order and the separator must stay in step with
            ' that parser. A later shortage for the same product overwrites the earlier record,
            ' keeping one entry per product.
            If NewGiacenzaMagazzino.Quantita < 0 Then
                Dim SommaUtilizzo As Decimal = 0.0
                If HashSommaUtilizzoProd.ContainsKey(RigaAllestimento.Prodotto.Trim) Then
                    SommaUtilizzo = HashSommaUtilizzoProd.Item(RigaAllestimento.Prodotto.Trim)
                End If
                If HashAllestimentoCorrente.ContainsKey(RigaAllestimento.Prodotto.Trim) Then
                    HashAllestimentoCorrente.Item(RigaAllestimento.Prodotto.Trim) = RigaAllestimento.Prodotto + ";" + RigaAllestimento.Magazzino + ";" + CType(OldGiacenzaMagazzino.Quantita, String) + ";" + CType(SommaUtilizzo, String) + ";giacenzamagazzino"
                Else
                    HashAllestimentoCorrente.Add(RigaAllestimento.Prodotto.Trim, RigaAllestimento.Prodotto + ";" + RigaAllestimento.Magazzino + ";" + CType(OldGiacenzaMagazzino.Quantita, String) + ";" + CType(SommaUtilizzo, String) + ";giacenzamagazzino")
                End If
                ' The inner table is written back only when a shortage exists, so preparations
                ' with no negatives never get an entry in HashAllestimenti.
                If HashAllestimenti.ContainsKey(ChiaveAllestiemento) Then
                    HashAllestimenti.Item(ChiaveAllestiemento) = HashAllestimentoCorrente
                Else
                    HashAllestimenti.Add(ChiaveAllestiemento, HashAllestimentoCorrente)
                End If
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Expects ListaNegativi to be one preparation's inner table, whose values are the five-field
    ''' strings built by VerificaNegativo. Each entry becomes one line of the message. Hashtable
    ''' enumeration order is not defined, so the order of the lines is not fixed. Any parse or
    ''' insert failure is logged and gives False, and no notification is inserted for the recipients
    ''' that come after the failure.
    ''' </summary>
    Public Function InserisciNotificaNegativi(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal ListaNegativi As Hashtable, ByVal ObjAllestimento As TestataAllestimentoVendita, ByVal ListaParametri As Dictionary(Of String, String)) As Boolean
        Try
            ' Labels and line templates come from the application's language dictionary under the
            ' root path. Every lookup below falls back to the raw key or to a fixed format when an
            ' entry is missing.
            Dim Dicttioanry As Dictionary(Of String, String) = Utility.GetDictionary(Login.Lingua, Login.RootPath + "\PWNET\Applications\GestioneAllestimentiVendita\Dictionary", "application")
            Dim ObjFunzPegasoWeb As New FunzioniPegasoWeb(Login)
            Dim ObjFunzioniProdotto As New FunzioniProdotti(Login)

            Dim CodiceProdotto As String = ""
            Dim MagazzinoProdotto As String = ""
            Dim CodiceLotto As String = ""
            Dim QuantitaDisponibleProdotto As Decimal = 0.0
            Dim QuantirtaPrelevata As Decimal = 0.0
            Dim TipoSegnalazione As String = ""
            Dim TitoloNotifica As String = ""
            Dim TestoNotifica As String = ""

            If Dicttioanry.ContainsKey("titolonotificanegativi") Then
                TitoloNotifica = Dicttioanry.Item("titolonotificanegativi")
            Else
                TitoloNotifica = "titolonotificanegativi"
            End If

            If Dicttioanry.ContainsKey("intestatazionenotificanegativi") Then
                ' %NUMEROALL% in the dictionary header is replaced with the preparation number.
                ' Without a header entry, the number alone is used as the header.
                TestoNotifica = Dicttioanry.Item("intestatazionenotificanegativi").Replace("%NUMEROALL%", ObjAllestimento.NumeroAllestimento)
            Else
                TestoNotifica = ObjAllestimento.NumeroAllestimento
            End If
            TestoNotifica += "<BR><BR>"

            For Each ElementoNegativo As DictionaryEntry In ListaNegativi
                Dim StringaNegativi As String = ElementoNegativo.Value
                QuantitaDisponibleProdotto = 0.0
                QuantirtaPrelevata = 0.0
                CodiceProdotto = StringaNegativi.Split(";")(0)
                MagazzinoProdotto = StringaNegativi.Split(";")(1)
                ' Fields 2 and 3 must parse as Decimal under the current culture. A bad value
                ' throws an exception whose message contains the offending text, which is then
                ' logged by the catch block.
                If Not Decimal.TryParse(StringaNegativi.Split(";")(2), QuantitaDisponibleProdotto) Then Throw New Exception("er_ParseDecial_QTADISP_" + StringaNegativi.Split(";")(2))
                If Not Decimal.TryParse(StringaNegativi.Split(";")(3), QuantirtaPrelevata) Then Throw New Exception("er_ParseDecial_QTAPREL_" + StringaNegativi.Split(";")(3))
                ' Both quantities are rounded to two decimals before they go into the text. For
                ' example, 3.456 becomes 3.46.
                QuantitaDisponibleProdotto = Decimal.Round(QuantitaDisponibleProdotto, 2)
                QuantirtaPrelevata = Decimal.Round(QuantirtaPrelevata, 2)
                ' Field 4 is the tag written by VerificaNegativo. It is translated through the
                ' dictionary when an entry for it exists, otherwise it is shown as is.
                If Dicttioanry.ContainsKey(StringaNegativi.Split(";")(4)) Then
                    TipoSegnalazione = Dicttioanry.Item(StringaNegativi.Split(";")(4))
                Else
                    TipoSegnalazione = StringaNegativi.Split(";")(4)
                End If

                'Generare notifica di segnalazione negativi
                If Dicttioanry.ContainsKey("riganotificanegativinolotti") Then
                    ' The decimals are converted to text implicitly when passed to Replace. Every
                    ' placeholder in the template is substituted on each pass.
                    TestoNotifica += Dicttioanry.Item("riganotificanegativinolotti").Replace("%CODICEPRODOTTO%", CodiceProdotto).Replace("%MAGAZZINO%", MagazzinoProdotto).Replace("%QTADISP%", QuantitaDisponibleProdotto).Replace("%QTAPRE%", QuantirtaPrelevata).Replace("%TIPOSEGNALAZIONE%", TipoSegnalazione)
                Else
                    ' Without the template, the fallback line shows the quantity taken before the
                    ' available one, for example "P1 - M1 - 13/5".
                    TestoNotifica += CodiceProdotto + " - " + MagazzinoProdotto + " - " + CStr(QuantirtaPrelevata) + "/" + CStr(QuantitaDisponibleProdotto)
                End If
                TestoNotifica += "<BR>"
            Next
            ' Recipients are a comma-separated list in the parameter UTENTINOTIFICANEGATIVI. A
            ' missing, null or blank value skips sending, and the method still returns True.
            If ListaParametri.ContainsKey("UTENTINOTIFICANEGATIVI") AndAlso If(ListaParametri.Item("UTENTINOTIFICANEGATIVI"), "").Trim <> "" Then
                For Each UtenteDestinata As String In ListaParametri.Item("UTENTINOTIFICANEGATIVI").Split(",")
                    ' The mail setting is NonInviare, so the notification is only stored and no
                    ' mail is sent. A return value of zero or less from InserisciNotifica aborts
                    ' the loop through the exception.
                    If ObjFunzPegasoWeb.InserisciNotifica(DBData, DBDataTran, TitoloNotifica, TestoNotifica, UtenteDestinata, System.DateTime.Now, ObjAllestimento.Chiave, Login.ApplicazioneDelTab, "", FunzioniPegasoWeb.SendMail.NonInviare, FunzioniPegasoWeb.TipoNotifica.Generica, False, False) <= 0 Then
                        Throw New Exception("er_InserisciNotifica_negativo")
                    End If
                Next
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Transactional entry point: opens its own connection and transaction and delegates all the
    ''' work to the overload below. It commits only when that overload returns a positive key. On
    ''' any failure it rolls back and returns -1, so nothing written inside the transaction
    ''' survives.
    ''' </summary>
    Public Function CreaAllestimentoDaRigheInTransito(ByVal NumeroAllestimento As String, ByVal Intestatario As String, ByVal Valuta As String, ByVal IndirizzoAlternativo As String, ByVal CausaleVendita As String, ByVal ModalitaPagamento As String, ByVal Magazzino As String, ByVal ModalitaConsegna As String, ByVal ModalitaSpedizione As String, ByVal DataConsegna As Integer, ByVal Vettore As String, ByVal ListaChiaviRigheAllInTransito As String, ByVal TipoSped As String, ByVal AggiornaTestataAllestimento As Boolean, ByVal AggiornaTestataOrdine As Boolean, ByVal ModalitaNoOrd As Boolean, ByVal ScontoPagamento As Decimal, ByVal DataOraSpedizione As Date, ByVal DettagliRitiro As String, ByVal AspettoBeni1 As String, ByVal AspettoBeni2 As String, ByVal ColliSfusi As Decimal, ByVal Pallet As Decimal, ByVal TotaleColli As Decimal, ByVal PesoNetto As Decimal, ByVal PesoLordo As Decimal, ByVal PesoPallet As Decimal, ByVal VolumeEffettivo As Decimal, ByVal PalletTeorici As Integer, ByVal CalcolaDefaultBlocchi As Boolean, ByVal BlkDDTInFat As TipoBloccoMov) As Integer
        Dim Conn As New OdbcConnection
        Dim ConTrans As OdbcTransaction = Nothing
        Try
            Conn.ConnectionString = Login.DBAziendaString
            Conn.Open()
            ConTrans = Conn.BeginTransaction()
            Dim ChiaveAllestimento As Integer
            '#Creazione dell'allestimento 
            ChiaveAllestimento = CreaAllestimentoDaRigheInTransito(Conn, ConTrans, NumeroAllestimento, Intestatario, Valuta,
                                                                   IndirizzoAlternativo, CausaleVendita, ModalitaPagamento,
                                                                   Magazzino, ModalitaConsegna, ModalitaSpedizione, DataConsegna,
                                                                   Vettore, ListaChiaviRigheAllInTransito, TipoSped,
                                                                   AggiornaTestataAllestimento, AggiornaTestataOrdine,
                                                                   ModalitaNoOrd, ScontoPagamento, DataOraSpedizione, DettagliRitiro,
                                                                   AspettoBeni1, AspettoBeni2, ColliSfusi, Pallet, TotaleColli,
                                                                   PesoNetto, PesoLordo, PesoPallet, VolumeEffettivo, PalletTeorici,
                                                                   CalcolaDefaultBlocchi, BlkDDTInFat)
            ' The inner overload reports failure as -1 instead of throwing, so the key is checked
            ' here to turn that into a rollback.
            If ChiaveAllestimento <= 0 Then
                Throw New Exception("er_CreaAllestimentoDaRigheInTransito")
            End If
            ConTrans.Commit()
            Conn.Close()
            Return ChiaveAllestimento
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If ConTrans IsNot Nothing Then
                ConTrans.Rollback()
            End If
            Return -1
        Finally
            If Conn.State <> ConnectionState.Closed Then
                Conn.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Writes go through DBdata and DBdataTran. Lookups of master data use a separate connection
    ''' opened here. This overload never commits or rolls back itself, so that is left to the caller
    ''' owning the transaction, and on any exception it returns -1.
    ''' </summary>
    Public Function CreaAllestimentoDaRigheInTransito(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal NumeroAllestimento As String, ByVal Intestatario As String, ByVal Valuta As String, ByVal IndirizzoAlternativo As String, ByVal CausaleVendita As String, ByVal ModalitaPagamento As String, ByVal Magazzino As String, ByVal ModalitaConsegna As String, ByVal ModalitaSpedizione As String, ByVal DataConsegna As Integer, ByVal Vettore As String, ByVal ListaChiaviRigheAllInTransito As String, ByVal TipoSped As String, ByVal AggiornaTestataAllestimento As Boolean, ByVal AggiornaTestataOrdine As Boolean, ByVal ModalitaNoOrd As Boolean, ByVal ScontoPagamento As Decimal, ByVal DataOraSpedizione As Date, ByVal DettagliRitiro As String, ByVal AspettoBeni1 As String, ByVal AspettoBeni2 As String, ByVal ColliSfusi As Decimal, ByVal Pallet As Decimal, ByVal TotaleColli As Decimal, ByVal PesoNetto As Decimal, ByVal PesoLordo As Decimal, ByVal PesoPallet As Decimal, ByVal VolumeEffettivo As Decimal, ByVal PalletTeorici As Integer, ByVal CalcolaDefaultBlocchi As Boolean, ByVal BlkDDTInFat As TipoBloccoMov) As Integer
        Dim Conn As New OdbcConnection
        Try
            Conn.ConnectionString = Login.DBAziendaString
            Conn.Open()
            Dim ObjFunzioniElementi As New FunzioniElementi(Login)
            Dim ObjFunzioniAnagrafiche As New FunzioniAnagrafiche(Login)
            Dim ObjFunzioniPegasoWeb As New FunzioniPegasoWeb(Login)
            Dim ChiaveAllestimento As Integer
            ' The insertion date in yyyyMMdd form is used both for the header and, through its
            ' first four characters, as the counter year.
            Dim DataInserimentoChar As String = System.DateTime.Now.ToString("yyyyMMdd")
            '#Prelevo l'anagrafica dell'intestatario
            Dim objAnagrafica As FunzioniElementi.AnagraficaElementi = ObjFunzioniElementi.PrelevaAnagraficaElementi(Conn, Intestatario, FunzioniElementi.ModalitaRecuperoindirizzi.RecuperaDefault, False, True, False, False, False)
            ' An unknown customer code gives an empty Codice, which stops creation before anything
            ' is written.
            If If(objAnagrafica.Codice, "").Trim = "" Then
                Throw New Exception("er_prelevaAnagrafica_" + Intestatario)
            End If
            '#Prelevo la causale di vendita da trasferire ad allestimento
            Dim CausaleV As FunzioniAnagrafiche.CausaleVendita
            CausaleV = ObjFunzioniAnagrafiche.RecuperaCausaleVendita(Conn, CausaleVendita)
            If If(CausaleV.Codice, "").Trim = "" Then
                Throw New Exception("er_RecuperaCausaleVendita_" + CausaleVendita)
            End If
            '#Se l'indirizzo assegnato in testata alle righe in transito è un indirizzo "ufficiale" non deve essere revuperato come indirizzo Alternativo ma semplicemente non deve essere valorizzato
            If objAnagrafica.Indirizzi IsNot Nothing AndAlso objAnagrafica.Indirizzi IsNot DBNull.Value AndAlso objAnagrafica.Indirizzi.Count > 0 Then
                If If(IndirizzoAlternativo, "").Trim = (objAnagrafica.Indirizzi(0).Codice & "").trim Then
                    IndirizzoAlternativo = ""
                End If
            End If

            ' Customers with no separate billing customer are billed to themselves.
            Dim ClienteFatturazione As String = objAnagrafica.ClienteFatturazione
            If If(ClienteFatturazione, "").Trim = "" Then
                ClienteFatturazione = objAnagrafica.Codice
            End If
            '#Creazione della Testata dell'Allestimento
            ChiaveAllestimento = CreaTestataAllestimentoVendita(DBdata, DBdataTran, NumeroAllestimento, DataInserimentoChar, objAnagrafica.Codice, ClienteFatturazione, IndirizzoAlternativo, CausaleVendita, ModalitaPagamento, DataConsegna, Valuta, Magazzino, ModalitaConsegna, ModalitaSpedizione, Vettore, TipoSped, ScontoPagamento, DataOraSpedizione, DettagliRitiro, AspettoBeni1, AspettoBeni2, VettoreCalcolato.NonDisponibile, ColliSfusi, Pallet, TotaleColli, PesoNetto, PesoLordo, PesoPallet, VolumeEffettivo, PalletTeorici, CalcolaDefaultBlocchi, BlkDDTInFat)
            If ChiaveAllestimento <= 0 Then
                '#Rilascio il lock del contatore perchè in questo punto non è ancora ritornato il lock e quindi non verrà mai fatto nella 
                '#successiva SettaContatoreNumeroAllestimentoVendita
                If Not SbloccaContatore(DBdata, DBdataTran, True, "SessionID") Then
                    Throw New Exception("er_SbloccaContatore")
                End If
                Throw New Exception("er_CreaTestataAllestimentoVendita_" + objAnagrafica.Codice)
            End If
            '#recupero la configurazione della causale per recuperare la numerazione corretta 
            Dim ObjCausale As ArrayList = DirectCast(ObjFunzioniPegasoWeb.recuperaConfNumDocDaCausale(Conn, "ALLVEN", FunzioniAnagrafiche.TipoCausale.Vendita, CausaleV.TipoCausale, CausaleV.Codice).Values(0), ArrayList)
            If ObjCausale.Count <= 0 Then
                Throw New Exception("er_recuperaConfNumDocDaCausale_DDTVEN")
            End If
            '#A questo punto devo segnare sul registro dei contatori che il nuovo numero di contatore 
            If Not SettaContatoreNumeroAllestimentoVendita(DBdata, DBdataTran, NumeroAllestimento, DataInserimentoChar.ToString.Substring(0, 4), ObjCausale) Then
                Throw New Exception("er_SettaContatoreNumeroAllestimentoVendita")
            End If
            ' Passes both the separate read connection and the transactional connection to the
            ' worker overload that moves the in-transit rows into preparation rows.
            If Not DaRigheInTranstitoARigheAllestimento(Conn, DBdata, DBdataTran, ChiaveAllestimento, ListaChiaviRigheAllInTransito, AggiornaTestataAllestimento, AggiornaTestataOrdine, ModalitaNoOrd) Then
                Throw New Exception("er_DaRigheInTranstitoARigheAllestimento_" & ChiaveAllestimento)
            End If

            ' Rows are read back through the transaction, so the rows inserted just above are
            ' included.
            Dim ListaRigheAllestimento As ArrayList = RecuperaRigheAllestimentoVendita(DBdata, DBdataTran, ChiaveAllestimento, False, FunzioniCommenti.ModalitaRestituzioneNota.Html, 0, "", False)
            If ListaRigheAllestimento IsNot Nothing AndAlso ListaRigheAllestimento.Count > 0 Then
                Dim ProcessatoOrdini As Boolean = False
                '#EvPersRitiroMerce(5)
                For Each RigaAllestimento As FunzioniAllestimentiVendita.RigaAllestimento In ListaRigheAllestimento
                    If RigaAllestimento.ChiaveOrdine > 0 Then
                        If Not AggiungiFasciRitiroAAllestimento(Conn, DBdata, DBdataTran, ChiaveAllestimento, 0, RigaAllestimento.ChiaveOrdine) Then
                            Throw New Exception("er_AggiungiFasciRitiroAAllestimento_" & ChiaveAllestimento)
                        End If
                        ProcessatoOrdini = True
                    Else
                        'Se l'allestimento non proviene da ordine/i la chiave dell'ordine viene a zero
                    End If
                Next
                ' When no row comes from an order, bands are added once with order key 0 instead.
                ' When no rows come back at all, no bands are added.
                If Not ProcessatoOrdini Then
                    If Not AggiungiFasciRitiroAAllestimento(Conn, DBdata, DBdataTran, ChiaveAllestimento, 0, 0) Then
                        Throw New Exception("er_AggiungiFasciRitiroAAllestimento_" & ChiaveAllestimento)
                    End If
                End If
            End If
            Return ChiaveAllestimento
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        Finally
            If Conn.State <> ConnectionState.Closed Then
                Conn.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Self-contained variant: owns the connection and transaction, commits only on success and
    ''' rolls back on failure or exception.
    ''' </summary>
    Public Function DaRigheInTranstitoARigheAllestimento(ByVal ChiaveAllestimento As Integer, ByVal ListaChiaviRigheAllInTransito As String, ByVal AggiornaTestataAllestimento As Boolean, ByVal AggiornaAvenazamentoTestataOrdine As Boolean, ByVal ModalitaNoOrd As Boolean) As Boolean
        Dim Conn As New OdbcConnection
        Dim ConTrans As OdbcTransaction = Nothing
        Try
            Conn.ConnectionString = Login.DBAziendaString
            Conn.Open()
            ConTrans = Conn.BeginTransaction
            If Not DaRigheInTranstitoARigheAllestimento(Conn, ConTrans, ChiaveAllestimento, ListaChiaviRigheAllInTransito, AggiornaTestataAllestimento, AggiornaAvenazamentoTestataOrdine, ModalitaNoOrd) Then
                Throw New Exception("er_DaRigheInTranstitoARigheAllestimento")
            End If
            ConTrans.Commit()
            Conn.Close()
            Return True
        Catch ex As Exception
            If ConTrans IsNot Nothing Then
                ConTrans.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If Conn.State <> ConnectionState.Closed Then
                Conn.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Runs on the caller's connection with a Nothing transaction, so the commands are not enlisted
    ''' in any transaction.
    ''' </summary>
    Public Function DaRigheInTranstitoARigheAllestimento(ByRef DBdata As OdbcConnection, ByVal ChiaveAllestimento As Integer, ByVal ListaChiaviRigheAllInTransito As String, ByVal AggiornaTestataAllestimento As Boolean, ByVal AggiornaAvenazamentoTestataOrdine As Boolean, ByVal ModalitaNoOrd As Boolean) As Boolean
        Dim ConTrans As OdbcTransaction = Nothing
        Try
            Return DaRigheInTranstitoARigheAllestimento(DBdata, ConTrans, ChiaveAllestimento, ListaChiaviRigheAllInTransito, AggiornaTestataAllestimento, AggiornaAvenazamentoTestataOrdine, ModalitaNoOrd)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Opens an extra connection for the worker overload's own use alongside the caller's
    ''' connection and transaction, and always closes it in Finally. Commit and rollback remain with
    ''' the caller.
    ''' </summary>
    Public Function DaRigheInTranstitoARigheAllestimento(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveAllestimento As Integer, ByVal ListaChiaviRigheAllInTransito As String, ByVal AggiornaTestataAllestimento As Boolean, ByVal AggiornaAvenazamentoTestataOrdine As Boolean, ByVal ModalitaNoOrd As Boolean) As Boolean
        Dim Conn As New OdbcConnection
        Try
            Conn.ConnectionString = Login.DBAziendaString
            Conn.Open()
            Return DaRigheInTranstitoARigheAllestimento(Conn, DBdata, DBdataTran, ChiaveAllestimento, ListaChiaviRigheAllInTransito, AggiornaTestataAllestimento, AggiornaAvenazamentoTestataOrdine, ModalitaNoOrd)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If Conn.State <> ConnectionState.Closed Then
                Conn.Close()
            End If
        End Try
    End Function
End Class
