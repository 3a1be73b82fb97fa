Imports System.Data.Odbc
Imports TelnoVan.telnoVan
Imports TelnoVan

Partial Public Class FunzioniResiComm

#Region "Reso"

    ''' <summary>
    ''' Questa funzione si occupa di Confermare un docuemtno di Reso, a partire dai dati passati generando i Movimenti di Magazzino. La funzione torna True o False in base all’esito della tranzazione.
    ''' </summary>
    ''' <param name="dbDataRead">Rappresenta la connessione al DB per le sole letture effettuate nella funzione. Non vi dovrebbero essere aggionamenti. Tuttavisi esegue comunque un passaggio dell’oggetto per reference per questioni prestazionali.</param>
    ''' <param name="dbData">Rappresenta la connessione principale come parametro in ingresso passato per reference.</param>
    ''' <param name="dbDataTran">Rappresenta la transazione attiva utilizzata in questa funzione passata per reference.</param>
    ''' <returns>Torna True o False in base all’esito della trasazzione</returns>
    ''' <remarks>La funzione effettua le seguenti operazioni:<br/>
    ''' <list type="number">
    ''' <item>Recupera tutte le righe di prodotto Inserite facendo il confronto con la quantita identificate nel Ddt di Reso da controllare, cioe non confermato, per verificare che tutti i prodotti ricevuti siano Stati smistati nei vari magazzini.</item>
    ''' <item>In base alla quantita dei prodotti smistati in base ai vari magazzini viene generato un movimento per ogni magazzino della riga identificata.</item>
    ''' </list>
    ''' segnalando eventuali errori bloccanti
    ''' </remarks>
    Private Function ConfermaControllo(ByRef dbDataRead As odbc.odbcConnection, ByRef dbData As odbc.odbcConnection, ByRef dbDataTran As odbc.odbcTransaction, ByVal ObjResoComm As TestataReso, ByVal DataMovMagaControllato As Integer) As Boolean

        Try
            '**************************************************
            '   Conferma riga reso 
            '***************************************************          

            'recupero informazioni magazzino ricezione
            Dim objFuncMaga As New FunzioniMagazzino(Login)
            ' All four areas are resolved before any movement is written. An unknown code
            ' raises, and the method returns False with nothing inserted.
            Dim objMagaRice As FunzioniMagazzino.Magazzino = objFuncMaga.RecuperaInformazioniMazzino(dbDataRead, ObjResoComm.magaRice)
            If (objMagaRice.Codice).Trim = "" Then
                Throw New Exception("er_RecuperaInformazioniMazzino_" & ObjResoComm.magaRice)
            End If

            Dim objMagaGood As FunzioniMagazzino.Magazzino = objFuncMaga.RecuperaInformazioniMazzino(dbDataRead, ObjResoComm.magaOK)
            If (objMagaGood.Codice).Trim = "" Then
                Throw New Exception("er_RecuperaInformazioniMazzino_" & ObjResoComm.magaOK)
            End If

            Dim objMagaRott As FunzioniMagazzino.Magazzino = objFuncMaga.RecuperaInformazioniMazzino(dbDataRead, ObjResoComm.magaRot)
            If (objMagaRott.Codice).Trim = "" Then
                Throw New Exception("er_RecuperaInformazioniMazzino_" & ObjResoComm.magaRot)
            End If

            Dim objMagaRip As FunzioniMagazzino.Magazzino = objFuncMaga.RecuperaInformazioniMazzino(dbDataRead, ObjResoComm.magaRip)
            If (objMagaRip.Codice).Trim = "" Then
                Throw New Exception("er_RecuperaInformazioniMazzino_" & ObjResoComm.magaRip)
            End If

            'Variabili per movimento
            Dim PrezzoUnitarioAllaData As Decimal = 0
            ' Movement descriptions carry the return number. Any language other than "it", in
            ' any case, gets the English text.
            Dim CausaleMovimentoDescrizione As String = "Scarico qtà - controllo reso n. " & ObjResoComm.Numero
            Dim CausaleMovimentoDescrizioneCarico As String = "Carico qtà - controllo reso n. " & ObjResoComm.Numero
            If Login.Lingua.ToLower <> "it" Then
                CausaleMovimentoDescrizione = "Discharge quantity -  return of goods n. " & ObjResoComm.Numero
                CausaleMovimentoDescrizioneCarico = "Load quantity -  return of goods n. " & ObjResoComm.Numero
            End If

            'recupero le righe del DDT reso da controllare
            Dim ListaRighe As ArrayList = RecuperaRigheReso(dbData, dbDataTran, ObjResoComm.Chiave)
            For Each objRiga As RigaReso In ListaRighe
                'quantita gia movimentate per magazzino, inizializzate a zero

                Dim quantitaDeposito As Decimal = 0
                Dim quantitaRottami As Decimal = 0
                Dim quantitaRiparati As Decimal = 0
                Dim quantitaOkSistemato As Decimal = 0

                Dim stringaMovConferma As String = ""

                'verifico che ci siano movimenti collegati da cui recuperare le quantita gia movimentate
                If (objRiga.MovConferma).Trim <> "" Then

                    ' MovConferma holds the keys of movements written by earlier
                    ' confirmations, separated by commas. Each piece is converted to Integer,
                    ' so a non-numeric piece raises and the whole confirmation returns False.
                    For Each myKey As Integer In (objRiga.MovConferma).Trim.Split(",")
                        'recupero il movimento magazzino
                        Dim objMovScarico As FunzioniMagazzino.MovimentoMagazzino = objFuncMaga.RecuperaMovimentoMagazzino(dbData, dbDataTran, myKey)
                        'verifico il recupero dell'informazione
                        If objMovScarico.Chiave <= 0 Then
                            Throw New Exception("er_RecuperaMovimentoMagazzino_" & myKey)
                        End If
                        'effettuo la verifica del magazzino del movimento
                        If objMovScarico.Magazzino = objMagaRice.Codice Then
                            quantitaDeposito += objMovScarico.Quantita
                        ElseIf objMovScarico.Magazzino = objMagaGood.Codice Then
                            quantitaOkSistemato += objMovScarico.Quantita
                        ElseIf objMovScarico.Magazzino = objMagaRott.Codice Then
                            quantitaRottami += objMovScarico.Quantita
                        ElseIf objMovScarico.Magazzino = objMagaRip.Codice Then
                            quantitaRiparati += objMovScarico.Quantita
                        End If

                        ' Earlier keys are carried forward so the list written at the end
                        ' holds old and new movements together.
                        stringaMovConferma &= objMovScarico.Chiave & ","

                    Next

                End If

                'verifico se devo creare il movimento carico/scarico qta Ok Sistemato
                If objRiga.QuantitaAMagazzino <> quantitaOkSistemato Then
                    Dim quantitaMovimento As Decimal = objRiga.QuantitaAMagazzino - quantitaOkSistemato

                    Dim ubicazioneDefault As String = ""
                    'eventuale ubicazione deve essere inserita
                    If objMagaRice.Ubicazioni = True Then
                        ubicazioneDefault = objFuncMaga.CalcoloUbiRicezioneDefault(dbData, dbDataTran, objMagaRice.Codice, objRiga.CodiceProdotto, objMagaRice.UbicazioneDefaultRicezione.Trim)
                    End If

                    ' The discharge from the receiving area is written first because its key
                    ' is passed to the matching load movement, which links the two.
                    Dim KMovScarico As Integer = objFuncMaga.InserisciMovimentoMagazzinoConComportamentoCausale(dbDataRead, dbData, dbDataTran, objMagaRice, objRiga.CodiceProdotto, FunzioniMagazzino.ComportamentoCausale.QualitaScarico, objRiga.UM, quantitaMovimento, PrezzoUnitarioAllaData, DataMovMagaControllato, "", "", 0, 0, "", 0, Nothing, 0, 0, "", 0, Nothing, 0, 0, Nothing, "", 0, "", 0, 0, "", 0, 0, 0, 0, CausaleMovimentoDescrizione, "", ubicazioneDefault, 0)

                    'verifico il mio risultatodella funzione 
                    If KMovScarico <= 0 Then
                        ' A key of zero or less means the movement was not inserted. The row
                        ' key in the message identifies which row failed.
                        Throw New Exception("er_kMovScarico_" & objRiga.ChiaveRiga)
                    End If

                    stringaMovConferma &= "" & KMovScarico & ","

                    Dim ubicazioneDefault2 As String = ""
                    If objMagaGood.Ubicazioni = True Then
                        ubicazioneDefault2 = objFuncMaga.CalcoloUbiRicezioneDefault(dbData, dbDataTran, objMagaGood.Codice, objRiga.CodiceProdotto, objMagaGood.UbicazioneDefaultRicezione.Trim)
                    End If

                    'creo movimento di carico
                    Dim KMovCarico As Integer = objFuncMaga.InserisciMovimentoMagazzinoConComportamentoCausale(dbDataRead, dbData, dbDataTran, objMagaGood, objRiga.CodiceProdotto, FunzioniMagazzino.ComportamentoCausale.QualitaCarico, objRiga.UM, quantitaMovimento, PrezzoUnitarioAllaData, DataMovMagaControllato, "", "", 0, 0, "", 0, Nothing, 0, 0, "", 0, Nothing, 0, 0, Nothing, "", 0, "", 0, KMovScarico, "", 0, 0, 0, 0, CausaleMovimentoDescrizioneCarico, "", ubicazioneDefault2, 0)

                    'verifico il mio risultatodella funzione 
                    If KMovCarico <= 0 Then
                        Throw New Exception("er_kMovCarico_" & objRiga.ChiaveRiga)
                    End If

                    stringaMovConferma &= "" & KMovCarico & ","
                End If


                'verifico se devo creare il movimento carico/scarico quantità rottami
                If objRiga.QuantitaRottamati <> quantitaRottami Then

                    Dim quantitaMovimento As Decimal = objRiga.QuantitaRottamati - quantitaRottami

                    Dim ubicazioneDefault As String = ""
                    If objMagaRice.Ubicazioni = True Then
                        ubicazioneDefault = objFuncMaga.CalcoloUbiRicezioneDefault(dbData, dbDataTran, objMagaRice.Codice, objRiga.CodiceProdotto, objMagaRice.UbicazioneDefaultRicezione.Trim)
                    End If

                    Dim KMovScarico As Integer = objFuncMaga.InserisciMovimentoMagazzinoConComportamentoCausale(dbDataRead, dbData, dbDataTran, objMagaRice, objRiga.CodiceProdotto, FunzioniMagazzino.ComportamentoCausale.QualitaScarico, objRiga.UM, quantitaMovimento, PrezzoUnitarioAllaData, DataMovMagaControllato, "", "", 0, 0, "", 0, Nothing, 0, 0, "", 0, Nothing, 0, 0, Nothing, "", 0, "", 0, 0, "", 0, 0, 0, 0, CausaleMovimentoDescrizione, "", ubicazioneDefault, 0)

                    'verifico il mio risultatodella funzione 
                    If KMovScarico <= 0 Then
                        Throw New Exception("er_kMovScarico_" & objRiga.ChiaveRiga)
                    End If

                    stringaMovConferma &= "" & KMovScarico & ","


                    Dim ubicazioneDefault2 As String = ""
                    If objMagaRott.Ubicazioni = True Then
                        ubicazioneDefault2 = objFuncMaga.CalcoloUbiRicezioneDefault(dbData, dbDataTran, objMagaRott.Codice, objRiga.CodiceProdotto, objMagaRott.UbicazioneDefaultRicezione.Trim)
                    End If

                    'creo movimento di carico
                    Dim KMovCarico As Integer = objFuncMaga.InserisciMovimentoMagazzinoConComportamentoCausale(dbDataRead, dbData, dbDataTran, objMagaRott, objRiga.CodiceProdotto, FunzioniMagazzino.ComportamentoCausale.QualitaCaricoDaRottamare, objRiga.UM, quantitaMovimento, PrezzoUnitarioAllaData, DataMovMagaControllato, "", "", 0, 0, "", 0, Nothing, 0, 0, "", 0, Nothing, 0, 0, Nothing, "", 0, "", 0, KMovScarico, "", 0, 0, 0, 0, CausaleMovimentoDescrizioneCarico, "", ubicazioneDefault2, 0)

                    'verifico il mio risultatodella funzione 
                    If KMovCarico <= 0 Then
                        Throw New Exception("er_kMovCarico_" & objRiga.ChiaveRiga)
                    End If

                    stringaMovConferma &= "" & KMovCarico & ","
                End If


                'verifico se devo creare il movimento carico/scarico quantità da riparare
                If objRiga.QuantitaDaSistemare <> quantitaRiparati Then

                    Dim quantitaMovimento As Decimal = objRiga.QuantitaDaSistemare - quantitaRiparati

                    Dim ubicazioneDefault As String = ""
                    If objMagaRice.Ubicazioni = True Then
                        ubicazioneDefault = objFuncMaga.CalcoloUbiRicezioneDefault(dbData, dbDataTran, objMagaRice.Codice, objRiga.CodiceProdotto, objMagaRice.UbicazioneDefaultRicezione.Trim)
                    End If

                    Dim KMovScarico As Integer = objFuncMaga.InserisciMovimentoMagazzinoConComportamentoCausale(dbDataRead, dbData, dbDataTran, objMagaRice, objRiga.CodiceProdotto, FunzioniMagazzino.ComportamentoCausale.QualitaScarico, objRiga.UM, quantitaMovimento, PrezzoUnitarioAllaData, DataMovMagaControllato, "", "", 0, 0, "", 0, Nothing, 0, 0, "", 0, Nothing, 0, 0, Nothing, "", 0, "", 0, 0, "", 0, 0, 0, 0, CausaleMovimentoDescrizione, "", ubicazioneDefault, 0)

                    'verifico il mio risultatodella funzione 
                    If KMovScarico <= 0 Then
                        Throw New Exception("er_kMovScarico_" & objRiga.ChiaveRiga)
                    End If

                    stringaMovConferma &= "" & KMovScarico & ","

                    Dim ubicazioneDefault2 As String = ""
                    'eventuale ubicazione deve essere inserita
                    If objMagaRip.Ubicazioni = True Then
                        ubicazioneDefault2 = objFuncMaga.CalcoloUbiRicezioneDefault(dbData, dbDataTran, objMagaRip.Codice, objRiga.CodiceProdotto, objMagaRip.UbicazioneDefaultRicezione.Trim)
                    End If


                    'creo movimento di carico
                    Dim KMovCarico As Integer = objFuncMaga.InserisciMovimentoMagazzinoConComportamentoCausale(dbDataRead, dbData, dbDataTran, objMagaRip, objRiga.CodiceProdotto, FunzioniMagazzino.ComportamentoCausale.QualitaCaricoDaRiparare, objRiga.UM, quantitaMovimento, PrezzoUnitarioAllaData, DataMovMagaControllato, "", "", 0, 0, "", 0, Nothing, 0, 0, "", 0, Nothing, 0, 0, Nothing, "", 0, "", 0, KMovScarico, "", 0, 0, 0, 0, CausaleMovimentoDescrizioneCarico, "", ubicazioneDefault2, 0)

                    'verifico il mio risultatodella funzione 
                    If KMovCarico <= 0 Then
                        Throw New Exception("er_kMovCarico_" & objRiga.ChiaveRiga)
                    End If

                    stringaMovConferma &= "" & KMovCarico & ","
                End If

                ' Every key is appended with a trailing comma, and TrimEnd removes it, leaving
                ' a list such as "12,15,16".
                If stringaMovConferma.EndsWith(",") = True Then
                    stringaMovConferma = stringaMovConferma.TrimEnd(",")
                End If

                ' A row with neither earlier nor new movements keeps its stored list
                ' untouched.
                If stringaMovConferma.Trim <> "" Then
                    If settaListaMovConferma(dbData, dbDataTran, objRiga.ChiaveRiga, stringaMovConferma) = False Then
                        Throw New Exception("ER_settaListaMovConferma_" & objRiga.ChiaveRiga)
                    End If
                End If


            Next

            ' Movements already inserted for earlier rows are not undone when a later row
            ' fails. They stay in dbDataTran, which the caller commits or rolls back.
            ConfermaControllo = True

        Catch ex As Exception
            'scrivo il log
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Questa funzione si occupa di verificare se su una riga reso creata con un carcio a magazzino ho inserito delle quantita da smistare nel relativo documento di controllo reso. Ritorna un valore True se la quntita inserita è >0, false qualora non ci sia quantita archiviata a magazzino.
    ''' </summary>
    ''' <param name="KResoComm">Chiave del reso commerciale da verificare.</param>
    ''' <returns>Torna un valore boolean qualora ci sia qualche riga che è  già stata archioviata a magazzino</returns>
    ''' <remarks></remarks>
    Public Function ControllaQuantitaRighePerRicezione(KResoComm As Integer) As Boolean


        ' This opens its own connection with no transaction. Finally closes it when the check
        ' fails part way.
        Dim dbData As New odbc.odbcConnection()
        Dim dbDataTran As odbc.odbcTransaction = Nothing

        Try
            dbData.ConnectionString = Login.DBAziendaString
            dbData.Open()

            ControllaQuantitaRighePerRicezione = ControllaQuantitaRighePerRicezione(dbData, dbDataTran, KResoComm)

            dbData.Close()

        Catch ex As Exception
            'scrivo il log
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If dbData.State <> ConnectionState.Closed Then
                dbData.Close()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Questa funzione si occupa di verificare se su una riga reso creata con un carcio a magazzino ho inserito delle quantita da smistare nel relativo documento di controllo reso. Ritorna un valore True se la quntita inserita è >0, false qualora non ci sia quantita archiviata a magazzino.
    ''' </summary>
    ''' <param name="DBData">Rappresenta la connessione principale come parametro in ingresso passato per reference.</param>
    ''' <param name="KResoComm">Chiave del reso commerciale da verificare.</param>
    ''' <returns>Torna un valore boolean qualora ci sia qualche riga che è  già stata archioviata a magazzino</returns>
    ''' <remarks></remarks>
    Public Function ControllaQuantitaRighePerRicezione(ByRef DBData As odbc.odbcConnection, KResoComm As Integer) As Boolean

        ' Passing Nothing as the transaction runs the queries outside any transaction.
        Try

            'recupero informazioni ddt reso commerciale controllo
            Return ControllaQuantitaRighePerRicezione(DBData, Nothing, KResoComm)

        Catch ex As Exception
            'scrivo il log
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try


    End Function

    ''' <summary>
    ''' Questa funzione si occupa di verificare se su una riga reso creata con un carcio a magazzino ho inserito delle quantita da smistare nel relativo documento di controllo reso. Ritorna un valore True se la quntita inserita è >0, false qualora non ci sia quantita archiviata a magazzino.
    ''' </summary>
    ''' <param name="DBData">Rappresenta la connessione principale come parametro in ingresso passato per reference.</param>
    ''' <param name="DBDataTran">Rappresenta la transazione attiva utilizzata in questa funzione passata per reference.</param>
    ''' <param name="KResoComm">Chiave del reso commerciale da verificare.</param>
    ''' <returns>Torna un valore boolean qualora ci sia qualche riga che è  già stata archioviata a magazzino</returns>
    ''' <remarks></remarks>
    Public Function ControllaQuantitaRighePerRicezione(ByRef DBData As odbc.odbcConnection, ByRef DBDataTran As odbc.odbcTransaction, KResoComm As Integer) As Boolean

        Try

            'recupero le righe del reso commerciale
            Dim ListaRighe As ArrayList = RecuperaRigheReso(DBData, DBDataTran, KResoComm)
            ' A missing list is logged and reported as False, the same result as having no
            ' received rows.
            If ListaRighe Is Nothing Then
                Throw New Exception("er_RecuperaRigheReso_" & KResoComm)
            End If

            Return ControllaQuantitaRighePerRicezione(DBData, DBDataTran, ListaRighe)

        Catch ex As Exception
            'scrivo il log
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try


    End Function


    ''' <summary>
    ''' Questa funzione si occupa di verificare se su una riga reso creata con un carcio a magazzino ho inserito delle quantita da smistare nel relativo documento di controllo reso. Ritorna un valore True se la quntita inserita è >0, false qualora non ci sia quantita archiviata a magazzino.
    ''' </summary>
    ''' <param name="DBData">Rappresenta la connessione principale come parametro in ingresso passato per reference.</param>
    ''' <param name="DBDataTran">Rappresenta la transazione attiva utilizzata in questa funzione passata per reference.</param>
    ''' <param name="ListaRighe">Rappresenta l’array delle righe di reso da pertocollare passare in ingresso</param>
    ''' <returns>Torna un valore boolean qualora ci sia qualche riga che è  già stata archioviata a magazzino</returns>
    ''' <remarks>La funzione scorre le righe passate in ingresso e si ferma alla prima riga con quantità ricevuta maggiore di zero.
    ''' </remarks>
    Public Function ControllaQuantitaRighePerRicezione(ByRef DBData As odbc.odbcConnection, ByRef DBDataTran As odbc.odbcTransaction, ListaRighe As ArrayList) As Boolean

        Try

            Dim TrovataRigaRicevuta As Boolean = False

            ' The scan stops at the first row with a received quantity above zero. An empty
            ' list gives False.
            For Each objRiga As RigaReso In ListaRighe
                'RQtà ricevute > 0 
                If objRiga.QuantitaRicevuta > 0 Then
                    TrovataRigaRicevuta = True
                    Exit For
                End If
            Next

            'ritorno se ho oggetti
            Return TrovataRigaRicevuta

        Catch ex As Exception
            'scrivo il log
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Questa funzione si occupa di verificare se per un reso commerciale sono state ricevute tutte le quantita. Ritorna un valore True se la quntita ricevuta della riga è pari alla quantita ordinata, false qualora ci sia qualche prodotto da ricevere.
    ''' </summary>
    ''' <param name="KResoComm"></param>
    ''' <returns>torna True se hho ricevuto tutto daglio clienti e posso fare il diito controlli entri proceedere, false qualora ci siano deli elementi da ricevere.</returns>
    ''' <remarks></remarks>
    Public Function ControllaQuantitaRighePerControllo(KResoComm As Integer) As Boolean


        ' This opens its own connection with no transaction. Finally closes it when the check
        ' fails part way.
        Dim dbData As New odbc.odbcConnection()
        Dim dbDataTran As odbc.odbcTransaction = Nothing

        Try
            dbData.ConnectionString = Login.DBAziendaString
            dbData.Open()

            ControllaQuantitaRighePerControllo = ControllaQuantitaRighePerControllo(dbData, dbDataTran, KResoComm)

            dbData.Close()

        Catch ex As Exception
            'scrivo il log
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If dbData.State <> ConnectionState.Closed Then
                dbData.Close()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Questa funzione si occupa di verificare se per un reso commerciale sono state ricevute tutte le quantita. Ritorna un valore True se la quntita ricevuta della riga è pari alla quantita ordinata, false qualora ci sia qualche prodotto da ricevere.
    ''' </summary>
    ''' <param name="DBData"></param>
    ''' <param name="KResoComm"></param>
    ''' <returns>torna True se hho ricevuto tutto daglio clienti e posod fare il diito controlli entri proceedere, false qualora ci siano deli elementi da ricevere.</returns>
    ''' <remarks></remarks>
    Public Function ControllaQuantitaRighePerControllo(ByRef DBData As odbc.odbcConnection, KResoComm As Integer) As Boolean

        ' Passing Nothing as the transaction runs the queries outside any transaction.
        Try

            'recupero informazioni ddt reso commerciale controllo
            Return ControllaQuantitaRighePerControllo(DBData, Nothing, KResoComm)

        Catch ex As Exception
            'scrivo il log
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try


    End Function

    ''' <summary>
    ''' Questa funzione si occupa di verificare se per un reso commerciale sono state ricevute tutte le quantita. Ritorna un valore True se la quntita ricevuta della riga è pari alla quantita ordinata, false qualora ci sia qualche prodotto da ricevere.
    ''' </summary>
    ''' <param name="DBData"></param>
    ''' <param name="DBDataTran"></param>
    ''' <param name="KResoComm"></param>
    ''' <returns>torna True se hho ricevuto tutto daglio clienti e posod fare il diito controlli entri proceedere, false qualora ci siano deli elementi da ricevere.</returns>
    ''' <remarks></remarks>
    Public Function ControllaQuantitaRighePerControllo(ByRef DBData As odbc.odbcConnection, ByRef DBDataTran As odbc.odbcTransaction, KResoComm As Integer) As Boolean

        Try

            'recupero le righe del reso commerciale
            Dim ListaRighe As ArrayList = RecuperaRigheReso(DBData, DBDataTran, KResoComm)
            ' A missing list is logged and reported as False, the same result as having rows
            ' still to receive.
            If ListaRighe Is Nothing Then
                Throw New Exception("er_RecuperaRigheReso_" & KResoComm)
            End If

            Return ControllaQuantitaRighePerControllo(DBData, DBDataTran, ListaRighe)

        Catch ex As Exception
            'scrivo il log
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try


    End Function

    ''' <summary>
    ''' Questa funzione verifica se hho ricevuto tutte le righe e tutta la quantita prevista per un reso commerciale in base a quella originariamente prevista..
    ''' </summary>
    ''' <param name="DBData"></param>
    ''' <param name="DBDataTran"></param>
    ''' <param name="ListaRighe"></param>
    ''' <returns>torna True se hho ricevuto tutto daglio clienti e posod fare il diito controlli entri proceedere, false qualora ci siano deli elementi da ricevere.</returns>
    ''' <remarks>torna true se tutte le righe del reso commerciale sono state ricevute ed è possibile inviarlo a controllo altrimanti torno false se manca qualche quantita da ricevere ancora.
    ''' Le fasi della chekundi verifica:
    ''' <list type="number">
    ''' <item>Per ogni riga passata in ingresso somma la quantità ricevuta sulle righe dei ddt collegate alla riga di reso.</item> 
    ''' <item>Confronta la quantità ricevuta con la somma delle quantità a magazzino, rottamate e da sistemare della riga.</item>
    ''' </list>
    ''' </remarks>
    Public Function ControllaQuantitaRighePerControllo(ByRef DBData As odbc.odbcConnection, ByRef DBDataTran As odbc.odbcTransaction, ListaRighe As ArrayList) As Boolean

        Try

            'inizializzo a true il tutto controllato
            Dim tuttoControllato As Boolean = True

            ' An empty list leaves the result True.
            For Each objRiga As RigaReso In ListaRighe

                'RQtà ricevute (almeno uno) e controllo se la quantita ricevuta e differente dalla prevista
                'recuper ola quantita inserita sulle righe dei movimenti

                Dim estrePrec As String = "SELECT SUM(QUANTITA) FROM dt_ddtfor_rows WHERE CHIAVERIGARESO = '" & objRiga.ChiaveRiga & "'"
                ' This sums QUANTITA over the dt_ddtfor_rows rows linked to this return row
                ' through CHIAVERIGARESO.
                Dim cmdrdPrec As New Odbc.OdbcCommand(estrePrec, DBData, DBDataTran)
                Dim isrdPrec As String
                ' With no linked rows SUM gives NULL. Appending "" turns it into an empty
                ' string, so the received quantity stays 0.
                isrdPrec = cmdrdPrec.ExecuteScalar() & ""

                Dim quantitaRicevuta As Decimal = 0
                If (isrdPrec).Trim <> "" Then
                    ' A zero or negative sum is treated as nothing received.
                    If Decimal.Parse((isrdPrec).Trim) > 0 Then
                        quantitaRicevuta = Decimal.Parse((isrdPrec).Trim)
                    End If
                End If

                ' This needs exact equality. For example, 10 received and split as 6 good, 3
                ' scrap and 1 repair passes. A split of 6 plus 3 stops the scan with False,
                ' and so does sorting more than was received.
                If Decimal.Compare(quantitaRicevuta, (objRiga.QuantitaAMagazzino + objRiga.QuantitaRottamati + objRiga.QuantitaDaSistemare)) <> 0 Then
                    tuttoControllato = False
                    Exit For
                End If

            Next

            'ritorno se ho oggetti
            Return tuttoControllato

        Catch ex As Exception
            'scrivo il log
            Utility.LogRecord(ex, Login.Utente)
            ' False also covers query errors, so callers cannot tell them apart from an
            ' incomplete receipt.
            Return False
        End Try


    End Function

    ''' <summary>
    ''' The header insert runs in its own transaction and commits only when a positive key comes
    ''' back. Any other outcome rolls back and returns -1.
    ''' </summary>
    Public Function InserisciTestataReso(Data As Integer, Cliente As String, ClienteFatturazione As String, Numero As String, magaRice As String, magaOK As String, magaRott As String, magaRip As String, Causale As String, Valuta As String, CambioUtilizzato As Decimal, Categoria As String) As Integer

        'genero le connessioni
        Dim dbData As New odbc.odbcConnection()
        Dim dbDataTran As odbc.odbcTransaction = Nothing

        Try

            'apro le connessioni
            dbData.ConnectionString = Login.DBAziendaString
            dbData.Open()

            'apro la transazionee genrale
            dbDataTran = dbData.BeginTransaction()

            Dim KRepCom As Integer = InserisciTestataReso(dbData, dbDataTran, Data, Cliente, ClienteFatturazione, Numero, magaRice, magaOK, magaRott, magaRip, Causale, Valuta, CambioUtilizzato, Categoria)
            ' The inner overload logs its own errors and returns -1 or 0. This check is what
            ' triggers the rollback of a partial insert or counter update.
            If KRepCom <= 0 Then
                Throw New Exception("Er_Insert")
            End If

            ' faccio il commit
            dbDataTran.Commit()
            dbData.Close()
            'ritorno Ok
            Return KRepCom

        Catch ex As Exception
            'ho un errore rollback della transazione
            If dbDataTran IsNot Nothing Then
                ' The transaction is Nothing if opening the connection failed, so there is
                ' nothing to roll back in that case.
                dbDataTran.Rollback()
            End If

            'scrivo il log
            Utility.LogRecord(ex, Login.Utente)

            'ritorno Ko
            Return -1
        Finally
            'controllo a fronte di errori inaspettati se la connessione era aperta per chiuderla correttamente
            If dbData.State <> ConnectionState.Closed Then
                dbData.Close()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Questa funzione si occupa di inserire la testata del documento reso a partire da alcuni campi compilati dall’utente, scrivendo sulla tabella dt_resi_head.
    ''' Il contatto di ritiro viene recuperato tra i contatti del cliente a cui sono assegnati i documenti RESI. Qualora l’inserimento vada a buon fine viene aggiornato il contatore della numerazione.
    ''' </summary>
    ''' <param name="Data"></param>
    ''' <param name="Cliente"></param>
    ''' <param name="ClienteFatturazione"></param>
    ''' <param name="Numero"></param>
    ''' <param name="magaRice"></param>
    ''' <param name="magaOK"></param>
    ''' <param name="magaRott"></param>
    ''' <param name="magaRip"></param>
    ''' <param name="Causale"></param>
    ''' <param name="Valuta"></param>
    ''' <param name="CambioUtilizzato"></param>
    ''' <param name="Categoria"></param>
    ''' <returns>torna il valore della chiave se la insert è andata buon fine, altrimenti ritorna -1.</returns>
    ''' <remarks>La funzione effettua le seguenti operazioni: <br/>
    ''' <list type="number">
    ''' <item>Crea la stringa di insert da eseguire e la passa in esecuzione sul DB nella transazione ricevuta.</item>
    ''' <item>Qualora l’esecuzione vada a buon fine viene ritornata la chiave primaria KRech, estratta come valore massimo della chiave su dt_resi_head per la sessione corrente.</item>
    ''' <item>Qualora ci siano errori la funzione ritorna -1.</item>
    ''' </list>
    ''' </remarks>
    Public Function InserisciTestataReso(ByRef DBdata As odbc.odbcConnection, ByRef DBdataTran As odbc.odbcTransaction, Data As Integer, Cliente As String, ClienteFatturazione As String, Numero As String, magaRice As String, magaOK As String, magaRott As String, magaRip As String, Causale As String, Valuta As String, CambioUtilizzato As Decimal, Categoria As String) As Integer

        ' Errors are logged and -1 is returned without touching DBdataTran, so the caller must
        ' roll back.
        Try
            Dim KCliFor As Integer = 0
            'controllo deposito
            Dim objFuncElem As New FunzioniElementi(Login)
            ' The pick-up contact is the code of the first contact whose DocumentiAssegnati
            ' contains "RESI", matched case-sensitively. With no such contact 0 is stored, and
            ' a non-numeric code raises.
            Dim ListaCF_deposito As ArrayList = objFuncElem.PrelevaAnagraficaContatti(DBdata, DBdataTran, Cliente)
            If Not ListaCF_deposito Is Nothing Then

                If ListaCF_deposito.Count > 0 Then

                    For Each objContatto As FunzioniElementi.AnagraficaContatti In ListaCF_deposito

                        If objContatto.DocumentiAssegnati.IndexOf("RESI") <> -1 Then
                            KCliFor = CInt(objContatto.Codice)
                            Exit For
                        End If

                    Next

                End If

            End If

            'costruisco l'sql relativo all'iserimento della testata
            Dim estrascrivi As String = "INSERT INTO dt_resi_head (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,STATO,DITTA,CHIAVE,DATA,CLIENTE,CLIENTEFATTURAZIONE,NUMERO,STATORESO,ARCHIVIATO,CHIAVEDDT,"
            ' Columns and values are matched by position, and every "?" is bound in order by
            ' the AddWithValue calls below (14 in all). Adding a column means adding its value
            ' at the same position and, for a "?", its parameter at the same place in that
            ' sequence.
            estrascrivi &= "MAGARICE,MAGAOK,MAGAROT,MAGARIP,CAUSALE,VALUTA,CAMBIO,KFATTURACOLL,VETTORE,INVIATOFILERITIRO,CONTATTORITIRO,DATAORARITIRO,DESCNATURAMERCE,PESONETTO,PESOLORDO,TOTALECOLLI,COLLISFUSI,PALLET,PESOPALLET,TOTALEVOLUME,"
            estrascrivi &= "ORAINAP1,ORAFINAP1,ORAINAP2,ORAFINAP2,CATEGORIA,ELABORATO)"
            estrascrivi &= " VALUES(0,?,'',CURRENT_TIMESTAMP,"

            estrascrivi &= "?,?,'',?,"
            ' The key is computed as MAX(CHIAVE)+1 inside the insert itself, so the first
            ' header gets 1.
            estrascrivi &= "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_resi_head AS NEWK),"
            ' Data is written as the raw yyyyMMdd integer.
            estrascrivi &= Data & ","
            estrascrivi &= "?,"
            estrascrivi &= "?,"
            estrascrivi &= "?,"
            estrascrivi &= 0 & ","
            estrascrivi &= "0,"
            estrascrivi &= "'',"
            estrascrivi &= "?,"
            estrascrivi &= "?,"
            estrascrivi &= "?,"
            estrascrivi &= "?,"
            estrascrivi &= "?,"
            estrascrivi &= "?,"
            ' The rate is rounded to six decimals and a decimal comma is turned into a dot for
            ' the SQL literal, so 1,23456789 becomes 1.234568.
            estrascrivi &= Decimal.Round(CambioUtilizzato, 6).ToString.Replace(",", ".") & ","
            estrascrivi &= "'',"
            estrascrivi &= "'',"
            estrascrivi &= "0,"
            estrascrivi &= KCliFor & ","
            ' Data must have at least eight digits, as yyyyMMdd. It becomes 'yyyy-MM-dd
            ' 00:00:00' with two spaces before the time. A shorter value makes Substring raise
            ' and the method return -1.
            estrascrivi &= "'" & Data.ToString.Substring(0, 4) & "-" & Data.ToString.Substring(4, 2) & "-" & Data.ToString.Substring(6, 2) & "  00:00:00',"
            estrascrivi &= "'',"
            estrascrivi &= "0,0,0,0,0,0,0,"
            estrascrivi &= "0,0,0,0,"
            estrascrivi &= "?,"
            estrascrivi &= "0)"

            'costruisco il command da eseguire
            Dim cmd As New Odbc.OdbcCommand(estrascrivi, DBdata, DBdataTran)
            ' SessionID fills USERINUSE and is also the filter used below to read the new key
            ' back.
            cmd.Parameters.AddWithValue("?", Login.SessionID & "")
            cmd.Parameters.AddWithValue("?", Login.Utente & "")
            cmd.Parameters.AddWithValue("?", Login.ApplicazioneDelTab & "")
            cmd.Parameters.AddWithValue("?", Login.Azienda & "")
            cmd.Parameters.AddWithValue("?", Cliente & "")
            cmd.Parameters.AddWithValue("?", ClienteFatturazione & "")
            cmd.Parameters.AddWithValue("?", Numero & "")
            cmd.Parameters.AddWithValue("?", magaRice & "")
            cmd.Parameters.AddWithValue("?", magaOK & "")
            cmd.Parameters.AddWithValue("?", magaRott & "")
            cmd.Parameters.AddWithValue("?", magaRip & "")
            cmd.Parameters.AddWithValue("?", Causale & "")
            cmd.Parameters.AddWithValue("?", Valuta & "")
            cmd.Parameters.AddWithValue("?", Categoria & "")

            'controllo e eseguo
            If cmd.ExecuteNonQuery <> 1 Then
                'errore: esco senza confermare
                Throw New Exception
            Else

                Dim KRech As Integer = 0

                'recuper ola chiave primaria per notificarla al chiamante
                estrascrivi = "SELECT MAX(CHIAVE) FROM dt_resi_head WHERE USERINUSE=?"
                cmd = New Odbc.OdbcCommand(estrascrivi, DBdata, DBdataTran)
                cmd.Parameters.AddWithValue("?", Login.SessionID & "")
                Dim isrdKR As String = cmd.ExecuteScalar() & ""
                ' If nothing is found, KRech stays 0 and the method carries on and returns 0.
                ' The wrapper treats that as a failure.
                If isrdKR <> "" Then
                    KRech = Integer.Parse(isrdKR)
                End If

                'aggiorno contatore numerazione testata
                Dim ObjFuncWebDRC As New FunzioniPegasoWeb(Login)
                Dim OBJFuncAnag As New FunzioniAnagrafiche(Login)

                ' An unknown causale makes the method return -1 after the header row was
                ' already inserted. The caller's rollback removes it.
                Dim objCausale As FunzioniAnagrafiche.CausaleAcquisto = OBJFuncAnag.RecuperaCausaleAcquisto(DBdata, DBdataTran, Causale)
                If (objCausale.Codice).Trim = "" Then
                    Throw New Exception("er_RecuperaCausaleAcquisto_" & Causale)
                End If

                ' Only the first value of the returned collection is used as the RESCOM
                ' numbering configurations. An empty list raises.
                Dim ListaCausaliResiFor As ArrayList = ObjFuncWebDRC.recuperaConfNumDocDaCausale(DBdata, DBdataTran, "RESCOM", FunzioniAnagrafiche.TipoCausale.Nessuno, objCausale.TipoCausale, objCausale.Codice).Values(0)
                If ListaCausaliResiFor.Count <= 0 Then
                    Throw New Exception("er_recuperaConfNumDocDaCausale_RESCOM")
                End If

                ' The counter is set for the year taken from the first four digits of Data. It
                ' runs inside the same transaction as the insert, so in the wrapper both
                ' commit or roll back together.
                If SettaContatoreNumeroResoComm(DBdata, DBdataTran, Numero, CInt(Data.ToString.Substring(0, 4)), ListaCausaliResiFor) = False Then
                    Throw New Exception("er_SettaContatoreNumeroResoComm")
                End If

                'ok ritorno il KRech appena inseritio
                Return KRech
            End If


        Catch ex As Exception
            'scrivo il log
            Utility.LogRecord(ex, Login.Utente)

            'ritorno Ko
            Return -1
        End Try

    End Function

    ''' <summary>
    ''' Questa funzione actrhivia un documento direttamente in visualuzzazzionee nel archivio firle ad un documento di reso rommerciale.
    ''' </summary>
    ''' <param name="DBdata"></param>
    ''' <param name="DBdataTran"></param>
    ''' <param name="KReso"></param>
    ''' <param name="tipoDoc"></param>
    ''' <param name="NumeroReso"></param>
    ''' <param name="DataReso"></param>
    ''' <param name="tipoRiferimento"></param>
    ''' <param name="codeRiferimento"></param>
    ''' <param name="EleIntestatario"></param>
    ''' <returns>torna true se la funzione va a buon fine e il file viene archioviato correttamente, false in caso di errore.</returns>
    ''' <remarks></remarks>
    Private Function InserisciTestataReso_ArchiviaDoc(ByRef DBdata As odbc.odbcConnection, ByRef DBdataTran As odbc.odbcTransaction, KReso As Integer, tipoDoc As String, NumeroReso As String, DataReso As Integer, tipoRiferimento As String, codeRiferimento As String, EleIntestatario As String) As Boolean

        ' Any error, including a DataReso that is not a valid yyyyMMdd date, is logged and
        ' gives False. DBdataTran is left to the caller.
        Try

            Dim documento As Integer = -1

            ' The archived file is always recorded with the pdf extension.
            Dim estensione As String = "pdf"
            Dim descrizioneFile As String = ""
            ' Only "IT" in any case gives the Italian description.
            If Login.Lingua.ToUpper = "IT" Then
                ' DataReso is parsed with invariant formats. The "/" in the output format is
                ' replaced by the session culture's date separator.
                descrizioneFile &= "Reso Commerciale n. " & NumeroReso & " del " & Date.ParseExact(DataReso, "yyyyMMdd", New Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy")
            Else
                descrizioneFile &= "Commercial Return n." & NumeroReso & " of " & Date.ParseExact(DataReso, "yyyyMMdd", New Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy")
            End If


            'Salvo il file in archivio documentale 
            Dim objDocum As New FunzioniDocumentale(Login)
            Dim resultInsert As Integer = objDocum.SalvaFile_insert(DBdata, DBdataTran, "", KReso, descrizioneFile, tipoDoc, NumeroReso, tipoRiferimento, codeRiferimento, Login.Utente, documento, estensione, DataReso, FunzioniDocumentale.TipoPercorso.PWArchivio, 0, EleIntestatario, Date.Now, 0)

            ' A result of zero or less counts as a failed archive insert.
            If resultInsert <= 0 Then
                Throw New Exception("er_SalvaFile_insert")
            End If

            Return True

        Catch ex As Exception
            'scrivo il log
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function


#End Region


End Class
