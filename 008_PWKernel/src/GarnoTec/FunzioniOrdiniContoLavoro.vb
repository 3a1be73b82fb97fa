Imports PWKernel
Imports TelnoVan.TelnoVan
Imports GarnoTec.FunzioniCommesseProduzione
Imports System.Security.Cryptography
Imports Ionic.Zip

Namespace Global.PWKernel
Partial Public Class FunzioniOrdiniContoLavoro

#Region "PARTE DEGLI IMBALLI DELLE RIGHE ORDINI CONTO LAVORO"
    Private Login As TelnoVan.TelnoVan.StrutturaLogin
    Private Utility As TelnoVan.TelnoVan

    ''' <summary>
    ''' Recupera un imballo per un ID imballo, DA USARE SE LA CONNESSIONE E' GIA' APERTA E CHIUSA DALL'ESTERNO
    ''' </summary>
    ''' <param name="DBdata">Istanza della connessione al database da utilizzare</param>
    ''' <param name="DBdataTran">Transazione database da utilizzare ai fini del ripristino</param>
    ''' <returns>ArrayList con gli imballi associati alla riga</returns>
    ''' <remarks></remarks>
    Public Function RecuperaImballiRigaOrdine(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveRiga As Integer) As ArrayList
        Try
            Dim listaImballi_Result As New ArrayList

            Dim _comando As String = "SELECT * FROM dt_ordter_rows_imb " & _
                "WHERE CHIAVERIGAORDINE=" & ChiaveRiga
            Dim cmdLeggi As Odbc.OdbcCommand = Nothing
            ' A command on a connection with a pending transaction must carry that transaction, so
            ' the transaction is attached whenever one is given.
            If DBdataTran Is Nothing Then
                cmdLeggi = New Odbc.OdbcCommand(_comando, DBdata)
            Else
                cmdLeggi = New Odbc.OdbcCommand(_comando, DBdata, DBdataTran)
            End If
            Dim dtsLeggi As New Odbc.OdbcDataAdapter(cmdLeggi)
            Dim dtRecord As New DataTable
            dtsLeggi.Fill(dtRecord)

            Dim enumRighe As IEnumerator = dtRecord.Rows.GetEnumerator
            While enumRighe.MoveNext
                ' The enumerator is passed positioned on the current row, and one structure is
                ' built per row.
                listaImballi_Result.Add(RiempiStrutturaImballoRigaOrdine(enumRighe))
            End While
            Return listaImballi_Result

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Nothing signals an error, while a row with no packaging returns an empty list.
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Recupera un imballo per un ID imballo
    ''' </summary>
    ''' <returns>Struttura con l'imballo della riga di ordine</returns>
    ''' <remarks></remarks>
    Public Function RecuperaImballoRigaOrdine(ByVal ChiaveImballo As Integer) As ImballoRigaOrdine
        Dim cn As New Odbc.OdbcConnection
        Try
            cn.ConnectionString = Login.DBAziendaString
            cn.Open()
            ' No transaction is needed here because this only reads.
            Dim _imballo As ImballoRigaOrdine = RecuperaImballoRigaOrdine(cn, Nothing, ChiaveImballo)
            cn.Close()

            Return _imballo

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            ' This closes the connection when an exception skipped the Close above.
            If cn.State <> ConnectionState.Closed Then cn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Recupera un imballo per un ID imballo, DA USARE SE LA CONNESSIONE E' GIA' APERTA E CHIUSA DALL'ESTERNO
    ''' </summary>
    ''' <param name="DBdata">Istanza della connessione al database da utilizzare</param>
    ''' <returns>Struttura con l'imballo della riga di ordine</returns>
    ''' <remarks></remarks>
    Public Function RecuperaImballoRigaOrdine(ByRef DBdata As Odbc.OdbcConnection, ByVal ChiaveImballo As Integer) As ImballoRigaOrdine
        Try
            Return RecuperaImballoRigaOrdine(DBdata, Nothing, ChiaveImballo)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Recupera un imballo per un ID imballo, DA USARE SE LA CONNESSIONE E' GIA' APERTA E CHIUSA DALL'ESTERNO
    ''' </summary>
    ''' <param name="DBdata">Istanza della connessione al database da utilizzare</param>
    ''' <param name="DBdataTran">Transazione database da utilizzare ai fini del ripristino</param>
    ''' <returns>Struttura con l'imballo della riga di ordine</returns>
    ''' <remarks></remarks>
    Public Function RecuperaImballoRigaOrdine(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveImballo As Integer) As ImballoRigaOrdine
        Try
            ' With no matching row, an empty structure is returned rather than Nothing. Nothing is
            ' returned only on error.
            Dim _imballoRet As New ImballoRigaOrdine

            Dim _comando As String = "SELECT * FROM dt_ordter_rows_imb " & _
                "WHERE CHIAVE=" & ChiaveImballo
            Dim cmdLeggi As Odbc.OdbcCommand = Nothing
            ' A command on a connection with a pending transaction must carry that transaction, so
            ' the transaction is attached whenever one is given.
            If DBdataTran Is Nothing Then
                cmdLeggi = New Odbc.OdbcCommand(_comando, DBdata)
            Else
                cmdLeggi = New Odbc.OdbcCommand(_comando, DBdata, DBdataTran)
            End If
            Dim dtsLeggi As New Odbc.OdbcDataAdapter(cmdLeggi)
            Dim dtRecord As New DataTable
            dtsLeggi.Fill(dtRecord)

            Dim enumRighe As IEnumerator = dtRecord.Rows.GetEnumerator
            While enumRighe.MoveNext
                ' If several rows matched, the last one read would win.
                _imballoRet = RiempiStrutturaImballoRigaOrdine(enumRighe)
            End While
            Return _imballoRet

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Inserisce un imballo della riga di ordine automaticamente impostando le quantità
    ''' </summary>
    ''' <param name="ChiaveRigaOrdine">Chiave della riga su cui inserire l'imballo</param>
    ''' <returns>TRUE = inserito , FALSE = errore</returns>
    ''' <remarks></remarks>
    Public Function InserisciImballoAutoRigaOrdine(ByVal ChiaveRigaOrdine As Integer, ByVal ForzaQuantitaGruppoImballi As Decimal) As Boolean
        Dim cn As New Odbc.OdbcConnection
        Dim tn As Odbc.OdbcTransaction = Nothing
        Try
            cn.ConnectionString = Login.DBAziendaString
            cn.Open()
            tn = cn.BeginTransaction()

            'LANCIO LA QUERY DI CREAZIONE
            Dim _risultato As Boolean = InserisciImballoAutoRigaOrdine(cn, tn, ChiaveRigaOrdine, ForzaQuantitaGruppoImballi)

            ' A False result is turned into an exception so that the Catch rolls back the
            ' transaction.
            If Not _risultato Then Throw New Exception("er_InserisciImballoAutoRigaOrdine")
            tn.Commit()
            cn.Close()

            Return _risultato

        Catch ex As Exception
            ' tn is still Nothing if Open or BeginTransaction failed, so there is nothing to roll
            ' back.
            If tn IsNot Nothing Then tn.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' This closes the connection when an exception skipped the Close above.
            If cn.State <> ConnectionState.Closed Then cn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Inserisce un imballo della riga di ordine automaticamente impostando le quantità, DA USARE SE LA CONNESSIONE E' GIA' APERTA E CHIUSA DALL'ESTERNO
    ''' </summary>
    ''' <param name="DBdata">Istanza della connessione al database da utilizzare</param>
    ''' <param name="DBdataTran">Transazione database da utilizzare ai fini del ripristino</param>
    ''' <param name="ChiaveRigaOrdine">Chiave della riga su cui inserire gli imballi calcolati</param>
    ''' <returns>TRUE = inserito , FALSE = errore</returns>
    ''' <remarks></remarks>
    Public Function InserisciImballoAutoRigaOrdine(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveRigaOrdine As Integer, ByVal ForzaQuantitaGruppoImballi As Decimal) As Boolean
        Try
            Dim fn As New FunzioniAnagrafiche(Login)
            Dim fp As New FunzioniProdotti(Login)

            'SOLAMENTE SE LA RIGA E' DI TIPO PRODOTTO FISICO CERCO PER GLI IMBALLI
            Dim _rigaOrdine As RigaOrdineContoLavoro = RecuperaRigaOrdineContoLavoro(DBdata, DBdataTran, ChiaveRigaOrdine,
                                                                                     False, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
            ' A row that is not found comes back with a key <= 0 and aborts before anything is
            ' written.
            If _rigaOrdine.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaOrdineContoLavoro_" & ChiaveRigaOrdine)

            'CERCO LO ' IMBALLO DEL PRODOTTO
            Dim lista As ArrayList = fp.RecuperaImballiProdotto(DBdata, DBdataTran, _rigaOrdine.Prodotto, _rigaOrdine.Fornitore, False) 'NON CERCO SOLO I DEFAULT
            ' Only packaging usable for subcontracting, for subcontracting production, or for all
            ' uses is processed. Other modes are skipped silently.
            For Each _prodottoRientro As FunzioniProdotti.ImballoProdotto In lista
                If _prodottoRientro.ModalitaUtilizzo = FunzioniProdotti.ModalitaUtilizzoImballo.PerContoLavoro OrElse
                    _prodottoRientro.ModalitaUtilizzo = FunzioniProdotti.ModalitaUtilizzoImballo.PerContoLavoroProduz OrElse
                    _prodottoRientro.ModalitaUtilizzo = FunzioniProdotti.ModalitaUtilizzoImballo.PerAll Then

                    ' A packaging entry with a blank group produces no rows, and the method still
                    ' returns True.
                    If (_prodottoRientro.GruppoImballo & "").Trim <> "" Then
                        Dim _gruppo As FunzioniAnagrafiche.GruppoImballi = fn.RecuperaGruppoImballi(DBdata, DBdataTran, _prodottoRientro.GruppoImballo)
                        ' A group that cannot be found is an error, so no partial rows from this
                        ' call are kept once the caller rolls back.
                        If (_gruppo.Codice & "").Trim = "" Then Throw New Exception("er_RecuperaGruppoImballi_" & _prodottoRientro.GruppoImballo)

                        'CALCOLO PER QUANTI CONTENITORI DI DIVIDE LA QUANTITA'
                        Dim _quantitaContenitori As Decimal = Math.Ceiling(_rigaOrdine.Quantita / _gruppo.Capacita)
                        'SE E' IMPOSTATO LO SCARTO DEI BLISTER O SCATOLE LO APPLICO
                        If ForzaQuantitaGruppoImballi > 0 Then
                            ' Only a positive forced count overrides the computed one. Zero or a
                            ' negative value keeps the calculation.
                            _quantitaContenitori = ForzaQuantitaGruppoImballi
                        End If

                        '''' CALCOLO ID IMBALLO --- NON CI SARANNO OGNI VOLTA VARI GRUPPI
                        Dim _chiaveImballo As Integer = 1
                        ' Computed once per group, so the header row and all its component rows
                        ' share the same CHIAVEIMBALLO. An empty result (NULL & "") means no rows
                        ' yet, and the key starts at 1.
                        Dim sSQL As String = "SELECT MAX(CHIAVEIMBALLO) FROM dt_ordter_rows_imb"
                        Dim cmdMax As New Odbc.OdbcCommand(sSQL, DBdata, DBdataTran)
                        Dim _tmp As String = cmdMax.ExecuteScalar & ""
                        If _tmp.Trim <> "" Then _chiaveImballo = Integer.Parse(_tmp) + 1

                        'INSERISCO NEL DB GLI IMBALLI
                        Dim iLog As Integer = InserisciImballoRigaOrdine_Dati(DBdata, DBdataTran, ChiaveRigaOrdine, _rigaOrdine.ChiaveOrdine, _chiaveImballo,
                                                                              _gruppo.Codice, "", _quantitaContenitori, _gruppo.Capacita, _rigaOrdine.Quantita,
                                                                              FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi.NonGestito, 0, FunzioniAnagrafiche.TipoComponenteGruppoImballi.NonGestito)
                        If iLog <= 0 Then Throw New Exception("er_InserisciImballoOrdine_Dati")

                        'PER OGNI GRUPPO CERCO I COMPONENTI COSI DA DETTAGLIARE GLI IMBALLI UTILIZZATI
                        Dim listaComponenti As ArrayList = fn.RecuperaListaComponentiGruppoImballi(DBdata, DBdataTran, _gruppo.Codice)
                        For Each _compImballo As FunzioniAnagrafiche.ComponenteGruppoImballi In listaComponenti
                            'CONTROLLO CHE IL PRODOTTO ESISTA, ALTRIMENTI NON POSSO CONTINUARE
                            If (fp.PrelevaProdotto(DBdata, DBdataTran, _compImballo.Componente, False, False).Codice & "").Trim = "" Then
                                Throw New Exception("er_ProdottoComponente")
                            End If

                            'PER IL VALORE DA IMPOSTARE ALLA RIGA, DIVIDO LA QUANTITA' DA CONSEGNARE CON LA CAPACITA' DEL COMPONENTE...
                            Dim _dcapacita As Decimal = _rigaOrdine.Quantita / _compImballo.CapacitaComponente

                            'SE LA CAPACITA' HA UN MULTIPLO DI ARROTONDAMENTO..
                            If _compImballo.MultiploArrotondamento > 0 Then
                                If (_dcapacita Mod _compImballo.MultiploArrotondamento) > 0 Then
                                    ' Rounds up to the next multiple. For example, 20.8333 with a
                                    ' multiple of 5 leaves a remainder of 0.8333, so
                                    ' Truncate(4.1666) * 5 + 5 gives 25.
                                    _dcapacita = Math.Truncate(_dcapacita / _compImballo.MultiploArrotondamento) * _compImballo.MultiploArrotondamento + _compImballo.MultiploArrotondamento
                                Else
                                    ' An exact multiple is kept as it is, for example 20 with a
                                    ' multiple of 5 stays 20. A negative remainder also lands here
                                    ' and is truncated toward zero.
                                    _dcapacita = Math.Truncate(_dcapacita / _compImballo.MultiploArrotondamento) * _compImballo.MultiploArrotondamento
                                End If
                            End If

                            'SE SONO IN SCARTO DEI BLISTER E NON E' UN MULTIPLO DI ARROTONDAMENTO ALLORA DIVIDO
                            If ForzaQuantitaGruppoImballi > 0 Then
                                ' The forced count replaces the computed value only for the outer
                                ' component whose capacity equals the group capacity. All other
                                ' components keep their rounded quotient.
                                If _gruppo.Capacita = _compImballo.CapacitaComponente AndAlso _compImballo.TipoComponente = FunzioniAnagrafiche.TipoComponenteGruppoImballi.Esterno Then
                                    'MODIFICO LA QUANTITA' IMBALLI CON QUELLA IMPOSTATA E NON CALCOLATA AUTOMATICAMENTE
                                    _dcapacita = _quantitaContenitori
                                End If
                            End If

                            iLog = InserisciImballoRigaOrdine_Dati(DBdata, DBdataTran, ChiaveRigaOrdine, _rigaOrdine.ChiaveOrdine, _chiaveImballo,
                                                                   _compImballo.CodiceGruppoImballi, _compImballo.Componente, _dcapacita,
                                                                   _compImballo.CapacitaComponente, _rigaOrdine.Quantita, _compImballo.ScaricoComponente,
                                                                   _compImballo.MultiploArrotondamento, _compImballo.TipoComponente)
                            If iLog <= 0 Then Throw New Exception("er_InserisciImballoOrdine_Dati")
                        Next
                    End If
                End If
            Next

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Inserisce un imballo nella riga ordine impostando tutto in maniera manuale
    ''' </summary>
    ''' <param name="ChiaveRigaOrdine">Chiave righa ordine</param>
    ''' <param name="ChiaveOrdine">Chiave ordine</param>
    ''' <param name="CodiceGruppoImballi">Codice gruppo imballi</param>
    ''' <returns>TRUE = inserito , FALSE = errore</returns>
    ''' <remarks></remarks>
    Public Function InserisciGruppoImballiOrdine(ByVal ChiaveRigaOrdine As Integer, ByVal ChiaveOrdine As Integer, ByVal CodiceGruppoImballi As String,
                                                 ByVal QuantitaAssegnata As Decimal, ByVal ForzaQuantitaGruppoImballi As Decimal) As Boolean
        Dim cn As New Odbc.OdbcConnection
        Dim tn As Odbc.OdbcTransaction = Nothing
        Try
            cn.ConnectionString = Login.DBAziendaString
            cn.Open()
            tn = cn.BeginTransaction()

            'LANCIO LA QUERY DI CREAZIONE
            If Not InserisciGruppoImballiOrdine(cn, tn, ChiaveRigaOrdine, ChiaveOrdine, CodiceGruppoImballi, QuantitaAssegnata, ForzaQuantitaGruppoImballi) Then Throw New Exception("er_InserisciGruppoImballiOrdine")

            tn.Commit()
            cn.Close()
            Return True

        Catch ex As Exception
            ' tn is still Nothing if Open or BeginTransaction failed, so there is nothing to roll
            ' back.
            If tn IsNot Nothing Then tn.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If cn.State <> ConnectionState.Closed Then cn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Inserisce un imballo nella riga ordine impostando tutto in maniera manuale
    ''' DA USARE LA CONNESSIONE E' GIA' APERTA E CHIUSA DALL'ESTERNO
    ''' </summary>
    ''' <param name="DBdata">Istanza della connessione al database da utilizzare</param>
    ''' <param name="DBdataTran">Transazione database da utilizzare ai fini del ripristino</param>
    ''' <param name="ChiaveRigaOrdine">Chiave righa ordine</param>
    ''' <param name="ChiaveOrdine">Chiave ordine</param>
    ''' <param name="CodiceGruppoImballi">Codice gruppo imballi</param>
    ''' <returns>TRUE = inserito , FALSE = errore</returns>
    ''' <remarks></remarks>
    Public Function InserisciGruppoImballiOrdine(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveRigaOrdine As Integer,
                                                 ByVal ChiaveOrdine As Integer, ByVal CodiceGruppoImballi As String,
                                                 ByVal QuantitaAssegnata As Decimal, ByVal ForzaQuantitaGruppoImballi As Decimal) As Boolean
        Try
            Dim fn As New FunzioniAnagrafiche(Login)
            Dim _gruppo As FunzioniAnagrafiche.GruppoImballi = fn.RecuperaGruppoImballi(DBdata, DBdataTran, CodiceGruppoImballi)
            ' A group that cannot be found comes back with a blank code and aborts the insert.
            If (_gruppo.Codice & "").Trim = "" Then Throw New Exception("er_RecuperaGruppoImballi")

            'CALCOLO PER QUANTI CONTENITORI DI DIVIDE LA QUANTITA'
            Dim _quantitaContenitori As Decimal = Math.Ceiling(QuantitaAssegnata / _gruppo.Capacita)
            'SE E' IMPOSTATO LO SCARTO DEI BLISTER O SCATOLE LO APPLICO
            If ForzaQuantitaGruppoImballi > 0 Then
                ' Only a positive forced count overrides the computed one. Zero or a negative
                ' value keeps the calculation.
                _quantitaContenitori = ForzaQuantitaGruppoImballi
            End If

            '''' CALCOLO ID IMBALLO --- NON CI SARANNO OGNI VOLTA VARI GRUPPI
            Dim _chiaveImballo As Integer = 1
            ' Computed once per group, so the header row and all its component rows share the same
            ' CHIAVEIMBALLO. An empty result means no rows yet, and the key starts at 1.
            Dim sSQL As String = "SELECT MAX(CHIAVEIMBALLO) FROM dt_ordter_rows_imb"
            Dim cmdMax As New Odbc.OdbcCommand(sSQL, DBdata, DBdataTran)
            Dim _tmp As String = cmdMax.ExecuteScalar & ""
            If _tmp.Trim <> "" Then _chiaveImballo = Integer.Parse(_tmp) + 1

            'INSERISCO NEL DB GLI IMBALLI
            Dim iLog As Integer = InserisciImballoRigaOrdine_Dati(DBdata, DBdataTran, ChiaveRigaOrdine, ChiaveOrdine, _chiaveImballo, _gruppo.Codice, "",
                                                                  _quantitaContenitori, _gruppo.Capacita, QuantitaAssegnata, FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi.NonGestito,
                                                                  0, FunzioniAnagrafiche.TipoComponenteGruppoImballi.NonGestito)
            If iLog <= 0 Then Throw New Exception("er_InserisciImballoOrdine_Dati")

            'PER OGNI GRUPPO CERCO I COMPONENTI COSI DA DETTAGLIARE GLI IMBALLI UTILIZZATI
            Dim listaComponenti As ArrayList = fn.RecuperaListaComponentiGruppoImballi(DBdata, DBdataTran, _gruppo.Codice)
            For Each _comp As FunzioniAnagrafiche.ComponenteGruppoImballi In listaComponenti
                'PER IL VALORE DA IMPOSTARE ALLA RIGA, DIVIDO LA QUANTITA' DA CONSEGNARE CON LA CAPACITA' DEL COMPONENTE...
                Dim _dcapacita As Decimal = QuantitaAssegnata / _comp.CapacitaComponente

                'SE LA CAPACITA' HA UN MULTIPLO DI ARROTONDAMENTO..
                If _comp.MultiploArrotondamento > 0 Then
                    If (_dcapacita Mod _comp.MultiploArrotondamento) > 0 Then
                        ' Rounds up to the next multiple. For example, 20.8333 with a multiple of
                        ' 5 gives 25, while an exact 20 stays 20.
                        _dcapacita = Math.Truncate(_dcapacita / _comp.MultiploArrotondamento) * _comp.MultiploArrotondamento + _comp.MultiploArrotondamento
                    Else
                        _dcapacita = Math.Truncate(_dcapacita / _comp.MultiploArrotondamento) * _comp.MultiploArrotondamento
                    End If
                End If

                'SE SONO IN SCARTO DEI BLISTER E NON E' UN MULTIPLO DI ARROTONDAMENTO ALLORA DIVIDO
                If ForzaQuantitaGruppoImballi > 0 Then
                    ' The forced count replaces the computed value only for the outer component
                    ' whose capacity equals the group capacity. All other components keep their
                    ' rounded quotient.
                    If _gruppo.Capacita = _comp.CapacitaComponente AndAlso _comp.TipoComponente = FunzioniAnagrafiche.TipoComponenteGruppoImballi.Esterno Then
                        'MODIFICO LA QUANTITA' IMBALLI CON QUELLA IMPOSTATA E NON CALCOLATA AUTOMATICAMENTE
                        _dcapacita = _quantitaContenitori
                    End If
                End If

                iLog = InserisciImballoRigaOrdine_Dati(DBdata, DBdataTran, ChiaveRigaOrdine, ChiaveOrdine, _chiaveImballo, _comp.CodiceGruppoImballi,
                                                       _comp.Componente, _dcapacita, _comp.CapacitaComponente, QuantitaAssegnata, _comp.ScaricoComponente,
                                                       _comp.MultiploArrotondamento, _comp.TipoComponente)
                If iLog <= 0 Then Throw New Exception("er_InserisciImballoOrdine_Dati")
            Next

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Inserisce un imballo della riga di ordine impostando le quantità passate
    ''' </summary>
    ''' <param name="ChiaveRigaOrdine">Chiave della riga su cui inserire gli imballi calcolati</param>
    ''' <param name="QuantitaImballi">Quantità di imballo calcolate automaticamente</param>
    ''' <param name="CapacitaImballo">Capacità dell'imballo</param>
    ''' <param name="QuantitaAssegnata">Parte della quantità della riga che usa questo imballo</param>
    ''' <returns>Chiave dell'imballo inserito</returns>
    ''' <remarks></remarks>
    Private Function InserisciImballoRigaOrdine_Dati(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveRigaOrdine As Integer,
                                                    ByVal ChiaveOrdine As Integer, ByVal ChiaveImballo As Integer,
                                                    ByVal CodiceGruppoImballi As String, ByVal CodiceComponente As String,
                                                    ByVal QuantitaImballi As Decimal, ByVal CapacitaImballo As Decimal, ByVal QuantitaAssegnata As Decimal, ByVal ScaricoComponente As FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi,
                                                    ByVal MultiploArrotondamento As Integer, ByVal TipoComponente As FunzioniAnagrafiche.TipoComponenteGruppoImballi) As Integer
        Try
            Dim iChiaveRet As Integer = 1

            'CALCOLO LA CHIAVE DELL'IMBALLO SU QUELLA DELLA RIGA
            Dim sSQL As String = "SELECT MAX(CHIAVE) FROM dt_ordter_rows_imb"
            Dim cmdMax As New Odbc.OdbcCommand(sSQL, DBdata, DBdataTran)
            Dim _tmp As String = cmdMax.ExecuteScalar & ""
            If _tmp.Trim <> "" Then iChiaveRet = Integer.Parse(_tmp) + 1

            sSQL = "INSERT INTO dt_ordter_rows_imb (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,"
            sSQL += "CHIAVE,CHIAVERIGAORDINE,CHIAVEORDINE,CHIAVEIMBALLO,CODICEGRUPPOIMBALLI,CODICECOMPONENTE,QUANTITAIMBALLI,CAPACITAIMBALLO,QUANTITAASSEGNATA,"
            sSQL += "SCARICOCOMPONENTE,MULTIPLOARROTONDAMENTO,TIPOCOMPONENTE)"
            ' The ? placeholders are positional under ODBC and parameter names are ignored, so the
            ' AddWithValue calls below must stay in this order: user, program, company, group
            ' code, component code.
            sSQL += " VALUES(0,'','',CURRENT_TIMESTAMP,?,?,?,'',"
            sSQL += iChiaveRet & ","
            sSQL += ChiaveRigaOrdine & ","
            sSQL += ChiaveOrdine & ","
            sSQL += ChiaveImballo & ","
            sSQL += "?,"
            sSQL += "?,"
            ' ToString follows the current culture, so a comma decimal separator is turned into a
            ' dot for the SQL literal. For example, 20,833333 becomes 20.833333. Inserts keep 6
            ' decimals.
            sSQL += Math.Round(QuantitaImballi, 6).ToString.Replace(",", ".") & ","
            sSQL += Math.Round(CapacitaImballo, 6).ToString.Replace(",", ".") & ","
            sSQL += Math.Round(QuantitaAssegnata, 6).ToString.Replace(",", ".") & ","
            ' Only these three modes are mapped. Any other value appends nothing, the database
            ' rejects the statement, and -1 is returned.
            Select Case ScaricoComponente
                Case FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi.NonGestito
                    sSQL += "'N',"
                Case FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi.Versamento
                    sSQL += "'V',"
                Case FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi.Spedizione
                    sSQL += "'S',"
            End Select
            sSQL += MultiploArrotondamento & ","
            ' Only these three types are mapped. Any other value leaves the statement
            ' unterminated, it fails, and -1 is returned.
            Select Case TipoComponente
                Case FunzioniAnagrafiche.TipoComponenteGruppoImballi.NonGestito
                    sSQL += "'N')"
                Case FunzioniAnagrafiche.TipoComponenteGruppoImballi.Esterno
                    sSQL += "'E')"
                Case FunzioniAnagrafiche.TipoComponenteGruppoImballi.Interno
                    sSQL += "'I')"
            End Select

            Dim cmdWrite As New Odbc.OdbcCommand(sSQL, DBdata, DBdataTran)
            cmdWrite.Parameters.AddWithValue("PWUTENTE", Login.Utente & "")
            cmdWrite.Parameters.AddWithValue("PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            cmdWrite.Parameters.AddWithValue("DITTA", Login.Azienda & "")
            cmdWrite.Parameters.AddWithValue("CODICEGRUPPOIMBALLI", CodiceGruppoImballi & "")
            cmdWrite.Parameters.AddWithValue("CODICECOMPONENTE", CodiceComponente & "")
            ' Exactly one row must be written; anything else is treated as an error.
            If cmdWrite.ExecuteNonQuery() <> 1 Then Throw New Exception("er_InserisciImballoRigaOrdine")

            ' Returns the new row's CHIAVE, not ChiaveImballo. Callers treat any value <= 0 as
            ' failure, and -1 is returned on any error.
            Return iChiaveRet
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Effettua le modifiche sulle quantità della riga ordine
    ''' </summary>
    ''' <param name="ChiaveImballo">Chiave dell'imballo da modificare</param>
    ''' <param name="QuantitaImballi">Quantità effettive dell'imballo</param>
    ''' <param name="QuantitaAssegnata">Quantità imballo assegnata come parte del totale della riga di ordine</param>
    ''' <returns>TRUE = modificato , FALSE = errore</returns>
    ''' <remarks></remarks>
    Public Function ModificaImballoRigaOrdine(ByVal ChiaveImballo As Integer, ByVal QuantitaImballi As Decimal,
                                              ByVal QuantitaAssegnata As Decimal) As Boolean
        Dim cn As New Odbc.OdbcConnection
        Dim tn As Odbc.OdbcTransaction = Nothing
        Try
            cn.ConnectionString = Login.DBAziendaString
            cn.Open()
            tn = cn.BeginTransaction()

            ' A False result is turned into an exception so that the Catch rolls back the
            ' transaction.
            If Not ModificaImballoRigaOrdine(cn, tn, ChiaveImballo, QuantitaImballi, QuantitaAssegnata) Then Throw New Exception("er_ModificaImballoRigaOrdine")

            tn.Commit()
            cn.Close()

            Return True

        Catch ex As Exception
            If tn IsNot Nothing Then tn.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If cn.State <> ConnectionState.Closed Then cn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Effettua le modifiche sulle quantità della riga ordine
    ''' DA USARE SE LA CONNESSIONE E' GIA' APERTA E CHIUSA DALL'ESTERNO
    ''' </summary>
    ''' <param name="DBdata">Istanza della connessione al database da utilizzare</param>
    ''' <param name="DBdataTran">Transazione database da utilizzare ai fini del ripristino</param>
    ''' <param name="ChiaveImballo">Chiave dell'imballo da modificare</param>
    ''' <param name="QuantitaImballi">Quantità effettive dell'imballo</param>
    ''' <param name="QuantitaAssegnata">Quantità imballo assegnata come parte del totale della riga di ordine</param>
    ''' <returns>TRUE = modificato , FALSE = errore</returns>
    ''' <remarks></remarks>
    Public Function ModificaImballoRigaOrdine(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveImballo As Integer,
                                              ByVal QuantitaImballi As Decimal, ByVal QuantitaAssegnata As Decimal) As Boolean
        Try
            Dim sSQL As String = "UPDATE dt_ordter_rows_imb"
            sSQL += " SET PWDATA=CURRENT_TIMESTAMP,"
            sSQL += " PWUTENTE=?,"
            sSQL += " PWPROGRAMMA=?,"
            ' Updates round to 4 decimals, while inserts keep 6.
            sSQL += " QUANTITAIMBALLI=" & Math.Round(QuantitaImballi, 4).ToString.Replace(",", ".") & ","
            sSQL += " QUANTITAASSEGNATA=" & Math.Round(QuantitaAssegnata, 4).ToString.Replace(",", ".")
            sSQL += " WHERE CHIAVE=" & ChiaveImballo

            Dim cmdWrite As New Odbc.OdbcCommand(sSQL, DBdata, DBdataTran)
            cmdWrite.Parameters.AddWithValue("PWUTENTE", Login.Utente & "")
            cmdWrite.Parameters.AddWithValue("PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            ' The key must match exactly one row; zero matches counts as failure.
            If cmdWrite.ExecuteNonQuery() <> 1 Then Throw New Exception("er_ModificaImballoRigaOrdine")
            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Cancella un imballo associato ad una riga ordine
    ''' </summary>
    ''' <param name="ChiaveImballo">Chiave dell'imballo da eliminare</param>
    ''' <returns>TRUE = eliminato , FALSE = errore</returns>
    ''' <remarks></remarks>
    Public Function EliminaImballoRigaOrdine(ByVal ChiaveImballo As Integer) As Boolean
        Dim cn As New Odbc.OdbcConnection
        Dim tn As Odbc.OdbcTransaction = Nothing
        Try
            cn.ConnectionString = Login.DBAziendaString
            cn.Open()
            tn = cn.BeginTransaction()

            'CANCELLO L'IMBALLO
            If Not EliminaImballoRigaOrdine(cn, tn, ChiaveImballo) Then Throw New Exception("er_EliminaImballoRigaOrdine")

            tn.Commit()
            cn.Close()

            Return True

        Catch ex As Exception
            If tn IsNot Nothing Then tn.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If cn.State <> ConnectionState.Closed Then cn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Cancella un imballo associato ad una riga ordine
    ''' DA USARE SE LA CONNESSIONE E' GIA' APERTA E CHIUSA DALL'ESTERNO
    ''' </summary>
    ''' <param name="DBdata">Istanza della connessione al database da utilizzare</param>
    ''' <param name="DBdataTran">Transazione database da utilizzare ai fini del ripristino</param>
    ''' <param name="ChiaveImballo">Chiave dell'imballo da eliminare</param>
    ''' <returns>TRUE = eliminato , FALSE = errore</returns>
    ''' <remarks></remarks>
    Public Function EliminaImballoRigaOrdine(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveImballo As Integer) As Boolean
        Try
            Dim PK As New Collections.Specialized.StringCollection
            ' The condition is passed as text in the form CHIAVE=<key>.
            PK.Add("CHIAVE=" & ChiaveImballo)

            ' The delete must report exactly one row removed, otherwise the call fails.
            If Utility.DeleteRecord(DBdata, DBdataTran, "dt_ordter_rows_imb", PK, True) <> 1 Then Throw New Exception("er_EliminaImballoRigaOrdine")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
#End Region

End Class
End Namespace
