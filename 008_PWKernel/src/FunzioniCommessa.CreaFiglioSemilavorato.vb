' Creates semi-finished product records for a job order and attaches them as detail rows under
' that job's row, checks whether a component already appears in a job, and maps statistics row
' types to short codes. Both creation paths follow the same sequence. They read the
' "GestioneCommessa" parameters, draw the next value from a per-product-type counter and build the
' product code from it. They then insert the product, write the counter back, find the job's row
' key and insert the detail row. Overloads that own a connection open it, delegate to the overload
' that takes a connection and transaction, and commit only when the result is positive. Failures
' are logged and returned as 0 or False rather than rethrown.
Imports System.Data.odbc
Imports System.Collections.Generic

Partial Public Class FunzioniCommessa

#Region "Dichiarazioni"

#End Region

#Region "Creazione prodotti per commessa"
    ''' <summary>
    ''' Works entirely on the caller's connection and transaction and never commits or rolls back.
    ''' It returns the new detail row key, or 0 after logging any failure. A 0 result can follow a
    ''' product insert or counter update that already ran, so the caller must roll back in that
    ''' case.
    ''' </summary>
    Public Function CreaFiglio(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Descrizione As String, ByVal VoceDiCosto As String, ByVal CodiceCommessa As String, ByVal ChiavePadre As Integer, ByVal Application As System.Web.HttpApplicationState, ByVal Stazione As Boolean, ByVal CentroDiCosto As String, ByVal Recupero As Boolean, ByVal Matricola As String) As Integer
        Dim Risultato As Integer = 0
        Try
            Dim Prodotti As New FunzioniProdotti(Login)
            ' AG_TIPOPROD is required and AG_PREFISSO is optional. Appending "" turns a Nothing
            ' value into an empty string so Trim cannot fail on it.
            Dim Parametri As Dictionary(Of String, String) = Utility.GetParameters("GestioneCommessa", "", True)
            Dim TipoProdotto As String = ""
            Dim Prefisso As String = ""
            If Parametri.ContainsKey("AG_TIPOPROD") AndAlso (Parametri("AG_TIPOPROD") & "").Trim <> "" Then
                TipoProdotto = (Parametri("AG_TIPOPROD") & "").Trim
            Else
                Throw New Exception("er_AG_TIPOPROD")
            End If
            If Parametri.ContainsKey("AG_PREFISSO") AndAlso (Parametri("AG_PREFISSO") & "").Trim <> "" Then Prefisso = (Parametri("AG_PREFISSO") & "").Trim
            ' The counter is keyed by product type, so a type "AG" would draw from counter
            ' "PRODOTTO_AG", shared by every product of that type.
            Dim Contatore As String = "PRODOTTO_" & TipoProdotto
            Dim Numero As Integer = CInt(Utility.GetNextNumber(DBdata, DBdataTran, Contatore, Login.Azienda, True, True, -1, "", "Funzioni Commessa"))
            ' A zero or negative number means no code could be reserved, so creation stops before
            ' anything is inserted.
            If Not Numero > 0 Then Throw New Exception("er_Get_CodiceProdotto")
            ' With prefix "P" and number 42 this gives "P000042", and the full code is
            ' "P000042-0". PadLeft does not truncate, so numbers above six digits just make a
            ' longer code.
            Dim CodiceBase As String = Prefisso & Numero.ToString.PadLeft(6, "0"c)
            Dim CodiceCompleto As String = CodiceBase & "-0"
            Dim CodiceRicerca As String = CodiceBase
            Dim UnitaMisura As String = ""
            ' The unit of measure comes from the company parameter UMNUMERICA rather than from the
            ' caller. A missing or blank value aborts creation.
            If Login.ParametriAziendali.ContainsKey("UMNUMERICA") AndAlso (Login.ParametriAziendali("UMNUMERICA") & "").trim <> "" Then
                UnitaMisura = CStr(Login.ParametriAziendali("UMNUMERICA"))
            Else
                Throw New Exception("er_UMNUMERICA")
            End If
            ' Inserts the product at the Semilavorato level, with the base code as search code and
            ' the full code repeated further down the argument list. Voce di costo and centro di
            ' costo are passed through. A failed insert throws with the code in the message so the
            ' log shows which code collided.
            If Not Prodotti.InserisciProdotto(DBdata, DBdataTran, CodiceCompleto, CodiceRicerca, "", "", "", CodiceBase, 0, Descrizione, "", UnitaMisura, "", "", "", "", 0, "", TipoProdotto, "", "", CodiceCompleto, UnitaMisura, 1, "", "", "", False,
                                              "", "", "", "", "", "", "", "", 0, False, "", "", "", 0, 0, 0, 0, "", False, True, False, 0, "", 0, False,
                                              FunzioniProdotti.LivelloProdotto.Semilavorato, "", "", "", "", FunzioniProdotti.UtilizzaRae.NoUtilizzo, FunzioniProdotti.UtilizzaConfezione.NoUtilizzo, VoceDiCosto, 0, "", False, "", "", 0,
                                              FunzioniProdotti.UtilizzareAdr.NonImpostato, "", 0, 0, "", 0, 0, "", CentroDiCosto, FunzioniProdotti.OriginePreferenziale.NonImpostato, "", "", "") Then Throw New Exception("er_InserisciProdotto_AGGIUNTIVO_" & CodiceCompleto)
            ' The counter is stored only after the insert succeeds. Both writes share the caller's
            ' transaction, so a rollback undoes them together.
            If Not Utility.SetNextNumber(DBdata, DBdataTran, Contatore, Numero, Login.Azienda, -1, "") Then Throw New Exception("er_Set_CodiceProdotto")
            Dim ChiaveRiga As Integer = 0
            ' Rows whose DITTA is null or empty match any company. There is no ORDER BY, so if
            ' several non-PROGETTAZIONE rows exist for the job, ExecuteScalar returns whichever
            ' CHIAVE the database yields first.
            Dim Sql As String = "SELECT CHIAVE FROM dt_commes_rows WHERE (DITTA IS NULL OR DITTA = '' OR DITTA=?) AND CODICECOMMESSA=? AND CODICEPRODOTTO<>'PROGETTAZIONE'"
            Dim Cmd As New OdbcCommand(Sql, DBdata, DBdataTran)
            ' ODBC binds "?" placeholders by position, so these AddWithValue calls must follow the
            ' placeholder order. The parameter names play no part in binding.
            Cmd.Parameters.AddWithValue("@Ditta", Login.Azienda & "")
            Cmd.Parameters.AddWithValue("@CodiceCommessa", CodiceCommessa & "")
            Dim Valore As Object = Cmd.ExecuteScalar()
            ' No row or a NULL key leaves ChiaveRiga at 0, which the next line turns into an error
            ' naming the job.
            If Valore IsNot Nothing AndAlso Valore IsNot DBNull.Value Then ChiaveRiga = Integer.Parse(CStr(Valore))
            If Not ChiaveRiga > 0 Then Throw New Exception("er_ChiaveRigaCommessa_" & CodiceCommessa)
            ' The new product is attached under ChiavePadre with a fixed quantity of 1. The
            ' returned key becomes the function's result.
            Dim ChiaveDettaglio As Integer = InserisciDettaglioRigaCommessa(DBdata, DBdataTran, CodiceCommessa, CStr(ChiaveRiga), CStr(ChiavePadre), CodiceCompleto, 1, Stazione, Recupero, Matricola)
            If Not ChiaveDettaglio > 0 Then Throw New Exception("er_InserisciDettaglioRigaCommessa")
            Risultato = ChiaveDettaglio
        Catch ex As Exception
            ' Swallowing the exception makes the function return 0, so callers must test the
            ' result instead of catching.
            Utility.LogRecord(ex, Login.Utente)
        End Try
        Return Risultato
    End Function

    ''' <summary>
    ''' Self-contained entry point: it opens its own connection from Login.DBAziendaString, runs the
    ''' transactional overload inside a new transaction and returns the detail key, or 0 after a
    ''' rollback.
    ''' </summary>
    Public Function CreaSemilavorato(ByVal Descrizione As String, ByVal CodiceCommessa As String, ByVal ChiavePadre As Integer, ByVal UnitaMisura As String, ByVal QuantitaTotale As Decimal, ByVal Application As System.Web.HttpApplicationState, ByVal Stazione As Boolean, ByVal VoceDiCosto As String, ByVal CentroDiCosto As String, ByVal Recupero As Boolean, ByVal Matricola As String) As Integer
        Dim Risultato As Integer = 0
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction
            Dim Chiave As Integer = CreaSemilavorato(DBdata, DBdataTran, Descrizione, CodiceCommessa, ChiavePadre, UnitaMisura, QuantitaTotale, Application, Stazione, VoceDiCosto, CentroDiCosto, Recupero, Matricola)
            ' The inner overload reports failure as 0 instead of throwing. This check turns that 0
            ' into an exception so the catch block rolls back the partial product and counter
            ' writes.
            If Not Chiave > 0 Then Throw New Exception("er_CreaSemilavorato")
            DBdataTran.Commit()
            DBdata.Close()
            Risultato = Chiave
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Try
                ' A transaction's Connection becomes Nothing once it has been committed or rolled
                ' back, so this skips a rollback after a successful commit, for example when only
                ' Close failed. Rollback errors are ignored so the Finally block still runs.
                If DBdataTran IsNot Nothing AndAlso DBdataTran.Connection IsNot Nothing Then DBdataTran.Rollback()
            Catch
            End Try
        Finally
            ' Guarantees the connection is closed on every path, including after a failed Open.
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
        Return Risultato
    End Function

    ''' <summary>
    ''' Mirrors CreaFiglio but reads the SL_ parameters, pads to eight digits, and uses the caller's
    ''' unit of measure and quantity. It also adds a product note naming the component it was
    ''' generated for. It runs on the caller's transaction and returns the detail key, or 0 after
    ''' logging.
    ''' </summary>
    Public Function CreaSemilavorato(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Descrizione As String, ByVal CodiceCommessa As String, ByVal ChiavePadre As Integer, ByVal UnitaMisura As String, ByVal QuantitaTotale As Decimal, ByVal Application As System.Web.HttpApplicationState, ByVal Stazione As Boolean, ByVal VoceDiCosto As String, ByVal CentroDiCosto As String, ByVal Recupero As Boolean, ByVal Matricola As String) As Integer
        Dim Risultato As Integer = 0
        Try
            Dim Prodotti As New FunzioniProdotti(Login)
            Dim Parametri As Dictionary(Of String, String) = Utility.GetParameters("GestioneCommessa", "", True)
            Dim TipoProdotto As String = ""
            Dim Prefisso As String = ""
            If Parametri.ContainsKey("SL_TIPOPROD") AndAlso (Parametri("SL_TIPOPROD") & "").Trim <> "" Then
                TipoProdotto = (Parametri("SL_TIPOPROD") & "").Trim
            Else
                Throw New Exception("er_SL_TIPOPROD")
            End If
            If Parametri.ContainsKey("SL_PREFISSO") AndAlso (Parametri("SL_PREFISSO") & "").Trim <> "" Then Prefisso = (Parametri("SL_PREFISSO") & "").Trim
            Dim Contatore As String = "PRODOTTO_" & TipoProdotto
            Dim Numero As Integer = CInt(Utility.GetNextNumber(DBdata, DBdataTran, Contatore, Login.Azienda, True, True, -1, "", "Funzioni Commessa"))
            If Not Numero > 0 Then Throw New Exception("er_Get_CodiceProdotto")
            ' With prefix "S" and number 42 this gives "S00000042", so the full code is
            ' "S00000042-0".
            Dim CodiceBase As String = Prefisso & Numero.ToString.PadLeft(8, "0"c)
            Dim CodiceCompleto As String = CodiceBase & "-0"
            Dim CodiceRicerca As String = CodiceBase
            If Not Prodotti.InserisciProdotto(DBdata, DBdataTran, CodiceCompleto, CodiceRicerca, "", "", "", CodiceBase, 0, Descrizione, "", UnitaMisura, "", "", "", "", 0, "", TipoProdotto, "", "", CodiceCompleto, UnitaMisura, 1, "", "", "", False,
                                              "", "", "", "", "", "", "", "", 0, False, "", "", "", 0, 0, 0, 0, "", False, True, False, 0, "", 0, False,
                                              FunzioniProdotti.LivelloProdotto.Semilavorato, "", "", "", "", FunzioniProdotti.UtilizzaRae.NoUtilizzo, FunzioniProdotti.UtilizzaConfezione.NoUtilizzo, VoceDiCosto, 0, "", False, "", "", 0,
                                              FunzioniProdotti.UtilizzareAdr.NonImpostato, "", 0, 0, "", 0, 0, "", CentroDiCosto, FunzioniProdotti.OriginePreferenziale.NonImpostato, "", "", "") Then Throw New Exception("er_InserisciProdotto_SEMILAVORATO_" & CodiceCompleto)
            If Not Utility.SetNextNumber(DBdata, DBdataTran, Contatore, Numero, Login.Azienda, -1, "") Then Throw New Exception("er_Set_CodiceProdotto")
            Dim ChiaveRiga As Integer = 0
            ' This is the same lookup as in CreaFiglio with the conditions reordered. DITTA is
            ' still the first placeholder, so the parameter order below still matches.
            Dim Sql As String = "SELECT CHIAVE FROM dt_commes_rows WHERE (DITTA=? OR DITTA IS NULL OR DITTA='') AND CODICECOMMESSA=? AND CODICEPRODOTTO<>'PROGETTAZIONE'"
            Dim Cmd As New OdbcCommand(Sql, DBdata, DBdataTran)
            Cmd.Parameters.AddWithValue("@Ditta", Login.Azienda & "")
            Cmd.Parameters.AddWithValue("@CodiceCommessa", CodiceCommessa & "")
            Dim Valore As Object = Cmd.ExecuteScalar()
            If Valore IsNot Nothing AndAlso Valore IsNot DBNull.Value Then ChiaveRiga = Integer.Parse(CStr(Valore))
            If Not ChiaveRiga > 0 Then Throw New Exception("er_ChiaveRigaCommessa_" & CodiceCommessa)
            ' Unlike CreaFiglio, the quantity here is the caller's QuantitaTotale.
            Dim ChiaveDettaglio As Integer = InserisciDettaglioRigaCommessa(DBdata, DBdataTran, CodiceCommessa, CStr(ChiaveRiga), CStr(ChiavePadre), CodiceCompleto, QuantitaTotale, Stazione, Recupero, Matricola)
            If Not ChiaveDettaglio > 0 Then Throw New Exception("er_InserisciDettaglioRigaCommessa")
            ' The detail row just inserted is read back to obtain its CodiceCompleto for the note.
            ' A Chiave of 0 means it could not be loaded.
            Dim Dettaglio As FunzioniCommessa.DettaglioRigaCommessa = RecuperaDettaglioRigaCommessa(DBdata, DBdataTran, ChiaveDettaglio)
            If Not Dettaglio.Chiave > 0 Then Throw New Exception("er_RecuperaDettaglioRigaCommessa")
            ' For a detail whose code is "X" the note reads "Generato per il componente X".
            Dim Nota As String = "Generato per il componente " & Dettaglio.CodiceCompleto
            ' The note is attached to the new product's code, not to the detail row. A failure
            ' here also makes the whole call return 0.
            If Not Prodotti.InserisciNota(DBdata, DBdataTran, CodiceCompleto, Nota, "", False, FunzioniProdotti.TipoNotaProdotto.Normale, "", False, 0, New ArrayList) Then Throw New Exception("er_InserisciNota")
            Risultato = ChiaveDettaglio
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
        Return Risultato
    End Function
#End Region

#Region "Controllo componente in commessa"
    ''' <summary>
    ''' Opens its own connection without a transaction and returns the check's Boolean as the string
    ''' "True" or "False". Errore is filled in by the core overload. Any failure outside that
    ''' overload returns "False" without setting Errore.
    ''' </summary>
    Public Function ControlloPresenzaComponenteInComessa(ByVal CodiceCommessa As String, ByVal ChiaveStazione As Integer, ByVal Componente As String, ByRef Errore As String) As String
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim Presente As Boolean
            Dim DBdataTran As OdbcTransaction = Nothing
            ' The integer station key is passed as a string because the core overload takes
            ' ChiaveStazione as text.
            Presente = ControlloPresenzaComponenteInComessa(DBdata, DBdataTran, CodiceCommessa, CStr(ChiaveStazione), Componente, Errore)
            DBdata.Close()
            Return CStr(Presente)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return CStr(False)
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Reuses the caller's open connection without a transaction and leaves it open. The result is
    ''' again "True" or "False" as a string.
    ''' </summary>
    Public Function ControlloPresenzaComponenteInComessa(ByRef DBdata As OdbcConnection, ByVal CodiceCommessa As String, ByVal ChiaveStazione As Integer, ByVal Componente As String, ByRef Errore As String) As String
        Dim Risultato As String
        Try
            Dim DBdataTran As OdbcTransaction = Nothing
            Risultato = CStr(ControlloPresenzaComponenteInComessa(DBdata, DBdataTran, CodiceCommessa, CStr(ChiaveStazione), Componente, Errore))
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Risultato = CStr(False)
        End Try
        Return Risultato
    End Function

    ''' <summary>
    ''' Core check. It first confirms the job exists in dt_commes, then counts detail rows for the
    ''' job and product, optionally restricted to one station. False with an empty Errore means "not
    ''' present". False with a code in Errore means the job is missing or an error occurred.
    ''' </summary>
    Public Function ControlloPresenzaComponenteInComessa(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceCommessa As String, ByVal ChiaveStazione As String, ByVal Componente As String, ByRef Errore As String) As Boolean
        Try
            Dim Sql As String = "SELECT COUNT(*) FROM dt_commes WHERE CODICE=?"
            Dim Cmd As OdbcCommand = Nothing
            ' OdbcCommand is built without a transaction when none is supplied, so the same method
            ' serves both transactional and plain callers.
            If DBdataTran Is Nothing Then
                Cmd = New OdbcCommand(Sql, DBdata)
            Else
                Cmd = New OdbcCommand(Sql, DBdata, DBdataTran)
            End If
            Cmd.Parameters.AddWithValue("@CodiceCommessa", CodiceCommessa & "")
            Dim Valore As Object = Cmd.ExecuteScalar()
            ' Both a NULL result and a count of 0 mean the job code is unknown.
            If Not (Valore IsNot Nothing AndAlso Valore IsNot DBNull.Value) OrElse Integer.Parse(CStr(Valore)) = 0 Then
                Errore = "at_commessanonesiste"
                Return False
            End If
            Sql = "SELECT COUNT(*) FROM dt_commes_detail WHERE CODICECOMMESSA=?"
            ' A station key of 0 or less searches the whole job. A non-numeric key makes CDbl
            ' throw, which ends in the catch block with the er_ error code.
            Dim FiltroStazione As Boolean = CDbl(ChiaveStazione) > 0
            ' The station placeholder is added under the same condition as its parameter further
            ' down, so positional binding stays aligned. For example, with key "15" the order is
            ' job, 15, component.
            If FiltroStazione Then Sql = Sql & " AND CHIAVEPADRE=?"
            Sql = Sql & " AND CODICEPRODOTTO=?"
            If DBdataTran Is Nothing Then
                Cmd = New OdbcCommand(Sql, DBdata)
            Else
                Cmd = New OdbcCommand(Sql, DBdata, DBdataTran)
            End If
            Cmd.Parameters.AddWithValue("@CodiceCommessa", CodiceCommessa & "")
            If FiltroStazione Then Cmd.Parameters.AddWithValue("@ChiaveStazione", ChiaveStazione & "")
            Cmd.Parameters.AddWithValue("@Componente", Componente & "")
            Valore = Cmd.ExecuteScalar()
            ' No matching row is a normal outcome, so Errore is cleared rather than set.
            If Not (Valore IsNot Nothing AndAlso Valore IsNot DBNull.Value) OrElse Integer.Parse(CStr(Valore)) = 0 Then
                Errore = ""
                Return False
            End If
            Errore = ""
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Any database or conversion failure is reported as not present, with this code in
            ' Errore so callers can tell it apart from a real absence.
            Errore = "er_ControlloPresenzaComponenteInComessa"
            Return False
        End Try
    End Function
#End Region

#Region "Statistiche"
    ''' <summary>
    ''' Maps each statistics row type to a two-character code; for example Produzione gives "PP" and
    ''' FatturatoVoceSpesaAcquisto gives "F1".
    ''' </summary>
    Private Function TipoRigaStat_DaEnumAString(ByVal TipoRiga As FunzioniCommessa.TipoRigaStatistiche, Optional ByVal StringaPerIlFile As String = "") As String
        Select Case TipoRiga
            Case FunzioniCommessa.TipoRigaStatistiche.OrdineAcquisto
                StringaPerIlFile &= "  tiporiga = OrdineAcquisto"
                Return "OA"
            Case FunzioniCommessa.TipoRigaStatistiche.VoceSpesaAcquisto
                StringaPerIlFile &= "  tiporiga = VoceSpesaAcquisto"
                Return "VA"
            Case FunzioniCommessa.TipoRigaStatistiche.OrdineContoLavoro
                StringaPerIlFile &= "  tiporiga = OrdineContoLavoro"
                Return "OT"
            Case FunzioniCommessa.TipoRigaStatistiche.VoceSpesaContoLavoro
                StringaPerIlFile &= "  tiporiga = VoceSpesaContoLavoro"
                Return "VT"
            Case FunzioniCommessa.TipoRigaStatistiche.BollettatoAcquisto
                StringaPerIlFile &= "  tiporiga = BollettatoAcquisto"
                Return "BA"
            Case FunzioniCommessa.TipoRigaStatistiche.BollettatoContoLavoro
                StringaPerIlFile &= "  tiporiga = BollettatoContoLavoro"
                Return "BT"
            Case FunzioniCommessa.TipoRigaStatistiche.FatturatoAcquisto
                StringaPerIlFile &= "  tiporiga = FatturatoAcquisto"
                Return "FA"
            Case FunzioniCommessa.TipoRigaStatistiche.FatturatoVoceSpesaAcquisto
                StringaPerIlFile &= "  tiporiga = FatturatoVoceSpesaAcquisto"
                Return "F1"
            Case FunzioniCommessa.TipoRigaStatistiche.FatturatoContoLavoro
                StringaPerIlFile &= "  tiporiga = FatturatoContoLavoro"
                Return "FT"
            Case FunzioniCommessa.TipoRigaStatistiche.FatturatoVoceSpesaContoLavoro
                StringaPerIlFile &= "  tiporiga = FatturatoVoceSpesaContoLavoro"
                Return "F2"
            Case FunzioniCommessa.TipoRigaStatistiche.FatturatoNonOrdinato
                StringaPerIlFile &= "  tiporiga = FatturatoNonOrdinato"
                Return "F3"
            Case FunzioniCommessa.TipoRigaStatistiche.Montaggio
                StringaPerIlFile &= "  tiporiga = Montaggio"
                Return "PM"
            Case FunzioniCommessa.TipoRigaStatistiche.Progettazione
                StringaPerIlFile &= "  tiporiga = Progettazione"
                Return "PR"
            Case FunzioniCommessa.TipoRigaStatistiche.Produzione
                StringaPerIlFile &= "  tiporiga = Produzione"
                Return "PP"
            ' Any enum value not listed above yields an empty code.
            Case Else
                Return ""
        End Select
    End Function
#End Region

End Class
