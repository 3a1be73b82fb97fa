' Inserts and updates rows of the pdpro00f production-order table over ODBC, and moves a row to a
' new generation sequence. Each operation is a pair of overloads: the outer one opens a
' connection, begins a transaction, calls the inner one with them, then commits, or rolls back on
' any failure. The inner one builds the SQL text by concatenation and runs it inside the caller's
' transaction without committing or closing. For insert and update, a non-blank Libreria selects
' the second company connection, prefixes the table name, leaves out the control columns and
' writes numbers as quoted literals. A blank Libreria fills the audit columns and writes numbers
' unquoted. Errors are logged through Utility.LogRecord and come back as -1 or False instead of
' being rethrown.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniOrdiniProduzione

#Region "ORDINI PRODUZIONE"

    'ORDINI PRODUZIONE MELROTRO
    Public Function InserisciOrdineProduzioneMELROTRO(ByVal ChiaveRiga As Integer, ByVal Reparto As String, ByVal Prodotto As String, ByVal DescProd As String, ByVal NumeroOrdine As Integer, ByVal NumeroRiga As Integer, _
                                                  ByVal DataOrdineClie As Integer, ByVal DataConsegnaRich As Integer, ByVal CodiceOrdine As String, ByVal Lotto As String, _
                                                  ByVal CodiceCommessa As String, ByVal CodCliente As String, ByVal RagioneSocialeClie As String, ByVal DataOrdineProd As Integer, ByVal LineaProd As String, _
                                                  ByVal SeqDiProduzione As Integer, ByVal DataProduzione As Integer, ByVal ConfermaDef As String, ByVal QtaOrdine As Decimal, ByVal QtaConsegnata As Decimal, _
                                                  ByVal Disponibilita As Integer, ByVal Scorta As Integer, ByVal DscImballo As String, _
                                                  ByVal NrImballi As Integer, ByVal CapacImb As Integer, ByVal Nota1 As String, ByVal Nota2 As String, ByVal Nota3 As String, ByVal Nota4 As String, _
                                                  ByVal Nota5 As String, ByVal ValidDB As String, ByVal ProdRaffinato As String, ByVal SchieraAllergeni As String, ByVal SchieraInco As String, _
                                                  ByVal SchieraImpCons As String, ByVal SchieraImpEsclusi As String, ByVal Rigavalida As String, ByVal FlagErrore As FunzioniOrdiniProduzione.FlagErrore, _
                                                  ByVal DescErrore As String, ByVal DataMod As Integer, ByVal OraMod As Integer, ByVal FlagModificato As String, _
                                                  ByVal PdTol1 As String, ByVal PdTol2 As String, ByVal QtaxLotto As Integer, ByVal PresenzaInterm As String, ByVal SeqGenerazione As Integer, ByVal Libreria As String) As Integer
        ' The connection is created before the Try so that Finally can close it on every path. The
        ' transaction starts as Nothing so that Catch can tell whether BeginTransaction was
        ' reached before it tries a rollback.
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            'apro la connessione DB principale
            '-------------
            If (Libreria Is Nothing OrElse Libreria.Trim = "") Then
                ' A Nothing or blank Libreria uses the main company connection, and any other
                ' value uses the second one. The inner overload repeats the same test to pick the
                ' SQL form, so the two checks must stay in agreement.
                DBdata.ConnectionString = Login.DBAziendaString
            Else
                DBdata.ConnectionString = Login.DBAzienda2String
            End If
            DBdata.Open()
            ' The transaction is begun right after Open. The inner overload enlists its command in
            ' it, so the insert becomes permanent only when Commit runs below.
            DBdataTran = DBdata.BeginTransaction
            ' The inner overload returns the ChiaveRiga it was given on success and -1 on failure.
            ' A key of zero or less is therefore treated as a failure by the check below, even
            ' when the row was written.
            Dim resTrans As Integer
            'apro transazione DB principale
            '-------------
            resTrans = InserisciOrdineProduzioneMELROTRO(DBdata, DBdataTran, ChiaveRiga, Reparto, Prodotto, DescProd, NumeroOrdine, NumeroRiga, DataOrdineClie, DataConsegnaRich, CodiceOrdine, _
                                                     Lotto, CodiceCommessa, CodCliente, RagioneSocialeClie, DataOrdineProd, LineaProd, _
                                                     SeqDiProduzione, DataProduzione, ConfermaDef, QtaOrdine, QtaConsegnata, Disponibilita, Scorta, _
                                                     DscImballo, NrImballi, CapacImb, Nota1, Nota2, Nota3, Nota4, Nota5, ValidDB, ProdRaffinato, SchieraAllergeni, _
                                                     SchieraInco, SchieraImpCons, SchieraImpEsclusi, Rigavalida, FlagErrore, DescErrore, DataMod, OraMod, FlagModificato, _
                                                     PdTol1, PdTol2, QtaxLotto, PresenzaInterm, SeqGenerazione, Libreria)

            ' For example, with ChiaveRiga = 0 the inner call returns 0. The exception sends
            ' control to Catch, the insert is rolled back, and the caller receives -1.
            If resTrans <= 0 Then
                Throw New Exception("er_InserisciOrdineProduzioneMELROTRO")
            End If
            ' Commit happens only after the inner call has reported a positive key. If Commit
            ' itself fails, the same Catch rolls back and returns -1.
            DBdataTran.Commit()
            DBdata.Close()
            Return resTrans
        Catch ex As Exception
            ' If Open or BeginTransaction threw, DBdataTran is still Nothing and there is nothing
            ' to roll back.
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        Finally
            ' On the success path the connection was already closed above. This check prevents a
            ' second Close and covers every exception path.
            If Not DBdata.State = ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Works on a connection that is already open and on the caller's transaction, and it never
    ''' commits, rolls back or closes them. It returns ChiaveRiga unchanged when the statement
    ''' succeeds. On any exception it logs the error and returns -1, leaving the rollback to the
    ''' caller.
    ''' </summary>
    Public Function InserisciOrdineProduzioneMELROTRO(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, _
                                                  ByVal ChiaveRiga As Integer, ByVal Reparto As String, ByVal Prodotto As String, ByVal DescProd As String, _
                                                  ByVal NumeroOrdine As Integer, ByVal NumeroRiga As Integer, ByVal DataOrdineClie As Integer, _
                                                  ByVal DataConsegnaRich As Integer, ByVal CodiceOrdine As String, ByVal Lotto As String, ByVal CodiceCommessa As String, _
                                                  ByVal CodCliente As String, ByVal RagioneSocialeClie As String, ByVal DataOrdineProd As Integer, ByVal LineaProd As String, _
                                                  ByVal SeqDiProduzione As Integer, ByVal DataProduzione As Integer, ByVal ConfermaDef As String, ByVal QtaOrdine As Decimal, ByVal QtaConsegnata As Decimal, _
                                                  ByVal Disponibilita As Integer, ByVal Scorta As Integer, ByVal DscImballo As String, _
                                                  ByVal NrImballi As Integer, ByVal CapacImb As Integer, ByVal Nota1 As String, ByVal Nota2 As String, ByVal Nota3 As String, ByVal Nota4 As String, _
                                                  ByVal Nota5 As String, ByVal ValidDB As String, ByVal ProdRaffinato As String, ByVal SchieraAllergeni As String, ByVal SchieraInco As String, _
                                                  ByVal SchieraImpCons As String, ByVal SchieraImpEsclusi As String, ByVal Rigavalida As String, ByVal FlagErrore As FunzioniOrdiniProduzione.FlagErrore, _
                                                  ByVal DescErrore As String, ByVal DataMod As Integer, ByVal OraMod As Integer, ByVal FlagModificato As String, _
                                                  ByVal PdTol1 As String, ByVal PdTol2 As String, ByVal QtaxLotto As Integer, ByVal PresenzaInterm As String, ByVal SeqGenerazione As Integer, ByVal Libreria As String) As Integer
        Try
            Dim MySql As String = ""
            Dim ComandoSQL As OdbcCommand = Nothing
            ' Every string value below goes through Utility.ValidateString with this mode. The
            ' mode differs between the two targets and is chosen by the same Libreria test used
            ' everywhere else.
            Dim ValidateType As TelnoVan.TelnoVan.MatchType = 4
            If (Not Libreria Is Nothing AndAlso Libreria.Trim <> "") Then ValidateType = 17

            MySql = "INSERT INTO "
            If (Not Libreria Is Nothing AndAlso Libreria.Trim <> "") Then
                ' Libreria is joined directly to the table name with no separator added. A value
                ' such as "LIB." gives "INSERT INTO LIB.pdpro00f(".
                MySql &= Libreria & "pdpro00f("
            Else
                MySql &= "pdpro00f ("
            End If

            If (Libreria Is Nothing OrElse Libreria.Trim = "") Then
                ' The eight control columns exist only in the blank-Libreria form. Their values
                ' are appended at the control-field step in the same order, so adding or removing
                ' one here needs the matching change there.
                MySql &= " INUSE, USERINUSE, PRGINUSE, PWDATA, PWUTENTE, PWPROGRAMMA, DITTA, STATO,"
            End If
            ' Together with the next line this lists 47 data columns. The VALUES part appends
            ' exactly 47 values in this order, from ChiaveRiga for PDPRG through SeqGenerazione
            ' for PDSQF, so the two lists must be changed together.
            MySql &= "PDPRG, PDFAM, PDPAR, PDDEP, PDNOC, PDROC, PDDOC, PDCOC, PDORP, PDLOT, PDCOM, PDCLI, PDRAS, PDDOP, PDLNP,"
            MySql &= "PDSEQ,PDDTP,PDDEF,PDORD,PDENT,PDDSP,PDSCO,PDIMD,PDIMN,PDIMC,PDNT1,PDNT2,PDNT3,PDNT4,PDNT5,PDVDB,PDRAFF,PDALG,PDINC,PDIMI,PDIME,PDVAL,PDERR,PDERD,PDDATM,PDTIMM,PDFLGM,PDTOL1,PDTOL2,PDQTL,PDINTM,PDSQF)"

            MySql &= " VALUES("

            'campi di controllo
            If (Libreria Is Nothing OrElse Libreria.Trim = "") Then
                ' INUSE gets 0, the in-use user and program get empty text, and PWDATA gets the
                ' server timestamp. The two ? markers stand for PWUTENTE and PWPROGRAMMA. The
                ' company comes from Login.Azienda, and STATO is empty.
                MySql &= "0,'','',CURRENT_TIMESTAMP,?,?,'" & Utility.ValidateString(Login.Azienda, ValidateType) & "','',"
            End If

            If (Not Libreria Is Nothing AndAlso Libreria.Trim <> "") Then
                ' For the library target, integers are sent as quoted text, so ChiaveRiga 125
                ' becomes '125'. For the other target it stays the bare number 125. Every numeric
                ' field below follows the same split.
                MySql &= "'" & ChiaveRiga & "',"
            Else
                MySql &= "" & ChiaveRiga & ","
            End If
            MySql &= "'" & Utility.ValidateString(Reparto, ValidateType) & "',"
            MySql &= "'" & Utility.ValidateString(Prodotto, ValidateType) & "',"
            MySql &= "'" & Utility.ValidateString(DescProd, ValidateType) & "',"
            If (Not Libreria Is Nothing AndAlso Libreria.Trim <> "") Then
                MySql &= "'" & NumeroOrdine & "',"
                MySql &= "'" & NumeroRiga & "',"
                MySql &= "'" & DataOrdineClie & "',"
                MySql &= "'" & DataConsegnaRich & "',"
            Else
                MySql &= "" & NumeroOrdine & ","
                MySql &= "" & NumeroRiga & ","
                MySql &= "" & DataOrdineClie & ","
                MySql &= "" & DataConsegnaRich & ","
            End If
            MySql &= "'" & Utility.ValidateString(CodiceOrdine, ValidateType) & "',"
            MySql &= "'" & Utility.ValidateString(Lotto, ValidateType) & "',"
            MySql &= "'" & Utility.ValidateString(CodiceCommessa, ValidateType) & "',"
            MySql &= "'" & Utility.ValidateString(CodCliente, ValidateType) & "',"
            MySql &= "'" & Utility.ValidateString(RagioneSocialeClie, ValidateType) & "',"
            If (Not Libreria Is Nothing AndAlso Libreria.Trim <> "") Then
                MySql &= "'" & DataOrdineProd & "',"
            Else
                MySql &= "" & DataOrdineProd & ","
            End If
            MySql &= "'" & Utility.ValidateString(LineaProd, ValidateType) & "',"
            If (Not Libreria Is Nothing AndAlso Libreria.Trim <> "") Then
                MySql &= "'" & SeqDiProduzione & "',"
                MySql &= "'" & DataProduzione & "',"
            Else
                MySql &= "" & SeqDiProduzione & ","
                MySql &= "" & DataProduzione & ","
            End If
            MySql &= "'" & Utility.ValidateString(ConfermaDef, ValidateType) & "',"

            If (Not Libreria Is Nothing AndAlso Libreria.Trim <> "") Then
                ' The library target rounds quantities to 2 decimals and the other target rounds
                ' to 6. Decimal.ToString follows the current culture, so a comma separator is
                ' swapped for a point, turning 12,35 into 12.35. Math.Round on Decimal rounds half
                ' to even, so 2.345 becomes 2.34.
                MySql &= "'" & Math.Round(QtaOrdine, 2).ToString.Replace(",", ".") & "',"
                MySql &= "'" & Math.Round(QtaConsegnata, 2).ToString.Replace(",", ".") & "',"
                ' Disponibilita and Scorta are integers. CDec and rounding to 2 decimals leave
                ' them unchanged, so 7 is written as '7' here and as 7 in the other branch.
                MySql &= "'" & Math.Round(CDec(Disponibilita), 2).ToString.Replace(",", ".") & "',"
                MySql &= "'" & Math.Round(CDec(Scorta), 2).ToString.Replace(",", ".") & "',"
            Else
                MySql &= "" & Math.Round(QtaOrdine, 6).ToString.Replace(",", ".") & ","
                MySql &= "" & Math.Round(QtaConsegnata, 6).ToString.Replace(",", ".") & ","
                MySql &= "" & Disponibilita & ","
                MySql &= "" & Scorta & ","
            End If

            MySql &= "'" & Utility.ValidateString(DscImballo, ValidateType) & "',"

            If (Not Libreria Is Nothing AndAlso Libreria.Trim <> "") Then
                ' NrImballi rounded to 0 decimals and CapacImb rounded to 2 decimals are still
                ' whole numbers, so only the quoting differs from the other branch.
                MySql &= "'" & Math.Round(CDec(NrImballi), 0).ToString.Replace(",", ".") & "',"
                MySql &= "'" & Math.Round(CDec(CapacImb), 2).ToString.Replace(",", ".") & "',"

            Else
                MySql &= "" & NrImballi & ","
                MySql &= "" & CapacImb & ","
            End If

            MySql &= "'" & Utility.ValidateString(Nota1, ValidateType) & "',"
            MySql &= "'" & Utility.ValidateString(Nota2, ValidateType) & "',"
            MySql &= "'" & Utility.ValidateString(Nota3, ValidateType) & "',"
            MySql &= "'" & Utility.ValidateString(Nota4, ValidateType) & "',"
            MySql &= "'" & Utility.ValidateString(Nota5, ValidateType) & "',"

            MySql &= "'" & Utility.ValidateString(ValidDB, ValidateType) & "',"
            MySql &= "'" & Utility.ValidateString(ProdRaffinato, ValidateType) & "',"
            MySql &= "'" & Utility.ValidateString(SchieraAllergeni, ValidateType) & "',"
            MySql &= "'" & Utility.ValidateString(SchieraInco, ValidateType) & "',"
            MySql &= "'" & Utility.ValidateString(SchieraImpCons, ValidateType) & "',"
            MySql &= "'" & Utility.ValidateString(SchieraImpEsclusi, ValidateType) & "',"
            MySql &= "'" & Utility.ValidateString(Rigavalida, ValidateType) & "',"
            If (Libreria Is Nothing OrElse Libreria.Trim = "") Then
                ' FlagErrore is written bare for the main table and quoted for the library table,
                ' in the same position as PDERR in the column list.
                MySql &= "" & FlagErrore & ","
            Else
                MySql &= "'" & FlagErrore & "',"
            End If

            MySql &= "'" & Utility.ValidateString(DescErrore, ValidateType) & "',"
            If (Not Libreria Is Nothing AndAlso Libreria.Trim <> "") Then
                MySql &= "'" & DataMod & "',"
                MySql &= "'" & OraMod & "',"
            Else
                MySql &= "" & DataMod & ","
                MySql &= "" & OraMod & ","
            End If

            MySql &= "'" & Utility.ValidateString(FlagModificato, ValidateType) & "',"
            MySql &= "'" & Utility.ValidateString(PdTol1, ValidateType) & "',"
            MySql &= "'" & Utility.ValidateString(PdTol2, ValidateType) & "',"
            If (Not Libreria Is Nothing AndAlso Libreria.Trim <> "") Then
                MySql &= "'" & Math.Round(CDec(QtaxLotto), 2).ToString.Replace(",", ".") & "',"
            Else
                MySql &= "" & QtaxLotto & ","
            End If

            MySql &= "'" & Utility.ValidateString(PresenzaInterm, ValidateType) & "',"
            If (Not Libreria Is Nothing AndAlso Libreria.Trim <> "") Then
                ' SeqGenerazione is the last value and closes the VALUES list, matching PDSQF as
                ' the last column.
                MySql &= "'" & SeqGenerazione & "')"
            Else
                MySql &= "" & SeqGenerazione & ")"
            End If


            ' The command is created with the caller's transaction. ADO.NET requires this when the
            ' connection has a pending transaction, otherwise ExecuteNonQuery raises an error.
            ComandoSQL = New OdbcCommand(MySql, DBdata, DBdataTran)
            If (Libreria Is Nothing OrElse Libreria.Trim = "") Then
                ' ODBC binds ? markers by position, in the order parameters are added, so PWUTENTE
                ' must be added before PWPROGRAMMA. Appending "" turns a Nothing value into empty
                ' text. These parameters are added only in the branch whose SQL contains the
                ' markers.
                ComandoSQL.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
                ComandoSQL.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            End If

            ' For the library target the affected row count is not checked. For the main table the
            ' statement must affect exactly one row, otherwise the exception below makes the
            ' method return -1.
            If (Not Libreria Is Nothing AndAlso Libreria.Trim <> "") Then
                ComandoSQL.ExecuteNonQuery()
            Else
                If (ComandoSQL.ExecuteNonQuery <> 1) Then Throw New Exception("er_InserisciOrdineProduzioneMELROTRO")
            End If

            ' The key returned is the one the caller supplied, not a value read back from the
            ' table.
            Return ChiaveRiga
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function
    ''' <summary>
    ''' Same wrapper pattern as the insert, but it returns a Boolean. A False from the inner update
    ''' becomes an exception, a rollback and a False result.
    ''' </summary>
    Public Function ModificaOrdineProduzioneMELROTRO(ByVal ChiaveOrd As Integer, ByVal Reparto As String, ByVal Prodotto As String, ByVal DescProd As String, _
                                                 ByVal NumeroOrdine As Integer, ByVal NumeroRiga As Integer, ByVal DataOrdineClie As Integer, ByVal DataConsegnaRich As Integer, _
                                                 ByVal CodiceOrdine As String, ByVal Lotto As String, ByVal CodiceCommessa As String, ByVal CodCliente As String, ByVal RagioneSocialeClie As String, _
                                                 ByVal DataOrdineProd As Integer, ByVal LineaProd As String, ByVal SeqDiProduzione As Integer, ByVal DataProduzione As Integer, ByVal ConfermaDef As String, _
                                                 ByVal QtaOrdine As Decimal, ByVal QtaConsegnata As Decimal, ByVal Disponibilita As Integer, ByVal Scorta As Integer, ByVal DscImballo As String, ByVal NrImballi As Integer, ByVal CapacImb As Integer, _
                                                 ByVal Nota1 As String, ByVal Nota2 As String, ByVal Nota3 As String, ByVal Nota4 As String, ByVal Nota5 As String, ByVal ValidDB As String, ByVal ProdRaffinato As String, _
                                                 ByVal SchieraAllergeni As String, ByVal SchieraInco As String, ByVal SchieraImpCons As String, ByVal SchieraImpEsclusi As String, ByVal Rigavalida As String, ByVal FlagErrore As FunzioniOrdiniProduzione.FlagErrore, ByVal DescErrore As String, _
                                                 ByVal DataMod As Integer, ByVal OraMod As Integer, ByVal FlagModificato As String, _
                                                 ByVal PdTol1 As String, ByVal PdTol2 As String, ByVal QtaxLotto As Integer, ByVal PresenzaInterm As String, ByVal SeqGenerazione As Integer, ByVal Libreria As String) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            'apro la connessione DB principale
            '-------------
            If (Libreria Is Nothing OrElse Libreria.Trim = "") Then
                ' The choice of connection must agree with the Libreria test inside the inner
                ' update, which decides the table prefix and the quoting.
                DBdata.ConnectionString = Login.DBAziendaString
            Else
                DBdata.ConnectionString = Login.DBAzienda2String
            End If
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction
            'apro transazione DB principale
            '-------------
            If Not ModificaOrdineProduzioneMELROTRO(DBdata, DBdataTran, ChiaveOrd, Reparto, Prodotto, DescProd, NumeroOrdine, NumeroRiga, DataOrdineClie, DataConsegnaRich, CodiceOrdine, Lotto,
                                                CodiceCommessa, CodCliente, RagioneSocialeClie, DataOrdineProd, LineaProd, SeqDiProduzione, DataProduzione, ConfermaDef, QtaOrdine, QtaConsegnata, Disponibilita, Scorta,
                                                DscImballo, NrImballi, CapacImb, Nota1, Nota2, Nota3, Nota4, Nota5, ValidDB, ProdRaffinato, SchieraAllergeni,
                                                SchieraInco, SchieraImpCons, SchieraImpEsclusi, Rigavalida, FlagErrore, DescErrore,
                                                DataMod, OraMod, FlagModificato, PdTol1, PdTol2, QtaxLotto, PresenzaInterm, SeqGenerazione, Libreria) Then
                ' The exception carries control to Catch, where the open transaction is rolled
                ' back before False is returned.
                Throw New Exception("er_ModificaOrdineProduzioneMELROTRO")
            End If
            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' This closes the connection on the exception paths. The success path has already
            ' closed it.
            If Not DBdata.State = ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Rewrites every data column of one row except PDPRG and PDSQF, which together select the row
    ''' in the WHERE clause. The control columns are left untouched in both targets. A Nothing
    ''' transaction is accepted, and the statement then runs outside any transaction.
    ''' </summary>
    Public Function ModificaOrdineProduzioneMELROTRO(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal ChiaveOrd As Integer, ByVal Reparto As String, ByVal Prodotto As String, ByVal DescProd As String, _
                                                 ByVal NumeroOrdine As Integer, ByVal NumeroRiga As Integer, ByVal DataOrdineClie As Integer, ByVal DataConsegnaRich As Integer, _
                                                 ByVal CodiceOrdine As String, ByVal Lotto As String, ByVal CodiceCommessa As String, ByVal CodCliente As String, ByVal RagioneSocialeClie As String, _
                                                 ByVal DataOrdineProd As Integer, ByVal LineaProd As String, ByVal SeqDiProduzione As Integer, ByVal DataProduzione As Integer, ByVal ConfermaDef As String, _
                                                 ByVal QtaOrdine As Decimal, ByVal QtaConsegnata As Decimal, ByVal Disponibilita As Integer, ByVal Scorta As Integer, ByVal DscImballo As String, ByVal NrImballi As Integer, ByVal CapacImb As Integer, _
                                                 ByVal Nota1 As String, ByVal Nota2 As String, ByVal Nota3 As String, ByVal Nota4 As String, ByVal Nota5 As String, ByVal ValidDB As String, ByVal ProdRaffinato As String, _
                                                 ByVal SchieraAllergeni As String, ByVal SchieraInco As String, ByVal SchieraImpCons As String, ByVal SchieraImpEsclusi As String, ByVal Rigavalida As String, ByVal FlagErrore As FunzioniOrdiniProduzione.FlagErrore, ByVal DescErrore As String, _
                                                 ByVal DataMod As Integer, ByVal OraMod As Integer, ByVal FlagModificato As String, ByVal PdTol1 As String, ByVal PdTol2 As String, ByVal QtaxLotto As Integer, ByVal PresenzaInterm As String, ByVal SeqGenerazione As Integer, ByVal Libreria As String) As Boolean
        Try
            Dim ComandoSQL As OdbcCommand = Nothing
            Dim MySql As String = ""
            Dim ValidateType As TelnoVan.TelnoVan.MatchType = 4
            If (Not Libreria Is Nothing AndAlso Libreria.Trim <> "") Then ValidateType = 17

            MySql = "UPDATE "
            If (Not Libreria Is Nothing AndAlso Libreria.Trim <> "") Then
                ' As in the insert, Libreria is placed directly before the table name, so it has
                ' to include its own separator.
                MySql &= Libreria & "pdpro00f SET"
            Else
                MySql &= "pdpro00f SET"
            End If
            MySql &= " PDFAM='" & Utility.ValidateString(Reparto, ValidateType) & "',"
            MySql &= " PDPAR='" & Utility.ValidateString(Prodotto, ValidateType) & "',"
            MySql &= " PDDEP='" & Utility.ValidateString(DescProd, ValidateType) & "',"
            If (Not Libreria Is Nothing AndAlso Libreria.Trim <> "") Then
                ' For the library target the integer columns are assigned quoted text, for example
                ' PDNOC='42'. For the main table they are bare numbers, for example PDNOC=42.
                MySql &= " PDNOC='" & NumeroOrdine & "',"
                MySql &= " PDROC='" & NumeroRiga & "',"
                MySql &= " PDDOC='" & DataOrdineClie & "',"
                MySql &= " PDCOC='" & DataConsegnaRich & "',"
            Else
                MySql &= " PDNOC=" & NumeroOrdine & ","
                MySql &= " PDROC=" & NumeroRiga & ","
                MySql &= " PDDOC=" & DataOrdineClie & ","
                MySql &= " PDCOC=" & DataConsegnaRich & ","
            End If
            MySql &= " PDORP='" & Utility.ValidateString(CodiceOrdine, ValidateType) & "',"
            MySql &= " PDLOT='" & Utility.ValidateString(Lotto, ValidateType) & "',"
            MySql &= " PDCOM='" & Utility.ValidateString(CodiceCommessa, ValidateType) & "',"
            MySql &= " PDCLI='" & Utility.ValidateString(CodCliente, ValidateType) & "',"
            MySql &= " PDRAS='" & Utility.ValidateString(RagioneSocialeClie, ValidateType) & "',"
            If (Not Libreria Is Nothing AndAlso Libreria.Trim <> "") Then
                MySql &= " PDDOP='" & DataOrdineProd & "',"
            Else
                MySql &= " PDDOP=" & DataOrdineProd & ","
            End If
            MySql &= " PDLNP='" & Utility.ValidateString(LineaProd, ValidateType) & "',"
            If (Not Libreria Is Nothing AndAlso Libreria.Trim <> "") Then
                MySql &= " PDSEQ='" & SeqDiProduzione & "',"
                MySql &= " PDDTP='" & DataProduzione & "',"
            Else
                MySql &= " PDSEQ=" & SeqDiProduzione & ","
                MySql &= " PDDTP=" & DataProduzione & ","
            End If
            MySql &= " PDDEF='" & Utility.ValidateString(ConfermaDef, ValidateType) & "',"

            If (Not Libreria Is Nothing AndAlso Libreria.Trim <> "") Then
                ' Quantities are rounded to 2 decimals for the library target and to 6 for the
                ' main table. Any comma produced by the culture is replaced with a point, for
                ' example 3,5 becomes 3.5.
                MySql &= " PDORD='" & Math.Round(QtaOrdine, 2).ToString.Replace(",", ".") & "',"
                MySql &= " PDENT='" & Math.Round(QtaConsegnata, 2).ToString.Replace(",", ".") & "',"
                ' Unlike the insert, Disponibilita and Scorta are quoted here without passing
                ' through CDec and Math.Round. For an integer the text is the same, for example
                ' '7'.
                MySql &= " PDDSP='" & Disponibilita & "',"
                MySql &= " PDSCO='" & Scorta & "',"
            Else
                MySql &= " PDORD=" & Math.Round(QtaOrdine, 6).ToString.Replace(",", ".") & ","
                MySql &= " PDENT=" & Math.Round(QtaConsegnata, 6).ToString.Replace(",", ".") & ","
                MySql &= " PDDSP=" & Disponibilita & ","
                MySql &= " PDSCO=" & Scorta & ","
            End If

            MySql &= " PDIMD='" & Utility.ValidateString(DscImballo, ValidateType) & "',"
            If (Not Libreria Is Nothing AndAlso Libreria.Trim <> "") Then
                MySql &= " PDIMN='" & NrImballi & "',"
                ' CapacImb is rounded to 2 decimals only in the library branch. NrImballi is
                ' quoted as a plain integer.
                MySql &= " PDIMC='" & Math.Round(CDec(CapacImb), 2).ToString.Replace(",", ".") & "',"
            Else
                MySql &= " PDIMN=" & NrImballi & ","
                MySql &= " PDIMC=" & CapacImb & ","
            End If
            MySql &= " PDNT1='" & Utility.ValidateString(Nota1, ValidateType) & "',"
            MySql &= " PDNT2='" & Utility.ValidateString(Nota2, ValidateType) & "',"
            MySql &= " PDNT3='" & Utility.ValidateString(Nota3, ValidateType) & "',"
            MySql &= " PDNT4='" & Utility.ValidateString(Nota4, ValidateType) & "',"
            MySql &= " PDNT5='" & Utility.ValidateString(Nota5, ValidateType) & "',"
            MySql &= " PDVDB='" & Utility.ValidateString(ValidDB, ValidateType) & "',"
            MySql &= " PDRAFF='" & Utility.ValidateString(ProdRaffinato, ValidateType) & "',"
            MySql &= " PDALG='" & Utility.ValidateString(SchieraAllergeni, ValidateType) & "',"
            MySql &= " PDINC='" & Utility.ValidateString(SchieraInco, ValidateType) & "',"
            MySql &= " PDIMI='" & Utility.ValidateString(SchieraImpCons, ValidateType) & "',"
            MySql &= " PDIME='" & Utility.ValidateString(SchieraImpEsclusi, ValidateType) & "',"
            MySql &= " PDVAL='" & Utility.ValidateString(Rigavalida, ValidateType) & "',"
            If (Not Libreria Is Nothing AndAlso Libreria.Trim <> "") Then
                MySql &= " PDERR='" & FlagErrore & "',"
            Else
                MySql &= " PDERR=" & FlagErrore & ","
            End If
            MySql &= " PDERD='" & Utility.ValidateString(DescErrore, ValidateType) & "',"
            If (Not Libreria Is Nothing AndAlso Libreria.Trim <> "") Then
                MySql &= " PDDATM='" & DataMod & "',"
                MySql &= " PDTIMM='" & OraMod & "',"
            Else
                MySql &= " PDDATM=" & DataMod & ","
                MySql &= " PDTIMM=" & OraMod & ","
            End If


            MySql &= " PDFLGM='" & Utility.ValidateString(FlagModificato, ValidateType) & "',"
            MySql &= " PDTOL1='" & Utility.ValidateString(PdTol1, ValidateType) & "',"
            MySql &= " PDTOL2='" & Utility.ValidateString(PdTol2, ValidateType) & "',"
            ' PDQTL is written unquoted in both targets, unlike the other numeric columns and
            ' unlike the insert.
            MySql &= " PDQTL=" & QtaxLotto & ","
            ' PDINTM is the last assignment and has no trailing comma, because the WHERE clause
            ' comes next. PDSQF is not assigned here.
            MySql &= " PDINTM='" & Utility.ValidateString(PresenzaInterm, ValidateType) & "'"
            ' Both key values are unquoted in both targets. ChiaveOrd 125 with SeqGenerazione 3
            ' gives " WHERE PDPRG=125 AND PDSQF=3". The generation sequence selects the row but is
            ' not changed; ModificaSeqGenerazioneOrdine does that.
            MySql &= " WHERE PDPRG=" & ChiaveOrd & " AND " & "PDSQF=" & SeqGenerazione

            ' The transaction is attached only when one was supplied, so this overload also works
            ' on a connection that has no open transaction.
            If (DBDataTran Is Nothing) Then
                ComandoSQL = New OdbcCommand(MySql, DBData)
            Else
                ComandoSQL = New OdbcCommand(MySql, DBData, DBDataTran)
            End If

            ' For the library target the call returns True even when no row matched. For the main
            ' table anything other than exactly one updated row throws and leads to False.
            If (Not Libreria Is Nothing AndAlso Libreria.Trim <> "") Then
                ComandoSQL.ExecuteNonQuery()
            Else
                If (ComandoSQL.ExecuteNonQuery <> 1) Then Throw New Exception("er_ModificaOrdineProduzioneMELROTRO")
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Unlike the insert and update wrappers, this one takes no Libreria and always opens the
    ''' second company connection.
    ''' </summary>
    Public Function ModificaSeqGenerazioneOrdine(ByVal ChiaveOrd As Integer, ByVal SeqGenerazione As Integer, ByVal SeqNewGen As Integer) As Boolean
        Dim DBAS400 As New OdbcConnection
        Dim DBAS400Tran As OdbcTransaction = Nothing
        Try
            '-------------
            DBAS400.ConnectionString = Login.DBAzienda2String
            DBAS400.Open()
            DBAS400Tran = DBAS400.BeginTransaction
            '-------------
            If Not ModificaSeqGenerazioneOrdine(DBAS400, DBAS400Tran, ChiaveOrd, SeqGenerazione, SeqNewGen) Then
                ' A False from the inner call is turned into an exception so that the transaction
                ' is rolled back and False is returned.
                Throw New Exception("er_ModificaSeqGenerazioneOrdine")
            End If

            DBAS400Tran.Commit()
            DBAS400.Close()
            Return True
        Catch ex As Exception
            If Not DBAS400Tran Is Nothing Then DBAS400Tran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' This closes the connection if an exception left it open. The success path has
            ' already closed it.
            If Not DBAS400.State = ConnectionState.Closed Then DBAS400.Close()
        End Try
    End Function
    ''' <summary>
    ''' Moves the row identified by ChiaveOrd and the current SeqGenerazione to the sequence SeqNew.
    ''' The table name carries a fixed library prefix, and all three values are quoted. Like the
    ''' other inner overloads, it accepts a Nothing transaction.
    ''' </summary>
    Public Function ModificaSeqGenerazioneOrdine(ByRef DBAS400 As OdbcConnection, ByRef DBAS400Tran As OdbcTransaction, ByVal ChiaveOrd As Integer, ByVal SeqGenerazione As Integer, ByVal SeqNew As Integer) As Boolean
        Try
            Dim ComandoSQL As OdbcCommand = Nothing
            Dim MySql As String = ""

            MySql = "UPDATE lannetia_fil.pdpro00f SET"
            MySql &= " PDSQF='" & SeqNew & "'"
            ' With ChiaveOrd 125, SeqGenerazione 3 and SeqNew 4, the statement ends in "SET
            ' PDSQF='4' WHERE PDPRG='125' AND PDSQF='3'".
            MySql &= " WHERE PDPRG='" & ChiaveOrd & "' AND PDSQF='" & SeqGenerazione & "'"

            If (DBAS400Tran Is Nothing) Then
                ComandoSQL = New OdbcCommand(MySql, DBAS400)
            Else
                ComandoSQL = New OdbcCommand(MySql, DBAS400, DBAS400Tran)
            End If
            ' The affected row count is ignored, so the method returns True even when no row had
            ' that key and sequence.
            ComandoSQL.ExecuteNonQuery()
            Return True
        Catch ex As Exception
            ' The error is only logged here. The rollback is left to the caller that owns the
            ' transaction.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region

End Class
