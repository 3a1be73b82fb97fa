' Maintains an entity's movement-block settings and propagates its payment terms to its open
' documents. It updates an_enti_blk, copies a payment method and banks onto open offers, orders
' and delivery notes, fills and clears the tm_enti_blkmov table, and sets STATO to 'A' on an
' entity's financial-parameter rows. Most operations come in two overloads: an outer one opens a
' connection on Login.DBAziendaString, begins a transaction, delegates to the inner one, then
' commits or rolls back. The inner overloads run on the caller's connection and transaction and
' never commit. They check the license first, build SQL by string concatenation, log any exception
' through Utility.LogRecord and return False instead of throwing.
Option Strict Off
Option Explicit On

Imports TelnoVan.TelnoVan

Partial Public Class FunzioniElementi


    ''' <summary>
    ''' Writes every block's TipoBlocco into its BLK column and its OrigineBlocco into the matching
    ''' OBLK column for the an_enti_blk row with this CODICE. It runs inside the caller's
    ''' transaction, so committing or rolling back is the caller's job.
    ''' </summary>
    Public Function ModificaParametroFinanziarioBloccoMov(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction,
                                   ByVal Codice As Integer, ByVal BlkOffVen As BloccoMovimento, ByVal BlkOrdVen As BloccoMovimento,
                                   ByVal BlkAllVen As BloccoMovimento, ByVal BlkDDTVen As BloccoMovimento, ByVal BlkFatVen As BloccoMovimento,
                                   ByVal BlkFatPro As BloccoMovimento, ByVal BlkNotCre As BloccoMovimento, ByVal BlkOrdTer As BloccoMovimento,
                                   ByVal BlkOrdAcq As BloccoMovimento, ByVal BlkDDTTra As BloccoMovimento, ByVal BlkCnsParRow As BloccoMovimento,
                                   ByVal BlkCnsParOrd As BloccoMovimento, ByVal BlkDDTinFat As BloccoMovimento, ByVal BlkOrdinDDT As BloccoMovimento,
                                   ByVal ValMinOrd As Decimal, ByVal ValMaxOrd As Decimal, ByVal NotaBlk As String, ByVal NotaImp As String,
                                   ByVal NotaBlkAuto As String, Optional ByVal AggiornaDateUsrLasMod As Boolean = True) As Boolean

        Try
            ' The license check comes before any database work, and its exception lands in the
            ' Catch, so the caller only sees False and a log entry.
            If Login.validLicense = False Then Throw New Exception("er_validLicence")

            Dim Sql As String

            Sql = "UPDATE an_enti_blk"
            ' PWDATA, PWUTENTE and PWPROGRAMMA are stamped on every update, whatever
            ' AggiornaDateUsrLasMod says.
            Sql = Sql & " SET PWDATA=CURRENT_TIMESTAMP,"
            Sql = Sql & " PWUTENTE='" & Login.Utente & "',"
            Sql = Sql & " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"

            Sql = Sql & " BLKOFFVEN=" & BlkOffVen.TipoBlocco & ","
            Sql = Sql & " BLKORDVEN=" & BlkOrdVen.TipoBlocco & ","
            Sql = Sql & " BLKALLVEN=" & BlkAllVen.TipoBlocco & ","
            Sql = Sql & " BLKDDTVEN=" & BlkDDTVen.TipoBlocco & ","
            Sql = Sql & " BLKFATVEN=" & BlkFatVen.TipoBlocco & ","
            Sql = Sql & " BLKFATPRO=" & BlkFatPro.TipoBlocco & ","
            Sql = Sql & " BLKNOTCRE=" & BlkNotCre.TipoBlocco & ","
            Sql = Sql & " BLKORDTER=" & BlkOrdTer.TipoBlocco & ","
            Sql = Sql & " BLKORDACQ=" & BlkOrdAcq.TipoBlocco & ","
            Sql = Sql & " BLKCNSPARROW=" & BlkCnsParRow.TipoBlocco & ","
            Sql = Sql & " BLKCNSPARORD=" & BlkCnsParOrd.TipoBlocco & ","
            Sql = Sql & " BLKDDTINFAT=" & BlkDDTinFat.TipoBlocco & ","
            Sql = Sql & " BLKORDINDDT=" & BlkOrdinDDT.TipoBlocco & ","
            ' Decimal.ToString follows the current culture, so a comma separator is turned into a
            ' dot for the SQL literal. For example, 12,3456789 is rounded to 12,345679 and written
            ' as 12.345679.
            Sql = Sql & " VALMINORD=" & Math.Round(ValMinOrd, 6).ToString.Replace(",", ".") & ","
            Sql = Sql & " VALMAXORD=" & Math.Round(ValMaxOrd, 6).ToString.Replace(",", ".") & ","
            ' Notes go through Utility.ValidateString with MatchType.Generic before being placed
            ' between quotes.
            Sql = Sql & " NOTABLK='" & Utility.ValidateString(NotaBlk, MatchType.Generic) & "',"
            Sql = Sql & " NOTAIMP='" & Utility.ValidateString(NotaImp, MatchType.Generic) & "',"
            Sql = Sql & " NOTABLKAUTO='" & Utility.ValidateString(NotaBlkAuto, MatchType.Generic) & "',"
            ' BLKDDTTRA sits after the notes rather than with the other block columns; order
            ' inside SET has no effect on the result.
            Sql = Sql & " BLKDDTTRA=" & BlkDDTTra.TipoBlocco & ","
            Sql = Sql & " OBLKOFFVEN=" & BlkOffVen.OrigineBlocco & ","
            Sql = Sql & " OBLKORDVEN=" & BlkOrdVen.OrigineBlocco & ","
            Sql = Sql & " OBLKALLVEN=" & BlkAllVen.OrigineBlocco & ","
            Sql = Sql & " OBLKDDTVEN=" & BlkDDTVen.OrigineBlocco & ","
            Sql = Sql & " OBLKFATVEN=" & BlkFatVen.OrigineBlocco & ","
            Sql = Sql & " OBLKFATPRO=" & BlkFatPro.OrigineBlocco & ","
            Sql = Sql & " OBLKNOTCRE=" & BlkNotCre.OrigineBlocco & ","
            Sql = Sql & " OBLKORDTER=" & BlkOrdTer.OrigineBlocco & ","
            Sql = Sql & " OBLKORDACQ=" & BlkOrdAcq.OrigineBlocco & ","
            Sql = Sql & " OBLKCNSPARROW=" & BlkCnsParRow.OrigineBlocco & ","
            Sql = Sql & " OBLKCNSPARORD=" & BlkCnsParOrd.OrigineBlocco & ","
            Sql = Sql & " OBLKDDTINFAT=" & BlkDDTinFat.OrigineBlocco & ","
            Sql = Sql & " OBLKORDINDDT=" & BlkOrdinDDT.OrigineBlocco & ","
            ' The last fixed SET item has no trailing comma because the optional part below starts
            ' with its own comma.
            Sql = Sql & " OBLKDDTTRA=" & BlkDDTTra.OrigineBlocco

            ' When AggiornaDateUsrLasMod is False, DATELASTMOD and USRLASTMOD keep their old
            ' values. A Nothing user is written as an empty string.
            If AggiornaDateUsrLasMod Then
                Sql = Sql & ",DATELASTMOD=CURRENT_TIMESTAMP,"
                Sql = Sql & " USRLASTMOD='" & Utility.ValidateString(If(Login.Utente Is Nothing, "", Login.Utente), MatchType.UserName) & "'"
            End If

            Sql = Sql & " WHERE CODICE=" & Codice

            Dim DBCommand As New Odbc.OdbcCommand(Sql, DBdata, DBdataTran)

            ' Zero affected rows counts as failure, so a CODICE without an an_enti_blk row returns
            ' False instead of passing silently.
            If DBCommand.ExecuteNonQuery <= 0 Then Throw New Exception("er_ModificaParametroFinanziarioBloccoMov")

            ModificaParametroFinanziarioBloccoMov = True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ModificaParametroFinanziarioBloccoMov = False
        End Try

    End Function

    ''' <summary>
    ''' Runs the payment alignment in its own transaction, so the several document updates are
    ''' applied together or not at all.
    ''' </summary>
    Public Function AllineaDatiPagamento(ByVal Codice As String, ByVal ModalitaPagamento As String, ByVal Banca As String, ByVal BancaAppPag As String) As Boolean

        Dim OdbcDBdata As New Odbc.OdbcConnection
        Dim DBTransaction As Odbc.OdbcTransaction = Nothing

        Try

            OdbcDBdata.ConnectionString = Login.DBAziendaString

            OdbcDBdata.Open()

            DBTransaction = OdbcDBdata.BeginTransaction

            If AllineaDatiPagamento(OdbcDBdata, DBTransaction, Codice, ModalitaPagamento, Banca, BancaAppPag) = False Then Throw New Exception("er_AllineamentoModalitapagamento")

            DBTransaction.Commit()

            OdbcDBdata.Close()

            AllineaDatiPagamento = True

        Catch ex As Exception
            ' DBTransaction is still Nothing if Open or BeginTransaction failed, so there is
            ' nothing to roll back in that case.
            If DBTransaction IsNot Nothing Then DBTransaction.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            AllineaDatiPagamento = False
        Finally
            ' Closes the connection on the exception paths too; on success it was already closed
            ' after Commit.
            If OdbcDBdata.State <> ConnectionState.Closed Then OdbcDBdata.Close()
        End Try

    End Function

    ''' <summary>
    ''' An empty argument means "leave unchanged"; if all three are empty, nothing is updated and
    ''' the result is True. SqlSet and SqlCondition grow as each value is handled, so statements run
    ''' earlier get fewer columns than later ones. For a FORNITORE, supplier DDTs get only the
    ''' payment method, while purchase and subcontractor orders also get the support bank. For a
    ''' CLIENTE, offers get the method and support bank, while sales orders and DDTs also get
    ''' BANCACLIENTE.
    ''' </summary>
    Public Function AllineaDatiPagamento(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Codice As String, ByVal ModalitaPagamento As String, ByVal Banca As String, ByVal BancaAppPag As String) As Boolean

        Try

            If Login.validLicense = False Then Throw New Exception("er_validLicence")

            Dim myCmd As Odbc.OdbcCommand
            Dim Sql As String = ""
            Dim SqlSet As String = ""
            ' Each query closes this parenthesis at its end. Terms are joined with OR, so a
            ' document is touched only when at least one target value differs, e.g. "(
            ' MODALITAPAGAMENTO <> 'RB' OR BANCAAPPOGGIO <>'B1')". By SQL rules, a NULL column
            ' does not satisfy its <> term.
            Dim SqlCondition As String = "("
            Dim Anagrafica As AnagraficaElementi

            ' Addresses and the other optional parts are not fetched; only Codice and Tipo are
            ' used here. An empty Codice in the result is treated as "not found" and aborts.
            Anagrafica = PrelevaAnagraficaElementi(Codice, ModalitaRecuperoindirizzi.NonRecuperare, False, False, False, False, False)

            If (Anagrafica.Codice & "").Trim = "" Then
                Throw New Exception("er_PrelevaAnagraficaElementi_" & Codice)
            End If

            ' Every statement below runs only inside this block, so by the time one runs,
            ' SqlCondition always holds at least one term.
            If ModalitaPagamento <> "" OrElse Banca <> "" OrElse BancaAppPag <> "" Then

                SqlSet = "SET PWDATA=CURRENT_TIMESTAMP,"
                SqlSet = SqlSet & " PWUTENTE='" & Login.Utente & "',"
                SqlSet = SqlSet & " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "'"

                If ModalitaPagamento <> "" Then

                    ' Single quotes are doubled so the value stays a single SQL literal.
                    SqlSet = SqlSet & ", MODALITAPAGAMENTO = '" & Replace(ModalitaPagamento, "'", "''") & "'"
                    SqlCondition = SqlCondition & " MODALITAPAGAMENTO <> '" & Replace(ModalitaPagamento, "'", "''") & "'"

                    ' Supplier DDTs are updated here, before the bank terms are appended, so they
                    ' receive only MODALITAPAGAMENTO. Only rows of the current or blank company
                    ' are included, with blank STATO, AVANZAMENTOFATTURAZIONE 'N' and
                    ' AVANZPRELIEVO 0.
                    If Anagrafica.Tipo = "FORNITORE" Then

                        'DDt ricevuto
                        Sql = "UPDATE dt_ddtfor_head " & SqlSet & " WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND "
                        Sql = Sql & "(STATO IS NULL OR STATO='') AND CODICEFORNITORE = '" & Replace(Codice, "'", "''") & "'"
                        Sql = Sql & " AND AVANZAMENTOFATTURAZIONE = 'N' AND AVANZPRELIEVO = 0 AND " & SqlCondition & ")"

                        myCmd = New Odbc.OdbcCommand(Sql, DBdata, DBdataTran)

                        ' Only a negative count is a failure; zero rows is normal when the entity
                        ' has no open documents.
                        If myCmd.ExecuteNonQuery < 0 Then Throw New Exception("er_AllineamentoModalitapagamento_ddtfor")

                    End If

                End If

                If BancaAppPag <> "" Then

                    SqlSet = SqlSet & ", BANCAAPPOGGIO = '" & Replace(BancaAppPag, "'", "''") & "'"

                    ' OR is inserted only when the condition already has a term, e.g. when a
                    ' payment method was also given.
                    If SqlCondition <> "(" Then SqlCondition = SqlCondition & " OR"
                    SqlCondition = SqlCondition & " BANCAAPPOGGIO <>'" & Replace(BancaAppPag, "'", "''") & "'"

                End If

                ' Offers and purchase or subcontractor orders are updated only when the method or
                ' the support bank changed; a Banca-only call skips them.
                If BancaAppPag <> "" OrElse ModalitaPagamento <> "" Then

                    ' Customer offers are limited to ESITO values I, E, N or P, with blank STATO
                    ' and the current or blank company.
                    If Anagrafica.Tipo = "CLIENTE" Then

                        'OFerta ricevuto
                        Sql = "UPDATE dt_offven_head "
                        Sql = Sql & SqlSet
                        Sql = Sql & " WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND (STATO IS NULL OR STATO='')"
                        Sql = Sql & " AND (ESITO = 'I' OR ESITO = 'E' OR ESITO = 'N' OR ESITO = 'P') AND INTESTATARIO = '" & Replace(Codice, "'", "''") & "' AND "
                        Sql = Sql & SqlCondition & ")"

                        myCmd = New Odbc.OdbcCommand(Sql, DBdata, DBdataTran)

                        If myCmd.ExecuteNonQuery < 0 Then Throw New Exception("er_AllineamentoModalitapagamento_offVen")

                    ElseIf Anagrafica.Tipo = "FORNITORE" Then

                        'Ordine acquisto
                        Sql = "UPDATE dt_ordacq_head " & SqlSet.Replace("BANCAAPPOGGIO", "BANCA") & " WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND "
                        Sql = Sql & "(STATO IS NULL OR STATO='') AND CODICEFORNITORE = '" & Replace(Codice, "'", "''") & "'"
                        Sql = Sql & " AND AVANZAMENTOFATTURAZIONE = 'N' AND TOTALEACCONTO = 0 AND " & SqlCondition.Replace("BANCAAPPOGGIO", "BANCA") & ")"

                        myCmd = New Odbc.OdbcCommand(Sql, DBdata, DBdataTran)

                        If myCmd.ExecuteNonQuery < 0 Then Throw New Exception("er_AllineamentoModalitapagamento_ordacq")

                        'Ordine terzista
                        Sql = "UPDATE dt_ordter_head " & SqlSet.Replace("BANCAAPPOGGIO", "BANCA") & " WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND "
                        Sql = Sql & "(STATO IS NULL OR STATO='') AND CODICEFORNITORE = '" & Replace(Codice, "'", "''") & "'"
                        Sql = Sql & " AND AVANZAMENTOFATTURAZIONE = 'N' AND TOTALEACCONTO = 0 AND " & SqlCondition.Replace("BANCAAPPOGGIO", "BANCA") & ")"

                        myCmd = New Odbc.OdbcCommand(Sql, DBdata, DBdataTran)

                        If myCmd.ExecuteNonQuery < 0 Then Throw New Exception("er_AllineamentoModalitapagamento_ordter")

                    End If

                End If

                ' Banca is appended last, so only the customer sales-order and DDT statements
                ' below receive BANCACLIENTE. For a FORNITORE the term is built but no statement
                ' uses it.
                If Banca <> "" Then

                    SqlSet = SqlSet & ", BANCACLIENTE = '" & Replace(Banca, "'", "''") & "'"

                    If SqlCondition <> "(" Then SqlCondition = SqlCondition & " OR"
                    SqlCondition = SqlCondition & " BANCACLIENTE <>'" & Replace(Banca, "'", "''") & "'"

                End If

                ' Sales orders and DDTs are updated for a CLIENTE even when only Banca was given,
                ' since SqlCondition then holds just the BANCACLIENTE term.
                If Anagrafica.Tipo = "CLIENTE" Then

                    'Ordine vendita
                    Sql = "UPDATE dt_ordven_head "
                    Sql = Sql & SqlSet
                    Sql = Sql & " WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND (STATO IS NULL OR STATO='')"
                    ' A sales order is skipped when any progress field is 'C', or when it is
                    ' partly prepared and any of its vl_allven_rows has
                    ' AVANZAMENTOBOLLETTAZIONE = 'N'.
                    Sql = Sql & " AND (AVANZAMENTOALLESTIMENTO <> 'C' AND AVANZAMENTOBOLLETTAZIONE <> 'C' AND AVANZAMENTOFATTURAZIONE <> 'C') AND INTESTATARIO = '" & Replace(Codice, "'", "''") & "'"
                    Sql = Sql & " AND (AVANZAMENTOALLESTIMENTO = 'N' OR (SELECT COUNT(*) FROM vl_allven_rows WHERE CHIAVEORDINE = dt_ordven_head.CHIAVE AND AVANZAMENTOBOLLETTAZIONE = 'N') = 0)"
                    Sql = Sql & " AND " & SqlCondition & ")"

                    myCmd = New Odbc.OdbcCommand(Sql, DBdata, DBdataTran)

                    If myCmd.ExecuteNonQuery < 0 Then Throw New Exception("er_AllineamentoModalitapagamento_ordVen")

                    'Ddt cliente
                    Sql = "UPDATE dt_ddtven_head "
                    Sql = Sql & SqlSet
                    Sql = Sql & " WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND (STATO IS NULL OR STATO='')"
                    Sql = Sql & " AND AVANZAMENTOFATTURAZIONE = 'N' AND INTESTATARIO = '" & Replace(Codice, "'", "''") & "' AND "
                    Sql = Sql & SqlCondition & ")"

                    myCmd = New Odbc.OdbcCommand(Sql, DBdata, DBdataTran)

                    If myCmd.ExecuteNonQuery < 0 Then Throw New Exception("er_AllineamentoModalitapagamento_ddtVen")

                End If

            End If

            ' True is also reached when no statement ran, e.g. an entity that is neither CLIENTE
            ' nor FORNITORE.
            AllineaDatiPagamento = True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            AllineaDatiPagamento = False
        End Try
    End Function

    ''' <summary>
    ''' Inserts one tm_enti_blkmov row in its own transaction; failure of the inner insert is
    ''' rethrown with the element code in the message.
    ''' </summary>
    Public Function InserisciTMBloccoMovElemento(ByVal CodiceEle As String,
                                     ByVal BlkOffVen As TipoBloccoMov, ByVal BlkOrdVen As TipoBloccoMov,
                                     ByVal BlkAllVen As TipoBloccoMov, ByVal BlkDDTVen As TipoBloccoMov,
                                     ByVal BlkFatVen As TipoBloccoMov, ByVal BlkFatPro As TipoBloccoMov,
                                     ByVal BlkNotCre As TipoBloccoMov, ByVal BlkOrdTer As TipoBloccoMov,
                                     ByVal BlkOrdAcq As TipoBloccoMov, ByVal BlkDDTTra As TipoBloccoMov,
                                     ByVal BlkCnsParRow As TipoBloccoMov, ByVal BlkCnsParOrd As TipoBloccoMov,
                                     ByVal BlkDDTinFat As TipoBloccoMov, ByVal BlkOrdinDDT As TipoBloccoMov,
                                     ByVal ValMinOrd As Decimal, ByVal ValMaxOrd As Decimal, ByVal NotaBlk As String,
                                     ByVal NotaImp As String, ByVal NotaBlkAuto As String, ByVal NRRiga As Integer,
                                     ByVal Esito As String) As Boolean

        Dim MyOdbcConnectionUp As New Odbc.OdbcConnection
        Dim DBTransaction As Odbc.OdbcTransaction = Nothing

        Try

            MyOdbcConnectionUp.ConnectionString = Login.DBAziendaString
            MyOdbcConnectionUp.Open()

            DBTransaction = MyOdbcConnectionUp.BeginTransaction

            If InserisciTMBloccoMovElemento(MyOdbcConnectionUp, DBTransaction, CodiceEle,
                                            BlkOffVen, BlkOrdVen,
                                            BlkAllVen, BlkDDTVen,
                                            BlkFatVen, BlkFatPro,
                                            BlkNotCre, BlkOrdTer,
                                            BlkOrdAcq, BlkDDTTra,
                                            BlkCnsParRow, BlkCnsParOrd,
                                            BlkDDTinFat, BlkOrdinDDT,
                                            ValMinOrd, ValMaxOrd,
                                            NotaBlk, NotaImp,
                                            NotaBlkAuto, NRRiga, Esito) =
                                                                                    False Then Throw New Exception("er_InserisciTMBloccoMovElemento_" & CodiceEle)

            DBTransaction.Commit()

            MyOdbcConnectionUp.Close()

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Here the rollback follows the log call; it is skipped when the transaction was never
            ' started.
            If DBTransaction IsNot Nothing Then DBTransaction.Rollback()

            Return False

        Finally
            If MyOdbcConnectionUp.State <> ConnectionState.Closed Then MyOdbcConnectionUp.Close()
        End Try

    End Function

    ''' <summary>
    ''' Unlike the other inner overloads, this one accepts a Nothing transaction and then builds
    ''' commands on the connection alone. The new CODICE is the table's maximum plus one, or 1 when
    ''' the table is empty because COALESCE replaces the NULL; for example, a maximum of 41 gives
    ''' 42.
    ''' </summary>
    Public Function InserisciTMBloccoMovElemento(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal codicele As String, ByVal BlkOffVen As TipoBloccoMov, ByVal BlkOrdVen As TipoBloccoMov, ByVal BlkAllVen As TipoBloccoMov, ByVal BlkDDTVen As TipoBloccoMov, ByVal BlkFatVen As TipoBloccoMov, ByVal BlkFatPro As TipoBloccoMov, ByVal BlkNotCre As TipoBloccoMov, ByVal BlkOrdTer As TipoBloccoMov, ByVal BlkOrdAcq As TipoBloccoMov, ByVal BlkDDTTra As TipoBloccoMov, ByVal BlkCnsParRow As TipoBloccoMov, ByVal BlkCnsParOrd As TipoBloccoMov, ByVal BlkDDTinFat As TipoBloccoMov, ByVal BlkOrdinDDT As TipoBloccoMov, ByVal ValMinOrd As Decimal, ByVal ValMaxOrd As Decimal, ByVal NotaBlk As String, ByVal NotaImp As String, ByVal NotaBlkAuto As String, ByVal NRRiga As Integer, ByVal Esito As String) As Boolean

        Try

            If Login.validLicense = False Then Throw New Exception("er_validLicence")

            Dim MyCmd As Odbc.OdbcCommand
            Dim NewCod As Integer = 0

            Dim Sql As String = "SELECT COALESCE(MAX(CODICE)+1,1) FROM tm_enti_blkmov  "

            If DBdataTran Is Nothing Then
                MyCmd = New Odbc.OdbcCommand(Sql, DBdata)
            Else
                MyCmd = New Odbc.OdbcCommand(Sql, DBdata, DBdataTran)
            End If

            ' Concatenating with "" turns a Nothing or DBNull result into an empty string, in
            ' which case NewCod stays 0.
            Dim Risult As String = MyCmd.ExecuteScalar & ""
            If Risult <> "" Then NewCod = Integer.Parse(Risult)

            Sql = "INSERT INTO tm_enti_blkmov (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CODICE,ELEMENTO,BLKOFFVEN,BLKORDVEN,BLKALLVEN,BLKDDTVEN,BLKFATVEN,BLKFATPRO,"
            Sql = Sql & "BLKNOTCRE,BLKORDTER,BLKORDACQ,BLKDDTTRA,BLKCNSPARROW,BLKCNSPARORD,BLKDDTINFAT,BLKORDINDDT,VALMINORD,VALMAXORD,NOTABLK,NOTAIMP,NOTABLKAUTO,RIGAFILE,ESITO)"
            ' The row starts with INUSE 0, empty USERINUSE and PRGINUSE, the current company and
            ' an empty STATO.
            Sql = Sql & " VALUES(0,'','',CURRENT_TIMESTAMP,'" & Login.Utente & "','" & Login.ApplicazioneDelTab & "','" & Login.Azienda & "','',"
            Sql = Sql & NewCod & ","
            ' The element code is trimmed and validated with MatchType.UserName; Nothing becomes
            ' an empty string first.
            Sql = Sql & "'" & Utility.ValidateString((codicele & "").Trim, MatchType.UserName) & "',"
            ' The fourteen block values follow the column order of the INSERT list, so adding or
            ' moving a column means moving its value too.
            Sql = Sql & BlkOffVen & ","
            Sql = Sql & BlkOrdVen & ","
            Sql = Sql & BlkAllVen & ","
            Sql = Sql & BlkDDTVen & ","
            Sql = Sql & BlkFatVen & ","
            Sql = Sql & BlkFatPro & ","
            Sql = Sql & BlkNotCre & ","
            Sql = Sql & BlkOrdTer & ","
            Sql = Sql & BlkOrdAcq & ","
            Sql = Sql & BlkDDTTra & ","
            Sql = Sql & BlkCnsParRow & ","
            Sql = Sql & BlkCnsParOrd & ","
            Sql = Sql & BlkDDTinFat & ","
            Sql = Sql & BlkOrdinDDT & ","
            ' Same rounding and comma-to-dot conversion as the UPDATE above, e.g. 5,1234567
            ' becomes 5.123457.
            Sql = Sql & Math.Round(ValMinOrd, 6).ToString.Replace(",", ".") & ","
            Sql = Sql & Math.Round(ValMaxOrd, 6).ToString.Replace(",", ".") & ","
            Sql = Sql & "'" & Utility.ValidateString(NotaBlk, MatchType.Generic) & "',"
            Sql = Sql & "'" & Utility.ValidateString(NotaImp, MatchType.Generic) & "',"
            Sql = Sql & "'" & Utility.ValidateString(NotaBlkAuto, MatchType.Generic) & "',"
            ' NRRiga is stored in RIGAFILE and Esito in ESITO.
            Sql = Sql & NRRiga & ","
            Sql = Sql & "'" & Utility.ValidateString(Esito, MatchType.UserName) & "')"

            If DBdataTran Is Nothing Then
                MyCmd = New Odbc.OdbcCommand(Sql, DBdata)
            Else
                MyCmd = New Odbc.OdbcCommand(Sql, DBdata, DBdataTran)
            End If

            ' Exactly one inserted row is required; any other count raises a message-less
            ' exception that is logged and reported as False.
            If MyCmd.ExecuteNonQuery <> 1 Then
                Throw New Exception()
            End If

            InserisciTMBloccoMovElemento = True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            InserisciTMBloccoMovElemento = False
        End Try

    End Function

    ''' <summary>
    ''' Clears tm_enti_blkmov in its own transaction.
    ''' </summary>
    Public Function EliminaRigheTempBlkEle() As Boolean

        Dim MyOdbcConnection As New Odbc.OdbcConnection
        Dim DBTransaction As Odbc.OdbcTransaction = Nothing

        Try

            MyOdbcConnection.ConnectionString = Login.DBAziendaString

            MyOdbcConnection.Open()

            DBTransaction = MyOdbcConnection.BeginTransaction

            If EliminaRigheTempBlkEle(MyOdbcConnection, DBTransaction) = False Then Throw New Exception("er_EliminaRigheTempBlkEle")

            DBTransaction.Commit()

            MyOdbcConnection.Close()

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBTransaction IsNot Nothing Then DBTransaction.Rollback()

            Return False

        Finally
            If MyOdbcConnection.State <> ConnectionState.Closed Then MyOdbcConnection.Close()
        End Try

    End Function
    Public Function EliminaRigheTempBlkEle(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction) As Boolean

        Try

            If Login.validLicense = False Then Throw New Exception("er_validLicense")

            ' Utility.DeleteRecord gets no condition collection; only a negative result counts as
            ' failure, so a zero count, e.g. from an already empty table, is accepted.
            If Utility.DeleteRecord(DBData, DBDataTran, "tm_enti_blkmov", Nothing, True) < 0 Then Throw New Exception("er_EliminaRigheTempBlkEle")

            EliminaRigheTempBlkEle = True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            EliminaRigheTempBlkEle = False
        End Try

    End Function

    ''' <summary>
    ''' No return type is declared, so with Option Strict Off the function returns Object holding a
    ''' Boolean. Callers compare it as a Boolean.
    ''' </summary>
    Public Function AnnullaParametroFinanziario(ByVal Codice As String)

        Dim MyOdbcConnection As New Odbc.OdbcConnection
        Dim DBTransaction As Odbc.OdbcTransaction = Nothing

        Try

            MyOdbcConnection.ConnectionString = Login.DBAziendaString

            MyOdbcConnection.Open()

            DBTransaction = MyOdbcConnection.BeginTransaction

            ' Not works on the Object result through late binding, which Option Strict Off allows.
            If Not AnnullaParametroFinanziario(MyOdbcConnection, DBTransaction, Codice) Then Throw New Exception("er_AnnullaParametroFinanziario")

            DBTransaction.Commit()

            MyOdbcConnection.Close()

            Return True

        Catch ex As Exception
            If DBTransaction IsNot Nothing Then DBTransaction.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If MyOdbcConnection.State <> ConnectionState.Closed Then MyOdbcConnection.Close()
        End Try

    End Function
    ''' <summary>
    ''' Sets STATO to 'A' first in an_enti_pfin, then in an_enti_blk, for this CODICE and the
    ''' current company. Each Utility.SetFlag call must report exactly one row. If the second call
    ''' fails after the first succeeded, only the caller's rollback undoes the first, as the outer
    ''' overload does.
    ''' </summary>
    Public Function AnnullaParametroFinanziario(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Codice As String)
        Try
            If Login.validLicense = False Then Throw New Exception("er_validLicence")

            Dim myCollectio As New Specialized.StringCollection

            ' The code is quote-escaped; the company comes straight from Login.Azienda.
            myCollectio.Add("CODICE='" & Replace(Codice, "'", "''") & "'")
            myCollectio.Add("DITTA='" & Login.Azienda & "'")

            If Utility.SetFlag(DBdata, DBdataTran, "an_enti_pfin", "A", "STATO", myCollectio) <> 1 Then Throw New Exception("er_AnnullaParametroFinanziario")

            ' A fresh collection with the same two conditions is built for the second table
            ' instead of reusing the first.
            myCollectio = New Specialized.StringCollection

            myCollectio.Add("CODICE='" & Replace(Codice, "'", "''") & "'")
            myCollectio.Add("DITTA='" & Login.Azienda & "'")

            If Utility.SetFlag(DBdata, DBdataTran, "an_enti_blk", "A", "STATO", myCollectio) <> 1 Then Throw New Exception("er_AnnullaParametroFinanziarioDatiBlocchi")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
End Class
