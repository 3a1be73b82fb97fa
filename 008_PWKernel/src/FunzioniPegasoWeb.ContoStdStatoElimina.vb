Imports System
Imports System.Collections
Imports System.Collections.Specialized
Imports System.Data
Imports System.Data.Odbc
Imports System.Xml.Serialization
Imports System.Web
Imports Ionic.Zip
Imports TelnoVan.TelnoVan
Imports System.Linq

Partial Public Class FunzioniPegasoWeb

    '*****************************
    '* SEZIONE DATI PERMANENTI   *
    '*****************************
#Region " DATI PERMANENTI "
#End Region

#Region " Gestione contisTD "

    ''' <summary>
    ''' Opens its own connection and transaction. It commits only if the inner call succeeds;
    ''' otherwise the error is logged twice (inner and here) and the change is rolled back.
    ''' </summary>
    Public Function RipristinaContoStd(ByVal ChiaveConto As Integer) As Boolean

        'Dichiarazione variabili
        Dim DBDataTran As OdbcTransaction = Nothing

        Dim DBData As New OdbcConnection()

        Try

            'Apertura Database
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            'Apertura transazione
            DBDataTran = DBData.BeginTransaction()

            'Richiamo internoN
            If RipristinaContoStd(DBData, DBDataTran, ChiaveConto) = False Then Throw New Exception("er_RipristinaContoStd")

            'Esecuzione commit
            DBDataTran.Commit()

            DBData.Close()

            Return True

        Catch excErr As Exception

            Utility.LogRecord(excErr, Login.Utente)

            ' DBDataTran is still Nothing if Open or BeginTransaction failed, and then there is
            ' nothing to roll back.
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()

            Return False
        Finally

            ' A State of 0 is ConnectionState.Closed. This also closes the connection after an
            ' early failure.
            If DBData.State <> 0 Then DBData.Close()

        End Try

    End Function


    ''' <summary>
    ''' Runs inside the caller's connection and transaction. It never commits or rolls back; it only
    ''' logs and returns False.
    ''' </summary>
    Public Function RipristinaContoStd(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal ChiaveConto As Integer, Optional ByRef Count As Integer = 0) As Boolean

        Try
            Dim Parametri As New Specialized.StringCollection()

            Parametri.Add("CHIAVE =" & ChiaveConto)

            ' The update must touch exactly one row. Zero rows (unknown key) or more than one both
            ' count as failure, and the caller is expected to roll back.
            If Me.Utility.SetFlag(DBData, DBDataTran, "pw_contstd_doc", "", "STATO", Parametri) <> 1 Then Throw New Exception("er_RipristinaContoStd_" & ChiaveConto)

            Return True


        Catch excError As Exception

            Utility.LogRecord(excError, Login.Utente)

            Return False

        End Try

    End Function

    ''' <summary>
    ''' Returns the STATO of the account: "" if no row is found, "-1" on any error.
    ''' </summary>
    Public Function RecuperaStatoContoStd(ByVal ChiaveConto As Integer) As String

        Dim DBData As New OdbcConnection()

        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            ' No transaction is used, so the read sees only committed data unless the caller
            ' passes its own transaction.
            Dim DBDataTran As OdbcTransaction = Nothing

            Dim StatoConto As String

            StatoConto = RecuperaStatoContoStd(DBData, DBDataTran, ChiaveConto)

            DBData.Close()


            Return StatoConto

        Catch excErr As Exception

            Utility.LogRecord(excErr, Login.Utente)

            Return "-1"

        Finally

            If DBData.State <> 0 Then DBData.Close()

        End Try

    End Function

    ''' <summary>
    ''' Reads on the given connection without a transaction.
    ''' </summary>
    Public Function RecuperaStatoContoStd(ByRef DBData As OdbcConnection, ByVal ChiaveConto As Integer) As String

        Try

            Dim DBDataTran As OdbcTransaction = Nothing

            Return RecuperaStatoContoStd(DBData, DBDataTran, ChiaveConto)

        Catch excErr As Exception

            Utility.LogRecord(excErr, Login.Utente)

            Return "-1"

        End Try

    End Function

    Public Function RecuperaStatoContoStd(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveConto As Integer) As String

        Try

            Dim Stato As String = ""
            Dim Query As String
            Dim MyAdapter As OdbcDataAdapter
            Dim MyTable As DataTable

            ' Rows with a null or blank DITTA are shared by all companies. Rows with a DITTA are
            ' visible only to the logged-in company.
            Query = "SELECT STATO FROM pw_contstd_doc WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?)"
            Query += " AND CHIAVE = " & ChiaveConto

            MyAdapter = New OdbcDataAdapter(Query, DBdata)
            MyAdapter.SelectCommand.Transaction = DBdataTran
            ' Appending "" turns a Nothing company into an empty string, so the parameter is never
            ' null.
            MyAdapter.SelectCommand.Parameters.AddWithValue("DITTA", Login.Azienda & "")

            MyTable = New DataTable()

            MyAdapter.Fill(MyTable)

            For Each DRow As DataRow In MyTable.Rows

                ' If several rows match (for example a shared row and a company row with the same
                ' CHIAVE), the last row read wins. With no match the result stays "".
                Stato = DRow("STATO")

            Next


            Return Stato


        Catch excErr As Exception

            Utility.LogRecord(excErr, Login.Utente)

            ' "-1" means the read failed and "" means no row was found. Callers must tell the two
            ' apart.
            Return "-1"

        End Try

    End Function


    ''' <summary>
    ''' Same pattern as RipristinaContoStd: own connection and transaction, and commit only on
    ''' success.
    ''' </summary>
    Public Function EliminaContoStd(ByVal ChiaveConto As Integer) As Boolean

        'Dichiarazione variabili
        Dim DBDataTran As OdbcTransaction = Nothing

        Dim DBData As New OdbcConnection()

        Try

            'Apertura Database
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            'Apertura transazione
            DBDataTran = DBData.BeginTransaction()

            'Richiamo internoN
            If EliminaContoStd(DBData, DBDataTran, ChiaveConto) = False Then Throw New Exception("er_EliminaContoStd")

            'Esecuzione commit
            DBDataTran.Commit()

            DBData.Close()

            Return True

        Catch excErr As Exception

            Utility.LogRecord(excErr, Login.Utente)

            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()

            Return False
        Finally

            If DBData.State <> 0 Then DBData.Close()

        End Try

    End Function


    ''' <summary>
    ''' Uses the caller's transaction and leaves commit or rollback to the caller.
    ''' </summary>
    Public Function EliminaContoStd(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal ChiaveConto As Integer) As Boolean

        Try
            Dim Parametri As New Specialized.StringCollection()

            Parametri.Add("CHIAVE =" & ChiaveConto)

            ' Exactly one row must be deleted. A missing key or duplicate keys make the whole
            ' delete fail and roll back in the outer overload.
            If Me.Utility.DeleteRecord(DBData, DBDataTran, "pw_contstd_doc", Parametri, True) <> 1 Then Throw New Exception("er_EliminaContoStd_" & ChiaveConto)

            Return True


        Catch excError As Exception

            Utility.LogRecord(excError, Login.Utente)

            Return False

        End Try

    End Function

    ''' <summary>
    ''' Ricerca del conto standard associato al documento.
    ''' </summary>
    ''' <param name="Ciclo">Ciclo attivo/passivo su cui si lavora</param>
    ''' <param name="TipoRiga">Tipo di riga da processare (Prodotto/Auto/Immobile, Spesa, Abbuono)</param>
    ''' <param name="ContoStandard">Variabile contenente in uscita al metodo il conto standard.</param>
    ''' <param name="CentroDiCosto">Variabile contenente in uscita al metodo il centro di costo da utilizzare.</param>
    ''' <param name="VoceDiCosto">Variabile contenente in uscita al metodo la voce di costo da utilizzare.</param>
    ''' <param name="CodiceProdotto">Prodotto per cui effettuare la ricerca del conto standard.</param>
    ''' <param name="Magazzino">Magazzino gestito dal ciclo attivo.</param>
    ''' <param name="Causale">Causale gestita dal mciclo attivo</param>
    ''' <param name="Omaggio">Omaggio gestito dal ciclo attivo</param>
    ''' <param name="ScontoPagamento">Flag che indica se la riga dipende da uno sconto di  pagamento nel documento.</param>
    ''' <param name="CodiceElemento">Cliente/Fornitore da prelevare.</param>
    Public Function CalcolaContiCont(ByVal Ciclo As FunzioniAnagrafiche.TipoCausale, ByVal TipoRiga As TipoRigaCicloAttivo, ByRef ContoStandard As String, ByRef CentroDiCosto As String, ByRef VoceDiCosto As String,
                                     ByVal CodiceProdotto As String, ByVal Magazzino As String, ByVal Causale As String, ByVal Omaggio As Boolean, ByVal ScontoPagamento As Boolean,
                                     ByVal CodiceElemento As String) As Boolean

        Dim Connessione As New OdbcConnection()

        Try
            Connessione.ConnectionString = Login.DBAziendaString
            Connessione.Open()

            Dim Transazione As OdbcTransaction = Nothing
            ' A False result is turned into an exception so that it is logged and the method
            ' returns False.
            If Me.CalcolaContiCont(Connessione, Transazione, Ciclo, TipoRiga, ContoStandard, CentroDiCosto, VoceDiCosto, CodiceProdotto, Magazzino, Causale, Omaggio, ScontoPagamento, CodiceElemento) = False Then Throw New Exception("er_CalcolaContiCont_")


            Connessione.Close()

            ' The Integer 1 is converted to True by the Boolean return type.
            Return 1

        Catch errore As Exception

            Utility.LogRecord(errore, Login.Utente)

            Return False

        Finally

            If Connessione.State <> ConnectionState.Closed Then Connessione.Close()

        End Try

    End Function

    ''' <summary>
    ''' Ricerca del conto standard associato al documento.
    ''' </summary>
    ''' <param name="Ciclo">Ciclo attivo/passivo su cui si lavora</param>
    ''' <param name="TipoRiga">Tipo di riga da processare (Prodotto/Auto/Immobile, Spesa, Abbuono)</param>
    ''' <param name="ContoStandard">Variabile contenente in uscita al metodo il conto standard.</param>
    ''' <param name="CentroDiCosto">Variabile contenente in uscita al metodo il centro di costo da utilizzare.</param>
    ''' <param name="VoceDiCosto">Variabile contenente in uscita al metodo la voce di costo da utilizzare.</param>
    ''' <param name="CodiceProdotto">Prodotto per cui effettuare la ricerca del conto standard.</param>
    ''' <param name="Magazzino">Magazzino gestito dal ciclo attivo.</param>
    ''' <param name="Causale">Causale gestita dal mciclo attivo</param>
    ''' <param name="Omaggio">Omaggio gestito dal ciclo attivo</param>
    ''' <param name="ScontoPagamento">Flag che indica se la riga dipende da uno sconto di  pagamento nel documento.</param>
    ''' <param name="CodiceElemento">Cliente/Fornitore da prelevare.</param>
    Public Function CalcolaContiCont(ByRef DBData As OdbcConnection, ByVal Ciclo As FunzioniAnagrafiche.TipoCausale, ByVal TipoRiga As TipoRigaCicloAttivo, ByRef ContoStandard As String, ByRef CentroDiCosto As String, ByRef VoceDiCosto As String,
                                     ByVal CodiceProdotto As String, ByVal Magazzino As String, ByVal Causale As String, ByVal Omaggio As Boolean, ByVal ScontoPagamento As Boolean,
                                     ByVal CodiceElemento As String) As Boolean


        Try

            Dim DBTran As OdbcTransaction = Nothing
            Return Me.CalcolaContiCont(DBData, DBTran, Ciclo, TipoRiga, ContoStandard, CentroDiCosto, VoceDiCosto, CodiceProdotto, Magazzino, Causale, Omaggio, ScontoPagamento, CodiceElemento)

        Catch errore As Exception

            Utility.LogRecord(errore, Login.Utente)

            Return False

        End Try

    End Function


    ''' <summary>
    ''' Ricerca del conto standard associato al documento.
    ''' </summary>
    ''' <param name="Ciclo">Ciclo attivo/passivo su cui si lavora</param>
    ''' <param name="TipoRiga">Tipo di riga da processare (Prodotto/Auto/Immobile, Spesa, Abbuono)</param>
    ''' <param name="ContoStandard">Variabile contenente in uscita al metodo il conto standard.</param>
    ''' <param name="CentroDiCosto">Variabile contenente in uscita al metodo il centro di costo da utilizzare.</param>
    ''' <param name="VoceDiCosto">Variabile contenente in uscita al metodo la voce di costo da utilizzare.</param>
    ''' <param name="CodiceProdotto">Prodotto per cui effettuare la ricerca del conto standard.</param>
    ''' <param name="Magazzino">Magazzino gestito dal ciclo attivo.</param>
    ''' <param name="Causale">Causale gestita dal mciclo attivo</param>
    ''' <param name="Omaggio">Omaggio gestito dal ciclo attivo</param>
    ''' <param name="ScontoPagamento">Flag che indica se la riga dipende da uno sconto di  pagamento nel documento.</param>
    ''' <param name="CodiceElemento">Cliente/Fornitore da prelevare.</param>
    Public Function CalcolaContiCont(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Ciclo As FunzioniAnagrafiche.TipoCausale, ByVal TipoRiga As TipoRigaCicloAttivo, ByRef ContoStandard As String, ByRef CentroDiCosto As String, ByRef VoceDiCosto As String,
                                     ByVal CodiceProdotto As String, ByVal Magazzino As String, ByVal Causale As String, ByVal Omaggio As Boolean, ByVal ScontoPagamento As Boolean,
                                     ByVal CodiceElemento As String) As Boolean


        ' Looks up the product or expense item, the warehouse and the customer or supplier. Any
        ' record that is not found makes the method fail before the account is worked out.
        Try
            ' The helpers share this instance's Login, so they work on the same company.
            Dim Prodotti As New FunzioniProdotti(Login)
            Dim Anagrafiche As New FunzioniAnagrafiche(Login)
            Dim Mag As New FunzioniMagazzino(Login)
            Dim Elementi As New FunzioniElementi(Login)
            ' If TipoRiga is neither Prodotto nor Spesa, no lookup runs and ProdCursore reaches
            ' the final call as Nothing.
            Dim ProdCursore As Object = Nothing
            Dim CodElemento As FunzioniElementi.AnagraficaElementi = Nothing
            Dim Magazzo As FunzioniMagazzino.Magazzino = Nothing

            'Verifica del tipo di riga.
            Select Case TipoRiga
                Case TipoRigaCicloAttivo.Prodotto
                    'Indica di trattare una riga di tipo Prodotto.
                    ProdCursore = Prodotti.PrelevaProdotto(DBData, DBDataTran, (CodiceProdotto & "").Trim(), False, False)
                    ' ProdCursore is an Object, so Codice is resolved at run time. A blank code
                    ' means the product was not found, and the exception carries the trimmed code.
                    If (ProdCursore.Codice & "").Trim() = "" Then Throw New Exception("er_PrelevaProdotto_" & (CodiceProdotto & "").Trim())
                Case TipoRigaCicloAttivo.Spesa
                    'Indica di trattare una riga di tipo Spesa.
                    ProdCursore = Anagrafiche.RecuperaVoceDiSpesa(DBData, DBDataTran, (CodiceProdotto & "").Trim())
                    If (ProdCursore.Codice & "").Trim() = "" Then Throw New Exception("er_RecuperaVoceDiSpesa_" & (CodiceProdotto & "").Trim())
            End Select

            'Verifica se il prodotto è gestibile a magazzino.
            If (TipoRiga & "").Trim() = 1 Then
                Magazzo = Mag.RecuperaInformazioniMazzino(DBData, DBDataTran, (Magazzino & "").Trim())
                If (Magazzo.Codice & "").Trim() = "" Then Throw New Exception("er_RecuperaInformazioniMazzino_" & (Magazzino & "").Trim())
            End If

            'Verifica se è stato precedentemente ricercato il codice dell'elemento.
            If (CodiceElemento & "").Trim() = "" Then Throw New Exception("er_CodiceElemento_" & CodiceElemento)
            'Recupera le info relative all'elemento.
            CodElemento = Elementi.PrelevaAnagraficaElementi(DBData, DBDataTran, (CodiceElemento & "").Trim(), FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, True, False, False, False)
            If (CodElemento.Codice & "").Trim() = "" Then Throw New Exception("er_PrelevaAnagraficaElementi_" & CodiceElemento)

            'Richiama la funzione di calcolo dei contiCont
            If Me.CalcolaContiCont(DBData, DBDataTran, Ciclo, TipoRiga, ContoStandard, CentroDiCosto, VoceDiCosto, ProdCursore, Magazzo, Causale, Omaggio, ScontoPagamento, CodElemento) = False Then Throw New Exception("er_CalcolaContiCont")

            ' The Integer 1 is converted to True by the Boolean return type.
            Return 1

        Catch errore As Exception

            Utility.LogRecord(errore, Login.Utente)

            Return False

        End Try

    End Function

#End Region

End Class
