' Inserts, updates, cancels, restores and deletes warehouse rows in the an_magazzini table of the
' company database. Each write operation comes as a pair: a wrapper that opens a connection from
' Login.DBAziendaString, begins a transaction, calls the overload taking that connection and
' transaction, and then commits or rolls back; and that worker overload, which other code can call
' inside a wider transaction. Workers catch their own exceptions, log them with Utility.LogRecord
' and return False. The wrapper turns that False into an exception so the whole transaction is
' rolled back. Deletion first counts movements in dt_maga_mov, and cancel, restore and delete also
' call the matching IndirizziMagazzino routine in the same transaction.
Imports TelnoVan
Imports System.Data.Odbc

Partial Public Class FunzioniMagazzino


#Region "Dichiarazioni"

#End Region


#Region "Gestione Magazzini"

    ''' <summary>
    ''' Runs the insert in a transaction of its own and returns True only after a successful commit.
    ''' Any failure, including the worker returning False, rolls back, logs and returns False.
    ''' </summary>
    Public Function InserisciMagazzino(ByVal Codice As String, ByVal Descrizione As String, ByVal TipoMagazzino As String, ByVal CodiceGruppo As String, _
                                       ByVal MagazzinoDefault As Boolean, ByVal CodiceElementoAssociato As String, ByVal TipoElementoAssociato As String, _
                                       ByVal FaseProduzioneAssociata As String, ByVal ConsideraInCalcoloMRP As Boolean, ByVal MovimentazioneConBuoni As Boolean, _
                                       ByVal NonMovimentabile As Boolean, ByVal Ubicazioni As Boolean, ByVal UbicazioneDefaultRicezione As String, _
                                       ByVal UbicazioneDefaultSpedizione As String, ByVal UbicazioneDefaultProduzione As String, _
                                       ByVal UbicazioneDefaultTrasporto As String, ByVal ConsideraGiacExtraMRP As Boolean, ByVal CentroDiCosto As String, _
                                       ByVal Fiscale As Boolean, _
                                       ByVal Lettore As Boolean, ByVal CodiceMagazzinoLE As String, ByVal ConsideraGiacTranMRP As Boolean, _
                                       ByVal GestioneEsclusiva As Boolean, ByVal MagaCollaudo As String, ByVal MagaArrivoMerce As String, _
                                                 ByVal MagaAccettazione As String, ByVal AliasMaga As String, ByVal Cespiti As Boolean, ByVal DPI As Boolean, _
                                                 ByVal MagazziniOrigineImpegno As String, ByVal MagazzinoTransito As String, ByVal GiorniConfermaTransito As Integer) As Boolean

        Dim DBData As New OdbcConnection
        ' Starts as Nothing so the Catch block can tell whether BeginTransaction was reached; if
        ' Open fails there is no transaction to roll back.
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction
            ' The worker never throws, so this Throw is what sends a failed insert into the
            ' rollback below. The failure is then logged twice: once by the worker and once here
            ' with this message.
            If Not InserisciMagazzino(DBData, DBDataTran, Codice, Descrizione, TipoMagazzino, CodiceGruppo, _
                                     MagazzinoDefault, CodiceElementoAssociato, TipoElementoAssociato, _
                                     FaseProduzioneAssociata, ConsideraInCalcoloMRP, MovimentazioneConBuoni, _
                                     NonMovimentabile, Ubicazioni, UbicazioneDefaultRicezione, _
                                     UbicazioneDefaultSpedizione, UbicazioneDefaultProduzione, _
                                     UbicazioneDefaultTrasporto, ConsideraGiacExtraMRP, CentroDiCosto, _
                                     Fiscale, Lettore, CodiceMagazzinoLE, ConsideraGiacTranMRP, _
                                     GestioneEsclusiva, MagaCollaudo, MagaArrivoMerce, MagaAccettazione, AliasMaga, _
                                     Cespiti, DPI, MagazziniOrigineImpegno, MagazzinoTransito, GiorniConfermaTransito) _
                Then Throw New Exception("er_InserisciMagazzino")

            ' Commit comes before Close; closing first would leave the insert uncommitted.
            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            If Not DBDataTran Is Nothing Then DBDataTran.Rollback()
            DBData.Close()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Inserts one warehouse row on the caller's connection and transaction, so the caller decides
    ''' whether to commit or roll back. Returns True only when exactly one row was inserted; errors
    ''' are logged and reported as False.
    ''' </summary>
    Public Function InserisciMagazzino(ByRef DBdata As OdbcConnection, _
                                       ByRef DBdataTran As OdbcTransaction, ByVal Codice As String, _
                                       ByVal Descrizione As String, ByVal TipoMagazzino As String, _
                                       ByVal CodiceGruppo As String, ByVal MagazzinoDefault As Boolean, _
                                       ByVal CodiceElementoAssociato As String, ByVal TipoElementoAssociato As String, _
                                       ByVal FaseProduzioneAssociata As String, _
                                       ByVal ConsideraInCalcoloMRP As Boolean, ByVal MovimentazioneConBuoni As Boolean, _
                                       ByVal NonMovimentabile As Boolean, ByVal Ubicazioni As Boolean, _
                                       ByVal UbicazioneDefaultRicezione As String, ByVal UbicazioneDefaultSpedizione As String, _
                                       ByVal UbicazioneDefaultProduzione As String, _
                                       ByVal UbicazioneDefaultTrasporto As String, _
                                       ByVal ConsideraGiacExtraMRP As Boolean, ByVal CentroDiCosto As String, _
                                       ByVal Fiscale As Boolean, _
                                       ByVal Lettore As Boolean, ByVal CodiceMagazzinoLE As String, _
                                       ByVal ConsideraGiacTranMRP As Boolean, ByVal GestioneEsclusiva As Boolean, _
                                       ByVal MagaCollaudo As String, ByVal MagaArrivoMerce As String, _
                                       ByVal MagaAccettazione As String, ByVal AliasMaga As String, ByVal Cespiti As Boolean, ByVal DPI As Boolean, _
                                       ByVal MagazziniOrigineImpegno As String, ByVal MagazzinoTransito As String, ByVal GiorniConfermaTransito As Integer) As Boolean
        Try

            Dim SQLString As String
            ' Columns and VALUES are matched only by position, so a new column needs its value
            ' appended at the same place further down.
            SQLString = "INSERT INTO an_magazzini (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CODICE,DESCRIZIONE,TIPOMAGAZZINO,CODICEGRUPPO,MAGAZZINODEFAULT,CODICEELEMENTOASSOCIATO,TIPOELEMENTOASSOCIATO,FASEPRODUZIONEASSOCIATA,CONSIDERAINCALCOLOMRP,MOVIMENTAZIONECONBUONI,NONMOVIMENTABILE,UBICAZIONI,UBICAZIONEDEFAULTRICEZIONE,UBICAZIONEDEFAULTSPEDIZIONE,UBICAZIONEDEFAULTPRODUZIONE,UBICAZIONEDEFAULTTRASPORTO,CONSIDERAGIACEXTRAMRP,CENTRODICOSTO,FISCALE,LETTORE,MAGALE,CONSIDERAGIACTRANMRP,GESTIONEESCLUSIVA,MAGACOLLAUDO,MAGAARRIVOMERCE,MAGAACCETTAZIONE,ALIAS,CESPITI,DPI,MAGAZZINIORIIMPEGNO,MAGATRANSITO,GIORNICONFERMATRANSITO)"
            ' The first eight values fill the bookkeeping columns: INUSE 0, empty USERINUSE and
            ' PRGINUSE, server time, current user, tab application and company. STATO is left
            ' empty, the same value RipristinaMagazzino writes back, unlike the 'A' set by
            ' AnnullaMagazzino.
            SQLString &= " VALUES(0,'','',CURRENT_TIMESTAMP,'" & Login.Utente & "','" & Login.ApplicazioneDelTab & "','" & Login.Azienda & "','',"
            SQLString &= "'" & Utility.ValidateString(Codice) & "',"
            SQLString &= "'" & Utility.ValidateString(Descrizione) & "',"
            SQLString &= "'" & Utility.ValidateString(TipoMagazzino) & "',"
            SQLString &= "'" & Utility.ValidateString(CodiceGruppo) & "',"
            ' MagazzinoDefault is stored as the text 'true' or 'false', the form ModificaMagazzino
            ' also uses when clearing it on other warehouses. Most other flags go through
            ' Convert_BooleanToInt as unquoted numbers.
            SQLString &= "'" & Utility.ValidateString(MagazzinoDefault.ToString.ToLower) & "',"
            ' Appending an empty string turns a Nothing argument into an empty string before
            ' ValidateString sees it, because VB concatenation treats Nothing as empty.
            SQLString &= "'" & Utility.ValidateString(CodiceElementoAssociato & "") & "',"
            SQLString &= "'" & Utility.ValidateString(TipoElementoAssociato & "") & "',"
            SQLString &= "'" & Utility.ValidateString(FaseProduzioneAssociata & "") & "',"
            SQLString &= Utility.Convert_BooleanToInt(ConsideraInCalcoloMRP) & ","
            ' MovimentazioneConBuoni is also written as quoted 'true'/'false' text, but it does
            ' not pass through ValidateString.
            SQLString &= "'" & MovimentazioneConBuoni.ToString.ToLower & "',"
            SQLString &= Utility.Convert_BooleanToInt(NonMovimentabile) & ","
            SQLString &= Utility.Convert_BooleanToInt(Ubicazioni) & ","
            SQLString &= "'" & Utility.ValidateString(UbicazioneDefaultRicezione & "") & "',"
            SQLString &= "'" & Utility.ValidateString(UbicazioneDefaultSpedizione & "") & "',"
            SQLString &= "'" & Utility.ValidateString(UbicazioneDefaultProduzione & "") & "',"
            SQLString &= "'" & Utility.ValidateString(UbicazioneDefaultTrasporto & "") & "',"
            SQLString &= Utility.Convert_BooleanToInt(ConsideraGiacExtraMRP) & ","
            SQLString &= "'" & Utility.ValidateString(CentroDiCosto & "") & "',"
            SQLString &= Utility.Convert_BooleanToInt(Fiscale) & ","
            SQLString &= Utility.Convert_BooleanToInt(Lettore) & ","
            ' MAGALE is the only value sent as an ODBC parameter. The ? placeholder is positional,
            ' so the parameter added below binds to it by order, not by its @MAGALE name.
            SQLString &= "?,"
            SQLString &= Utility.Convert_BooleanToInt(ConsideraGiacTranMRP) & ","
            SQLString &= Utility.Convert_BooleanToInt(GestioneEsclusiva) & ","
            SQLString &= "'" & Utility.ValidateString(MagaCollaudo & "") & "',"
            SQLString &= "'" & Utility.ValidateString(MagaArrivoMerce & "") & "',"
            SQLString &= "'" & Utility.ValidateString(MagaAccettazione & "") & "',"
            SQLString &= "'" & Utility.ValidateString(AliasMaga & "") & "',"
            SQLString &= Utility.Convert_BooleanToInt(Cespiti) & ","
            SQLString &= Utility.Convert_BooleanToInt(DPI) & ","
            SQLString &= "'" & Utility.ValidateString(MagazziniOrigineImpegno & "") & "',"
            SQLString &= "'" & Utility.ValidateString(MagazzinoTransito & "") & "',"
            ' The integer is turned into text by the concatenation; for example, 30 becomes the
            ' literal 30 just before the closing parenthesis.
            SQLString &= GiorniConfermaTransito
            SQLString &= ")"
            ' Binding the command to the caller's transaction makes the insert part of that unit
            ' of work.
            Dim MyCMD As New Odbc.OdbcCommand(SQLString, DBdata, DBdataTran)
            MyCMD.Parameters.AddWithValue("@MAGALE", CodiceMagazzinoLE & "")
            ' Any count other than one, for example zero rows, becomes an exception, so the Catch
            ' returns False and the caller can roll back.
            If MyCMD.ExecuteNonQuery <> 1 Then Throw New Exception("er_InserisciMagazzino_" & Codice)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function


    ''' <summary>
    ''' Uses the same transactional wrapper as the insert. The update and any clearing of other
    ''' default warehouses are committed together or rolled back together.
    ''' </summary>
    Public Function ModificaMagazzino(ByVal Codice As String, ByVal Descrizione As String, ByVal TipoMagazzino As String, ByVal CodiceGruppo As String, ByVal MagazzinoDefault As Boolean, ByVal CodiceElementoAssociato As String, ByVal TipoElementoAssociato As String, ByVal FaseProduzioneAssociata As String, ByVal ConsideraInCalcoloMRP As Boolean, ByVal MovimentazioneConBuoni As Boolean, ByVal NonMovimentabile As Boolean, ByVal Ubicazioni As Boolean, ByVal UbicazioneDefaultRicezione As String, ByVal UbicazioneDefaultSpedizione As String, ByVal UbicazioneDefaultProduzione As String, ByVal UbicazioneDefaultTrasporto As String, ByVal ConsideraGiacExtraMRP As Boolean, ByVal CentroDiCosto As String, ByVal Fiscale As Boolean, ByVal Lettore As Boolean, ByVal MagazzinoLE As String, ByVal ConsideraGiacTranMRP As Boolean, ByVal GestioneEsclusiva As Boolean, ByVal MagaCollaudo As String, ByVal MagaArrivoMerce As String, ByVal MagaAccettazione As String, ByVal AliasMaga As String, ByVal Cespiti As Boolean, ByVal DPI As Boolean, ByVal MagazziniOrigineImpegno As String, ByVal MagazzinoTransito As String, ByVal GiorniConfermaTransito As Integer) As Boolean

        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction


            ' The worker has already logged its error. Throwing here, with the code in the
            ' message, makes the rollback undo the update together with the default-flag clearing.
            If Not ModificaMagazzino(DBData, DBDataTran, Codice, Descrizione, TipoMagazzino, CodiceGruppo, MagazzinoDefault, CodiceElementoAssociato, TipoElementoAssociato, FaseProduzioneAssociata, ConsideraInCalcoloMRP, MovimentazioneConBuoni, NonMovimentabile, Ubicazioni, UbicazioneDefaultRicezione, UbicazioneDefaultSpedizione, UbicazioneDefaultProduzione, UbicazioneDefaultTrasporto, ConsideraGiacExtraMRP, CentroDiCosto, Fiscale, Lettore, MagazzinoLE, ConsideraGiacTranMRP, GestioneEsclusiva, MagaCollaudo, MagaArrivoMerce, MagaAccettazione, AliasMaga, Cespiti, DPI, MagazziniOrigineImpegno, MagazzinoTransito, GiorniConfermaTransito) Then Throw New Exception("er_ModificaMagazzino_" & Codice)

            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            If Not DBDataTran Is Nothing Then DBDataTran.Rollback()
            DBData.Close()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Rewrites the descriptive and flag columns of the warehouse with this Codice. CODICE, DITTA,
    ''' INUSE and STATO are not changed. When the warehouse is marked as default, the flag is
    ''' cleared on the company's other warehouses in the same transaction. Returns False on any
    ''' error or when the update does not hit exactly one row.
    ''' </summary>
    Public Function ModificaMagazzino(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Codice As String, ByVal Descrizione As String, ByVal TipoMagazzino As String, ByVal CodiceGruppo As String,              ByVal MagazzinoDefault As Boolean, _
                                      ByVal CodiceElementoAssociato As String, ByVal TipoElementoAssociato As String, ByVal FaseProduzioneAssociata As String, _
                                      ByVal ConsideraInCalcoloMRP As Boolean, ByVal MovimentazioneConBuoni As Boolean, ByVal NonMovimentabile As Boolean, _
                                      ByVal Ubicazioni As Boolean, ByVal UbicazioneDefaultRicezione As String, ByVal UbicazioneDefaultSpedizione As String, _
                                      ByVal UbicazioneDefaultProduzione As String, ByVal UbicazioneDefaultTrasporto As String, ByVal ConsideraGiacExtraMRP As Boolean, _
                                      ByVal CentroDiCosto As String, ByVal Fiscale As Boolean, _
                                      ByVal Lettore As Boolean, ByVal MagazzinoLE As String, ByVal ConsideraGiacTranMRP As Boolean, _
                                      ByVal GestioneEsclusiva As Boolean, ByVal MagaCollaudo As String, _
                                      ByVal MagaArrivoMerce As String, ByVal MagaAccettazione As String, ByVal AliasMaga As String, ByVal Cespiti As Boolean, ByVal DPI As Boolean, _
                                      ByVal MagazziniOrigineImpegno As String, ByVal MagazzinoTransito As String, ByVal GiorniConfermaTransito As Integer) As Boolean
        Try
            Dim SQLString As String
            SQLString = "UPDATE an_magazzini"
            ' The audit columns are refreshed on every update with server time, current user and
            ' tab application.
            SQLString &= " SET PWDATA=CURRENT_TIMESTAMP,"
            SQLString &= " PWUTENTE='" & Login.Utente & "',"
            SQLString &= " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            SQLString &= " DESCRIZIONE='" & Utility.ValidateString(Descrizione) & "',"
            SQLString &= " TIPOMAGAZZINO='" & Utility.ValidateString(TipoMagazzino) & "',"
            SQLString &= " CODICEGRUPPO='" & Utility.ValidateString(CodiceGruppo) & "',"
            SQLString &= " MAGAZZINODEFAULT='" & Utility.ValidateString(MagazzinoDefault.ToString.ToLower) & "',"
            SQLString &= " CODICEELEMENTOASSOCIATO='" & Utility.ValidateString(CodiceElementoAssociato) & "',"
            SQLString &= " TIPOELEMENTOASSOCIATO='" & Utility.ValidateString(TipoElementoAssociato) & "',"
            SQLString &= " FASEPRODUZIONEASSOCIATA='" & Utility.ValidateString(FaseProduzioneAssociata) & "',"
            SQLString &= " CONSIDERAINCALCOLOMRP=" & Utility.Convert_BooleanToInt(ConsideraInCalcoloMRP) & ","
            SQLString &= " CONSIDERAGIACEXTRAMRP=" & Utility.Convert_BooleanToInt(ConsideraGiacExtraMRP) & ","
            SQLString &= " MOVIMENTAZIONECONBUONI='" & MovimentazioneConBuoni.ToString.ToLower & "',"
            SQLString &= " NONMOVIMENTABILE=" & Utility.Convert_BooleanToInt(NonMovimentabile) & ","
            SQLString &= " UBICAZIONI=" & Utility.Convert_BooleanToInt(Ubicazioni) & ","
            SQLString &= " UBICAZIONEDEFAULTRICEZIONE='" & Utility.ValidateString(UbicazioneDefaultRicezione) & "',"
            SQLString &= " UBICAZIONEDEFAULTSPEDIZIONE='" & Utility.ValidateString(UbicazioneDefaultSpedizione) & "',"
            SQLString &= " UBICAZIONEDEFAULTPRODUZIONE='" & Utility.ValidateString(UbicazioneDefaultProduzione) & "',"
            SQLString &= " UBICAZIONEDEFAULTTRASPORTO='" & Utility.ValidateString(UbicazioneDefaultTrasporto) & "',"
            SQLString &= " CENTRODICOSTO='" & Utility.ValidateString(CentroDiCosto) & "',"
            SQLString &= " FISCALE =" & Utility.Convert_BooleanToInt(Fiscale) & ","
            SQLString &= " LETTORE =" & Utility.Convert_BooleanToInt(Lettore) & ","
            ' This statement has two positional placeholders, MAGALE and then ALIAS. The
            ' parameters below must be added in that same order, because ODBC binds them by
            ' position and ignores their names.
            SQLString &= " MAGALE =?,"
            SQLString &= " CONSIDERAGIACTRANMRP=" & Utility.Convert_BooleanToInt(ConsideraGiacTranMRP) & ","
            SQLString &= " GESTIONEESCLUSIVA=" & Utility.Convert_BooleanToInt(GestioneEsclusiva) & ","
            SQLString &= " MAGACOLLAUDO='" & Utility.ValidateString(MagaCollaudo) & "',"
            SQLString &= " MAGAARRIVOMERCE='" & Utility.ValidateString(MagaArrivoMerce & "") & "',"
            SQLString &= " MAGAACCETTAZIONE='" & Utility.ValidateString(MagaAccettazione & "") & "',"
            ' Unlike the insert, ALIAS is bound as a parameter here instead of being embedded as a
            ' literal.
            SQLString &= " ALIAS =?,"
            SQLString &= " CESPITI =" & Utility.Convert_BooleanToInt(Cespiti) & ","
            SQLString &= " DPI =" & Utility.Convert_BooleanToInt(DPI) & ","
            SQLString &= " MAGAZZINIORIIMPEGNO='" & Utility.ValidateString(MagazziniOrigineImpegno & "") & "',"
            SQLString &= " MAGATRANSITO='" & Utility.ValidateString(MagazzinoTransito & "") & "',"
            SQLString &= " GIORNICONFERMATRANSITO =" & GiorniConfermaTransito
            ' The row is matched by CODICE alone. If more than one row shares the code, the count
            ' check below fails and the caller's rollback discards the update.
            SQLString &= " WHERE CODICE='" & Utility.ValidateString(Codice) & "'"
            Dim MyCMD As New Odbc.OdbcCommand(SQLString, DBdata, DBdataTran)
            MyCMD.Parameters.AddWithValue("@MAGALE", MagazzinoLE & "")
            MyCMD.Parameters.AddWithValue("@ALIAS", AliasMaga & "")
            If MyCMD.ExecuteNonQuery <> 1 Then Throw New Exception("er_ModificaMagazzino_" & Codice)
            ' Marking this warehouse as default sets MAGAZZINODEFAULT to 'false' on every other
            ' row of the same DITTA. For example, making W2 default while W1 was default leaves
            ' only W2 at 'true' in that company. The number of rows changed is not checked, so
            ' having no other warehouses is fine.
            If MagazzinoDefault Then
                Dim Condizioni As New System.Collections.Specialized.StringCollection
                Condizioni.Add("DITTA='" & Login.Azienda & "'")
                Condizioni.Add("CODICE<>'" & Utility.ValidateString(Codice) & "'")
                Dim Aggiornati As Integer = Utility.SetFlag(DBdata, DBdataTran, "an_magazzini", "false", "MAGAZZINODEFAULT", Condizioni)
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function


    ''' <summary>
    ''' Cancels a warehouse in its own transaction, so the status change and the address step either
    ''' both persist or both roll back.
    ''' </summary>
    Public Function AnnullaMagazzino(ByVal Codice As String) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction
            If Not AnnullaMagazzino(DBData, DBDataTran, Codice) Then Throw New Exception("er_AnnullaMagazzino")

            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            If Not DBDataTran Is Nothing Then DBDataTran.Rollback()
            DBData.Close()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Soft-cancels by setting STATO to 'A' on the row with this code instead of deleting it, then
    ''' runs AnnullaIndirizziMagazzino for the same code. If the status update touches anything
    ''' other than exactly one row, or the second step returns False, an exception is raised, logged
    ''' and reported as False.
    ''' </summary>
    Public Function AnnullaMagazzino(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Codice As String) As Boolean
        Try
            Dim strWhere As New System.Collections.Specialized.StringCollection
            strWhere.Add("CODICE='" & Utility.ValidateString(Codice) & "'")
            If Utility.SetFlag(DBdata, DBdataTran, "an_magazzini", "A", "STATO", strWhere) <> 1 Then Throw New Exception("er_AnnullaMagazzino")

            ' The callee receives the value returned by ValidateString, not the raw code.
            If Not AnnullaIndirizziMagazzino(DBdata, DBdataTran, Utility.ValidateString(Codice)) Then Throw New Exception("er_AnnullaIndirizziMagazzino")


            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Restores a cancelled warehouse in its own transaction. Unlike the other wrappers it logs
    ''' before rolling back, which does not change the outcome.
    ''' </summary>
    Public Function RipristinaMagazzino(ByVal Codice As String) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction
            If Not RipristinaMagazzino(DBData, DBDataTran, Codice) Then Throw New Exception("er_RipristinaMagazzino")

            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If Not DBDataTran Is Nothing Then DBDataTran.Rollback()
            DBData.Close()
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Reverses AnnullaMagazzino: STATO goes back to the empty value InserisciMagazzino writes, and
    ''' RipristinaIndirizziMagazzino runs for the same code. Exactly one row must be updated.
    ''' </summary>
    Public Function RipristinaMagazzino(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Codice As String) As Boolean
        Try
            Dim strWhere As New System.Collections.Specialized.StringCollection
            strWhere.Add("CODICE='" & Utility.ValidateString(Codice) & "'")
            If Utility.SetFlag(DBdata, DBdataTran, "an_magazzini", "", "STATO", strWhere) <> 1 Then Throw New Exception("er_RipristinaMagazzino")

            If Not RipristinaIndirizziMagazzino(DBdata, DBdataTran, Utility.ValidateString(Codice)) Then Throw New Exception("er_RipristinaIndirizziMagazzino")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Checks whether a warehouse can be deleted, using a connection of its own and no transaction.
    ''' Any error, including a failed Open, yields False, so the warehouse is treated as not
    ''' deletable.
    ''' </summary>
    Public Function ControllaSeMagazzinoEliminabile(ByVal Codice As String) As Boolean
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            ' Left as Nothing so the three-argument overload builds its command without a
            ' transaction.
            Dim DBDataTran As OdbcTransaction = Nothing

            ' The result is assigned to the function name instead of returned, so the Close below
            ' still runs before the method exits.
            ControllaSeMagazzinoEliminabile = ControllaSeMagazzinoEliminabile(DBData, DBDataTran, Codice)
            DBData.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' Closes only if the connection is not Closed (ConnectionState value 0). This covers
            ' exceptions thrown after Open; on the normal path the connection is already closed
            ' and nothing happens.
            If CInt(DBData.State) <> 0 Then DBData.Close()
        End Try

    End Function


    ''' <summary>
    ''' Overload for callers holding an open connection but no transaction; it forwards Nothing as
    ''' the transaction.
    ''' </summary>
    Public Function ControllaSeMagazzinoEliminabile(ByRef DBdata As OdbcConnection, ByVal Codice As String) As Boolean
        Try
            ControllaSeMagazzinoEliminabile = ControllaSeMagazzinoEliminabile(DBdata, Nothing, Codice)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Counts movement rows in dt_maga_mov for the code, bound as a positional parameter, and
    ''' returns True only when there are none. Errors return False, so a failing query never reports
    ''' a warehouse as deletable.
    ''' </summary>
    Public Function ControllaSeMagazzinoEliminabile(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Codice As String) As Boolean
        Try
            Dim SQLString As String
            SQLString = "SELECT COUNT(*) FROM dt_maga_mov WHERE MAGAZZINO=?"
            Dim myCMD As OdbcCommand = Nothing
            ' The two constructors let the same query run either inside a caller's transaction or
            ' on a plain connection.
            If DBdataTran Is Nothing Then
                myCMD = New OdbcCommand(SQLString, DBdata)
            Else
                myCMD = New OdbcCommand(SQLString, DBdata, DBdataTran)
            End If
            myCMD.Parameters.AddWithValue("@MAGAZZINO", Codice & "")
            ' ExecuteScalar returns an Object, which is compared with 0 at run time. A count of 0
            ' gives True; a count of 3 gives False.
            Return (myCMD.ExecuteScalar <= 0)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Deletes a warehouse in its own transaction, so reference clearing, row deletion and the
    ''' address step commit or roll back together.
    ''' </summary>
    Public Function EliminaMagazzino(ByVal Codice As String) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction
            If Not EliminaMagazzino(DBData, DBDataTran, Codice) Then Throw New Exception("er_EliminaMagazzino")

            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            If Not DBDataTran Is Nothing Then DBDataTran.Rollback()
            DBData.Close()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Deletes the warehouse only when ControllaSeMagAMovimentato finds no movements. First, every
    ''' warehouse whose MAGACOLLAUDO holds this code has that column emptied; then the row is
    ''' deleted; then EliminaIndirizziMagazzino runs. When movements exist nothing is changed and
    ''' True is still returned, so the wrapper commits an empty transaction and reports success.
    ''' </summary>
    Public Function EliminaMagazzino(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal codeMaga As String) As Boolean

        Try
            If Not ControllaSeMagAMovimentato(DBdata, DBdataTran, codeMaga) Then

                Dim Condizioni As New System.Collections.Specialized.StringCollection
                Condizioni.Add("MAGACOLLAUDO='" & Utility.ValidateString(codeMaga) & "'")
                ' References are cleared before the row is removed, so no warehouse keeps pointing
                ' at a deleted code. Zero rows is normal when nothing refers to it; only a
                ' negative result counts as a failure.
                Dim Aggiornati As Integer = Utility.SetFlag(DBdata, DBdataTran, "an_magazzini", "", "MAGACOLLAUDO", Condizioni)
                If Aggiornati < 0 Then Throw New Exception("er_AggiornaMagazziniCollagatiMagaCollaudo_" & codeMaga)

                Condizioni = New System.Collections.Specialized.StringCollection
                Condizioni.Add("CODICE='" & Utility.ValidateString(codeMaga) & "'")
                ' Exactly one row must be deleted. Zero (code not found) or several become an
                ' exception, and the caller's rollback also undoes the reference clearing above.
                If Utility.DeleteRecord(DBdata, DBdataTran, "an_magazzini", Condizioni) <> 1 Then Throw New Exception("er_EliminaMagazzino_" & codeMaga)

                If Not EliminaIndirizziMagazzino(DBdata, DBdataTran, Utility.ValidateString(codeMaga)) Then Throw New Exception("er_EliminaIndirizziMagazzino")
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Returns True when dt_maga_mov holds at least one movement for the code. No return type is
    ''' declared, so the result is an Object holding a Boolean. On error it returns True, which
    ''' makes EliminaMagazzino skip the deletion rather than delete a warehouse it could not check.
    ''' </summary>
    Private Function ControllaSeMagAMovimentato(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal codeMaga As String)
        Try
            Dim SQLString As String
            SQLString = "SELECT COUNT(*) FROM dt_maga_mov WHERE MAGAZZINO=?"
            Dim myCMD As OdbcCommand
            myCMD = New OdbcCommand(SQLString, DBdata, DBdataTran)
            myCMD.Parameters.AddWithValue("@MAGAZZINO", codeMaga & "")

            Return (myCMD.ExecuteScalar > 0)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return True
        End Try
    End Function


#End Region



End Class
