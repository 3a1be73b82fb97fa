Imports System.Data.Odbc
Imports TelnoVan
Imports PWKernel.FunzioniCommenti

Partial Public Class FunzioniDDTTrasporto


#Region "Funzioni PRIVATE"

#End Region

#Region "Funzioni PUBBLICHE"

#Region "RIGA DDT IN TRANSITO"

#Region "Elimina"

    ''' <summary>
    ''' Elimina la Riga DDT in Transito
    ''' </summary>
    ''' <param name="Chiave">Chiave della Riga DDT in Transito da Elimina</param>
    ''' <returns></returns>
    Public Function EliminaRigaDDTTrasportoInTransito(ByVal Chiave As Integer) As Boolean
        ' dbData carries the transaction. dbDataAppoggio is a second connection opened outside it
        ' and passed as the read connection.
        Dim dbData As New OdbcConnection
        Dim dbDataTran As OdbcTransaction = Nothing
        'Connessione di Appoggio
        Dim dbDataAppoggio As New OdbcConnection

        Try
            dbData.ConnectionString = Login.DBAziendaString
            dbData.Open()
            ' The transaction starts before the second connection opens. If that open fails, the
            ' catch still rolls back.
            dbDataTran = dbData.BeginTransaction

            dbDataAppoggio.ConnectionString = Login.DBAziendaString
            dbDataAppoggio.Open()

            'Elimina la Riga DDT Trasporto in Transito
            If Not EliminaRigaDDTTrasportoInTransito(dbDataAppoggio, dbData, dbDataTran, Chiave) Then Throw New Exception("er_EliminaRigaDDTTrasportoInTransito")

            dbDataTran.Commit()
            dbData.Close()

            dbDataAppoggio.Close()

            Return True
        Catch ex As Exception
            ' The transaction is Nothing when opening the connection failed before
            ' BeginTransaction. Only a started transaction is rolled back.
            If Not dbDataTran Is Nothing Then dbDataTran.Rollback()

            Utility.LogRecord(ex, Login.Utente)

            Return False
        Finally
            ' This runs on both success and failure, so neither connection stays open after an
            ' exception.
            If dbData.State <> ConnectionState.Closed Then dbData.Close()
            If dbDataAppoggio.State <> ConnectionState.Closed Then dbDataAppoggio.Close()
        End Try
    End Function

    ''' <summary>
    ''' Elimina la Riga DDT in Transito
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>
    ''' La Transazione deve essere gestita esternamente.
    ''' </remarks>
    Public Function EliminaRigaDDTTrasportoInTransito(ByRef dbDataRead As OdbcConnection, ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer) As Boolean
        ' The caller owns the transaction. This method returns False instead of throwing, and the
        ' caller must roll back.
        Try
            Dim vRigaDDTInTransito As RigaDDTInTransito

            'Recupera la Riga DDT Trasporto in Transito 
            vRigaDDTInTransito = RecuperaRigaDDTTrasportoInTransito(DBdata, DBdataTran, Chiave, True, FunzioniCommenti.ModalitaRestituzioneNota.Html)
            ' A key of zero or less means the row was not found. The read uses the transaction, so
            ' it also sees rows already deleted earlier in the same batch.
            If vRigaDDTInTransito.Chiave <= 0 Then Throw New Exception("er_RigaOrigine_" & Chiave)


            'Elimina le Note associate alla Riga DDT in Transito
            If Not vRigaDDTInTransito.ListaNote Is Nothing Then
                For Each NotaRiga As Nota In vRigaDDTInTransito.ListaNote
                    ' Notes are deleted before their row. Any note that fails to delete aborts the
                    ' whole row.
                    If Not EliminaNotaRigaInTransito(DBdata, DBdataTran, CInt(NotaRiga.Chiave)) Then Throw New Exception("er_EliminaNotaRigaInTransito_" & NotaRiga.Chiave)
                Next
            End If

            'Cancella la Riga del DDT di Trasporto
            Dim Chiavi As New System.Collections.Specialized.StringCollection
            Dim key As String = "CHIAVE=" & Chiave
            Chiavi.Add(key)
            ' Exactly one record must be deleted. Zero or more than one counts as a failure and
            ' causes a rollback.
            If Utility.DeleteRecord(DBdata, DBdataTran, "dt_ddttra_tran", Chiavi, True) <> 1 Then Throw New Exception("er_EliminaRigaDDTTrasportoInTransito")

            'Eventuali prelievi sugli acquisti associati al DDT.
            Dim CtrQ As New FunzioniControlloQualita(Login)
            Dim ListaPrelieviAcquisto As ArrayList
            ' Samples are looked up by the row key and the origin warehouse read before the
            ' delete. That is why the row is loaded first: once it is deleted, its origin
            ' warehouse can no longer be read.
            ListaPrelieviAcquisto = CtrQ.RecuperaPrelievi(DBdata, DBdataTran, FunzioniControlloQualita.TipoDestinazionePrelievo.RigaDDTTrasportoInTransito, Chiave, vRigaDDTInTransito.MagazzinoOrigine, 0)
            For Each Prelievo As FunzioniControlloQualita.Prelievo In ListaPrelieviAcquisto
                If Not CtrQ.EliminaPrelievo(dbDataRead, DBdata, DBdataTran, Prelievo.Chiave, True) Then Throw New Exception("er_EliminaPrelievo")
            Next


            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            Return False
        End Try
    End Function

#End Region

#Region "Restituzione Lista Elimina"

    ''' <summary>
    ''' Elimina le Righe DDT in Transito
    ''' </summary>
    ''' <param name="ListaChiavi">Chiavi delle Righe DDT in Transito separate da ,</param>
    ''' <returns></returns>
    Public Function EliminaRigheDDTTrasportoInTransito(ByVal ListaChiavi As String) As Boolean
        Dim dbData As New OdbcConnection
        Dim dbDataTran As OdbcTransaction = Nothing
        'Connessione di Appoggio
        Dim dbDataAppoggio As New OdbcConnection

        Try
            dbData.ConnectionString = Login.DBAziendaString
            dbData.Open()
            dbDataTran = dbData.BeginTransaction

            dbDataAppoggio.ConnectionString = Login.DBAziendaString
            dbDataAppoggio.Open()

            'Elimina le Righe DDT Trasporto in Transito
            If Not EliminaRigheDDTTrasportoInTransito(dbDataAppoggio, dbData, dbDataTran, ListaChiavi) Then Throw New Exception("er_EliminaRigheDDTTrasportoInTransito")

            dbDataTran.Commit()
            dbData.Close()

            dbDataAppoggio.Close()

            Return True
        Catch ex As Exception
            If Not dbDataTran Is Nothing Then dbDataTran.Rollback()

            Utility.LogRecord(ex, Login.Utente)

            Return False
        Finally
            If dbData.State <> ConnectionState.Closed Then dbData.Close()
            If dbDataAppoggio.State <> ConnectionState.Closed Then dbDataAppoggio.Close()
        End Try
    End Function

    ''' <summary>
    ''' Elimina le Righe DDT in Transito
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>
    ''' La Transazione deve essere gestita esternamente.
    ''' </remarks>
    Public Function EliminaRigheDDTTrasportoInTransito(ByRef dbDataRead As OdbcConnection, ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ListaChiavi As String) As Boolean
        ' The caller owns the transaction. The first failing row stops the loop and returns False.
        Try
            'Ciclo gestione Liste e gestione Delete
            For Each Elemento As String In (ListaChiavi & "").Trim.Split(","c)
                If (Elemento & "").Trim <> "" Then
                    If Not EliminaRigaDDTTrasportoInTransito(dbDataRead, DBdata, DBdataTran, CInt(Elemento)) Then Throw New Exception("er_EliminaRigaDDTTrasportoInTransito")
                End If
            Next


            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            Return False
        End Try
    End Function

#End Region

#Region "Crea Nuova DDT"

    ''' <summary>
    ''' Crea Nuova DDT da Righe DDT Trasporto
    ''' </summary>
    ''' <param name="NumeroDDT">Numero del Documento DDT Trasporto</param>
    ''' <param name="DataDDT">Data del Documento DDT Trasporto</param>
    ''' <param name="DataOraSpedizione">Data e Ora di Spedizione</param>
    ''' <param name="Causale">Causale di Vendita</param>
    ''' <param name="IndirizzoAlternativo">Sede Alternativa di Spedizione</param>
    ''' <param name="ModalitaConsegna">Modalità di Consegna</param>
    ''' <param name="ModalitaSpedizione">Modalità di Spedizione</param>
    ''' <param name="Vettore">Vettore per Consegna</param>
    ''' <param name="Vettore2">Vettore 2 per Consegna</param>
    ''' <param name="PesoNetto">Peso Netto</param>
    ''' <param name="PesoLordo">Peso Lordo</param>
    ''' <param name="NumeroColli">Numero Colli</param>
    ''' <param name="AspettoEsterioreBeni1">Aspetto Esteriore dei Beni 1</param>
    ''' <param name="AspettoEsterioreBeni2">Aspetto Esteriore dei Beni 2</param>
    ''' <param name="UMPeso">Unità di Misura del Peso</param>
    ''' <param name="ListaChiaviRigheDDTInTransito">Lista Chiavi di Righe DDT in Transito</param>
    ''' <param name="UtilizzaSegnalazioni">Utilizza Segnalazioni</param>
    ''' <param name="NumeroPallet">Numero Pallet</param>
    ''' <param name="PesoPallet">Peso Pallet</param>
    ''' <param name="TotaleVolume">Totale Volume</param>
    ''' <returns>-1 = Errore nella Creazione della DDT</returns>
    Public Function CreaNuovaDDTDaRigheInTransito(ByVal NumeroDDT As String, ByVal DataDDT As Integer, ByVal DataOraSpedizione As Date, ByVal Causale As String, ByVal IndirizzoAlternativo As String, ByVal ModalitaConsegna As String, ByVal ModalitaSpedizione As String, ByVal Vettore As String, ByVal Vettore2 As String, ByVal PesoNetto As Double, ByVal PesoLordo As Double, ByVal NumeroColli As Integer, ByVal AspettoEsterioreBeni1 As String, ByVal AspettoEsterioreBeni2 As String, ByVal UMPeso As String, ByVal ListaChiaviRigheDDTInTransito As String, ByVal UtilizzaSegnalazioni As Boolean, ByVal NumeroPallet As Integer, ByVal PesoPallet As Decimal, ByVal ContattoRifFatturazione As Integer, ByVal ContattoRifSpedizione As Integer, ByVal PrelieviAutomaticiLotti As Boolean, ByVal TotaleVolume As Decimal) As Integer
        Dim DBdata As New OdbcConnection
        Dim dbDataTran As OdbcTransaction = Nothing
        'Connessione di Appoggio
        Dim dbDataAppoggio As New OdbcConnection

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            dbDataTran = DBdata.BeginTransaction

            'Connessione di Appoggio
            dbDataAppoggio.ConnectionString = Login.DBAziendaString
            dbDataAppoggio.Open()

            Dim ResultCreaDDT As Integer

            ResultCreaDDT = CreaNuovaDDTDaRigheInTransito(DBdata, dbDataTran, dbDataAppoggio, NumeroDDT, DataDDT, DataOraSpedizione, Causale, IndirizzoAlternativo, ModalitaConsegna, ModalitaSpedizione, Vettore, Vettore2, PesoNetto, PesoLordo, NumeroColli, AspettoEsterioreBeni1, AspettoEsterioreBeni2, UMPeso, ListaChiaviRigheDDTInTransito, UtilizzaSegnalazioni, NumeroPallet, PesoPallet, ContattoRifFatturazione, ContattoRifSpedizione, PrelieviAutomaticiLotti, TotaleVolume)
            ' The inner call returns -1 on failure after logging it. Throwing here forces the
            ' rollback, so the error is logged a second time.
            If ResultCreaDDT <= 0 Then Throw New Exception("er_CreaNuovaDDTDaRigheInTransito")

            dbDataTran.Commit()
            DBdata.Close()
            dbDataAppoggio.Close()

            Return ResultCreaDDT
        Catch ex As Exception
            If Not dbDataTran Is Nothing Then dbDataTran.Rollback()

            Utility.LogRecord(ex, Login.Utente)

            Return -1
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
            If dbDataAppoggio.State <> ConnectionState.Closed Then dbDataAppoggio.Close()
        End Try
    End Function

    ''' <summary>
    ''' Crea Nuova DDT da Righe DDT Trasporto
    ''' </summary>
    ''' <returns>-1 = Errore nella Creazione della DDT</returns>
    ''' <remarks>
    ''' La Transazione deve essere gestita esternamente.
    ''' </remarks>
    Public Function CreaNuovaDDTDaRigheInTransito(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef dbDataRead As OdbcConnection, ByVal NumeroDDT As String, ByVal DataDDT As Integer, ByVal DataOraSpedizione As Date, ByVal Causale As String, ByVal IndirizzoAlternativo As String, ByVal ModalitaConsegna As String, ByVal ModalitaSpedizione As String, ByVal Vettore As String, ByVal Vettore2 As String, ByVal PesoNetto As Double, ByVal PesoLordo As Double, ByVal NumeroColli As Integer, ByVal AspettoEsterioreBeni1 As String, ByVal AspettoEsterioreBeni2 As String, ByVal UMPeso As String, ByVal ListaChiaviRigheDDTInTransito As String, ByVal UtilizzaSegnalazioni As Boolean, ByVal NumeroPallet As Integer, ByVal PesoPallet As Decimal, ByVal ContattoRifFatturazione As Integer, ByVal ContattoRifSpedizione As Integer, ByVal PrelieviAutomaticiLotti As Boolean, ByVal TotaleVolume As Decimal) As Integer
        ' The caller owns the transaction and must roll back when this returns -1.
        Try
            Dim ListaRigheInTransito As ArrayList = RecuperaRigheDDTTrasportoInTransitoDaListaChiavi(DBdata, DBdataTran, ListaChiaviRigheDDTInTransito, True, FunzioniCommenti.ModalitaRestituzioneNota.TextBox, "")
            ' Header fields come only from the first in-transit row, so the other rows are
            ' expected to share its element, origin and destination. An empty key list makes this
            ' index throw, and the call returns -1.
            Dim MagazzinoDestinazione As String = ListaRigheInTransito(0).MagazzinoDestinazione

            Dim FA As New FunzioniAnagrafiche(Login)

            Dim vCausale As FunzioniAnagrafiche.CausaleVendita = FA.RecuperaCausaleVendita(dbDataRead, Causale)
            ' An empty code means the causale was not found, and no note may be created without
            ' it.
            If vCausale.Codice = "" Then Throw New Exception("ER_RecuperaCausaleVendita_" & Causale)

            'TASK 4839
            If vCausale.TipoCausale = FunzioniAnagrafiche.TipoCausaleVendita.Trasporto Then
                If MagazzinoDestinazione = "" Then
                    Dim FM As New FunzioniMagazzino(Login)
                    ' A transport note with no destination gets an external warehouse for the
                    ' first row's element code. It is created on the same connection and
                    ' transaction, so a later failure rolls it back too.
                    MagazzinoDestinazione = FM.CreaNuovoMagazzinoEsterno(DBdata, DBdataTran, CStr(ListaRigheInTransito(0).CodiceElemento))
                    If MagazzinoDestinazione.Trim = "" Then Throw New Exception("er_MagazzinoDestinazione")
                End If
            Else
                ' Only a transport causale keeps a destination warehouse. With any other causale
                ' the header gets an empty destination, even if the rows carry one.
                MagazzinoDestinazione = ""
            End If

            Dim ChiaveDDT As Integer = CreaTestataDDTTrasporto(DBdata, DBdataTran, dbDataRead, NumeroDDT, DataDDT, ListaRigheInTransito(0).TipoElemento, ListaRigheInTransito(0).CodiceElemento, ListaRigheInTransito(0).MagazzinoOrigine, MagazzinoDestinazione, Causale, IndirizzoAlternativo, DataOraSpedizione, ModalitaConsegna, ModalitaSpedizione, Vettore, Vettore2, PesoNetto, PesoLordo, NumeroColli, AspettoEsterioreBeni1, AspettoEsterioreBeni2, UMPeso, NumeroPallet, PesoPallet, ContattoRifFatturazione, ContattoRifSpedizione, TotaleVolume)
            ' The header is created before the rows, because the rows need its key.
            If ChiaveDDT <= 0 Then Throw New Exception("er_CreaTestataDDTTrasporto")

            Dim ListaPrelievi As New ArrayList
            ' Rows are converted only after the header exists. On any failure, the caller's
            ' rollback also removes the header.
            If Not DaRigheInTransitoARigheDDT(DBdata, DBdataTran, dbDataRead, ChiaveDDT, ListaChiaviRigheDDTInTransito, UtilizzaSegnalazioni, PrelieviAutomaticiLotti, ListaPrelievi) Then Throw New Exception("er_DaRigheInTransitoARigheDDT")

            Dim PWwebF As New FunzioniPegasoWeb(Login)

            'Recupera Configurazione Numero del Documento Causale di Trasporto
            Dim ConfNumDoc As ArrayList = PWwebF.recuperaConfNumDocDaCausale(DBdata, DBdataTran, "DDTTRA", FunzioniAnagrafiche.TipoCausale.Vendita, vCausale.TipoCausale, vCausale.Codice).Values(0)
            If ConfNumDoc.Count <= 0 Then Throw New Exception("er_recuperaConfNumDocDaCausale_DDTTRA")

            ' The first four characters of DataDDT are read as the year of the counter, so the
            ' value must start with a four-digit year (year-month-day form). A value with fewer
            ' than four digits makes Substring throw, and the whole creation returns -1.
            If Not SettaContatoreNumeroDDTTrasporto(DBdata, DBdataTran, NumeroDDT, CInt(DataDDT.ToString.Substring(0, 4)), ConfNumDoc) Then Throw New Exception("ER_SettaContatoreNumeroDDTTrasporto")

            Return ChiaveDDT
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Crea Nuova DDT da Righe Lista di Prelievo
    ''' </summary>
    ''' <param name="NumeroDDT">Numero del Documento DDT Trasporto</param>
    ''' <param name="DataDDT">Data del Documento DDT Trasporto</param>
    ''' <param name="DataOraSpedizione">Data e Ora di Spedizione</param>
    ''' <param name="Causale">Causale di Vendita</param>
    ''' <param name="IndirizzoAlternativo">Sede Alternativa di Spedizione</param>
    ''' <param name="ModalitaConsegna">Modalità di Consegna</param>
    ''' <param name="ModalitaSpedizione">Modalità di Spedizione</param>
    ''' <param name="Vettore">Vettore per Consegna</param>
    ''' <param name="Vettore2">Vettore 2 per Consegna</param>
    ''' <param name="PesoNetto">Peso Netto</param>
    ''' <param name="PesoLordo">Peso Lordo</param>
    ''' <param name="NumeroColli">Numero Colli</param>
    ''' <param name="AspettoEsterioreBeni1">Aspetto Esteriore dei Beni 1</param>
    ''' <param name="AspettoEsterioreBeni2">Aspetto Esteriore dei Beni 2</param>
    ''' <param name="UMPeso">Unità di Misura del Peso</param>
    ''' <param name="KListaPrelievo">Chiave Testata Lista di Prelievo</param>
    ''' <param name="ListaRigheListaPrelievo">Array con Lista della Chiave della Riga di Lista di Prelievo</param>
    ''' <param name="UtilizzaSegnalazioni">Utilizza Segnalazioni</param>
    ''' <param name="NumeroPallet">Numero Pallet</param>
    ''' <param name="PesoPallet">Peso Pallet</param>
    ''' <param name="TotaleVolume">Totale Volume</param>
    ''' <returns>-1 = Errore nella Creazione della DDT</returns>
    Public Function CreaNuovaDDTDaRigheListaPrelievo(ByVal NumeroDDT As String, ByVal DataDDT As Integer, ByVal DataOraSpedizione As Date, ByVal Causale As String, ByVal IndirizzoAlternativo As String, ByVal ModalitaConsegna As String, ByVal ModalitaSpedizione As String, ByVal Vettore As String, ByVal Vettore2 As String, ByVal PesoNetto As Double, ByVal PesoLordo As Double, ByVal NumeroColli As Integer, ByVal AspettoEsterioreBeni1 As String, ByVal AspettoEsterioreBeni2 As String, ByVal UMPeso As String, ByVal KListaPrelievo As Integer, ByVal ListaRigheListaPrelievo As ArrayList, ByVal UtilizzaSegnalazioni As Boolean, ByVal NumeroPallet As Integer, ByVal PesoPallet As Decimal, ByVal ContattoRifFatturazione As Integer, ByVal ContattoRifSpedizione As Integer, ByVal PrelieviAutomaticiLotti As Boolean, ByVal TotaleVolume As Decimal, ByVal MagaOrigine As String, ByVal MagaDest As String) As Integer
        ' The picking-list path uses a single connection for both reads and writes, all inside its
        ' transaction.
        Dim DBdata As New OdbcConnection
        Dim dbDataTran As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            dbDataTran = DBdata.BeginTransaction

            Dim ResultCreaDDT As Integer

            ResultCreaDDT = CreaNuovaDDTDaRigheListaPrelievo(DBdata, dbDataTran, NumeroDDT, DataDDT, DataOraSpedizione, Causale, IndirizzoAlternativo, ModalitaConsegna, ModalitaSpedizione, Vettore, Vettore2, PesoNetto, PesoLordo, NumeroColli, AspettoEsterioreBeni1, AspettoEsterioreBeni2, UMPeso, KListaPrelievo, ListaRigheListaPrelievo, UtilizzaSegnalazioni, NumeroPallet, PesoPallet, ContattoRifFatturazione, ContattoRifSpedizione, PrelieviAutomaticiLotti, TotaleVolume, MagaOrigine, MagaDest)
            ' Zero or less means the inner creation failed. Throwing here triggers the rollback.
            If ResultCreaDDT <= 0 Then Throw New Exception("er_CreaNuovaDDTDaRigheListaPrelievo")

            dbDataTran.Commit()
            DBdata.Close()

            Return ResultCreaDDT
        Catch ex As Exception
            If Not dbDataTran Is Nothing Then dbDataTran.Rollback()

            Utility.LogRecord(ex, Login.Utente)

            Return -1
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Crea Nuova DDT da Righe Lista di Prelievo
    ''' </summary>
    ''' <returns>-1 = Errore nella Creazione della DDT</returns>
    ''' <remarks>
    ''' La Transazione deve essere gestita esternamente.
    ''' </remarks>
    Public Function CreaNuovaDDTDaRigheListaPrelievo(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal NumeroDDT As String, ByVal DataDDT As Integer, ByVal DataOraSpedizione As Date, ByVal Causale As String, ByVal IndirizzoAlternativo As String, ByVal ModalitaConsegna As String, ByVal ModalitaSpedizione As String, ByVal Vettore As String, ByVal Vettore2 As String, ByVal PesoNetto As Double, ByVal PesoLordo As Double, ByVal NumeroColli As Integer, ByVal AspettoEsterioreBeni1 As String, ByVal AspettoEsterioreBeni2 As String, ByVal UMPeso As String, ByVal KListaPrelievo As Integer, ByVal ListaRigheListaPrelievo As ArrayList, ByVal UtilizzaSegnalazioni As Boolean, ByVal NumeroPallet As Integer, ByVal PesoPallet As Decimal, ByVal ContattoRifFatturazione As Integer, ByVal ContattoRifSpedizione As Integer, ByVal PrelieviAutomaticiLotti As Boolean, ByVal TotaleVolume As Decimal, ByVal MagaOrigine As String, ByVal MagaDest As String) As Integer
        ' The caller owns the transaction and must roll back when this returns -1.
        Try
            Dim FM As New FunzioniMagazzino(Login)
            Dim ListaMovimentazione As FunzioniMagazzino.ListaMovimentazione = FM.RecuperaListaMovimentazione(DBdata, DBdataTran, KListaPrelievo)
            ' The picking list header must exist. A key of zero or less means it was not found.
            If ListaMovimentazione.Chiave <= 0 Then Throw New Exception("er_RecuperaListaMovimentazione_" & KListaPrelievo)

            ' This passes the loaded picking list rather than its integer key, so it resolves to
            ' another overload and does not recurse into this one.
            Dim ChiaveDDT As Integer = CreaNuovaDDTDaRigheListaPrelievo(DBdata, DBdataTran, NumeroDDT, DataDDT, DataOraSpedizione, Causale, IndirizzoAlternativo, ModalitaConsegna, ModalitaSpedizione, Vettore, Vettore2, PesoNetto, PesoLordo, NumeroColli, AspettoEsterioreBeni1, AspettoEsterioreBeni2, UMPeso, ListaMovimentazione, ListaRigheListaPrelievo, UtilizzaSegnalazioni, NumeroPallet, PesoPallet, ContattoRifFatturazione, ContattoRifSpedizione, PrelieviAutomaticiLotti, TotaleVolume, MagaOrigine, MagaDest)
            If ChiaveDDT <= 0 Then Throw New Exception("er_CreaNuovaDDTDaRigheListaPrelievo")

            Return ChiaveDDT
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            Return -1
        End Try
    End Function

#End Region

#End Region

#End Region

End Class
