' Writes and edits rows of the dt_mrp_fabapp table, moves their new dates onto the order they
' point to, and creates production orders that cover supply requests. Each public operation comes
' in two overloads. The outer one opens its own ODBC connection, starts a transaction and calls
' the overload that takes an open connection and transaction. It then commits on success or rolls
' back on any exception. The inner overloads never commit or roll back, so a caller can chain
' several of them in one transaction it owns, and errors are logged with Utility.LogRecord and
' reported by return value, not rethrown.
Partial Public Class FunzioniOrdiniProduzione

#Region "Righe mrp OrdiniProduzione"

#End Region


#Region "MRPFabbisogniApprovvigionamenti"


    ''' <summary>
    ''' Runs the row insert in its own transaction and returns the new CHIAVE. On any failure the
    ''' catch returns False, which as an Integer result is 0, so callers should treat a result of
    ''' zero or less as failure.
    ''' </summary>
    Public Function InserisciRigaMRPFabbisogniApprovvigionamenti(ByVal CodiceProdotto As String, ByVal TipoRiga As MRPTipoRiga, ByVal CodiceProdottoOrigine As String, ByVal Magazzino As String, ByVal UM As String,
                                                                             ByVal Quantita As Decimal, ByVal QuantitaFabbisogno As Decimal, ByVal Data As Integer, ByVal Anno As Integer, ByVal Settimana As Integer,
                                                                             ByVal LineaProduzione As String, ByVal LineaProduzioneOrigine As String, ByVal ChiaveOrdine As Integer, ByVal ChiaveRigaOrdine As Integer,
                                                                             ByVal IntestatarioOrdine As String, ByVal NumeroOrdine As String, ByVal DataOrdine As Integer, ByVal DataInizioProduzione As Integer, ByVal DataFineProduzione As Integer,
                                                                             ByVal ChiaveFabbOrigine As Integer, ByVal CodiceCommessa As String) As Integer
        ' Created before the Try so the Finally block can test its State even when setting the
        ' connection string or opening fails.
        Dim DBdata As New Odbc.OdbcConnection
        ' Stays Nothing until BeginTransaction succeeds, and the catch tests for Nothing, so a
        ' failure while opening the connection never calls Rollback on a missing transaction.
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing

        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            DBdataTran = DBdata.BeginTransaction()

            Dim Chiave As Integer = InserisciRigaMRPFabbisogniApprovvigionamenti(DBdata, DBdataTran, CodiceProdotto, TipoRiga, CodiceProdottoOrigine, Magazzino, UM,
                                                                                   Quantita, QuantitaFabbisogno, Data, Anno, Settimana, LineaProduzione,
                                                                                   LineaProduzioneOrigine, ChiaveOrdine, ChiaveRigaOrdine, IntestatarioOrdine, NumeroOrdine, DataOrdine,
                                                                                   DataInizioProduzione, DataFineProduzione, ChiaveFabbOrigine, CodiceCommessa)

            ' The inner overload logs its own error and returns 0. Throwing here sends control to
            ' the catch, which rolls back anything the inner call may already have written.
            If Chiave <= 0 Then Throw New Exception("er_InserisciRigaMRPFabbisogniApprovvigionamenti")

            DBdataTran.Commit()
            ' Closing here after the commit is harmless twice over, because the Finally block only
            ' closes a connection whose State is not Closed.
            DBdata.Close()

            Return Chiave

        Catch ex As Exception
            If Not (DBdataTran Is Nothing) Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Works inside the caller's connection and transaction. It takes the next key as
    ''' MAX(CHIAVE)+1, builds one INSERT with literal values and three positional parameters, and
    ''' returns the new key. On error it logs and returns 0 without rolling back, leaving that to
    ''' whoever owns the transaction.
    ''' </summary>
    Public Function InserisciRigaMRPFabbisogniApprovvigionamenti(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal CodiceProdotto As String, ByVal TipoRiga As MRPTipoRiga, ByVal CodiceProdottoOrigine As String, ByVal Magazzino As String, ByVal UM As String,
                                                                             ByVal Quantita As Decimal, ByVal QuantitaFabbisogno As Decimal, ByVal Data As Integer, ByVal Anno As Integer, ByVal Settimana As Integer,
                                                                             ByVal LineaProduzione As String, ByVal LineaProduzioneOrigine As String, ByVal ChiaveOrdine As Integer, ByVal ChiaveRigaOrdine As Integer,
                                                                             ByVal IntestatarioOrdine As String, ByVal NumeroOrdine As String, ByVal DataOrdine As Integer, ByVal DataInizioProduzione As Integer, ByVal DataFineProduzione As Integer,
                                                                             ByVal ChiaveFabbOrigine As Integer, ByVal CodiceCommessa As String) As Integer
        Try

            Dim sSQL As String = ""
            Dim Chiave As Integer = 1
            Dim Progressivo As String = ""

            sSQL = "SELECT MAX(CHIAVE) FROM dt_mrp_fabapp"
            Dim cmdChiave As New Odbc.OdbcCommand(sSQL, DBdata, DBdataTran)
            ' On an empty table ExecuteScalar returns DBNull, and concatenating "" turns it into
            ' an empty string, so the key stays at its initial 1. With MAX(CHIAVE) = 41 the text
            ' is "41" and Chiave becomes 42.
            Progressivo = CStr(cmdChiave.ExecuteScalar & "")

            If (Progressivo & "").Trim <> "" Then
                Chiave = Integer.Parse(Progressivo) + 1
            End If

            ' Only the three supply types (purchase, subcontracting and production) start with a
            ' suggested quantity equal to Quantita. Every other row type, including requirement
            ' rows, stores 0 in QUANTITASUGGERITA.
            Dim QuantitaSuggerita As Decimal = 0
            Select Case TipoRiga
                Case MRPTipoRiga.ApprovvigionamentoAcquisto, MRPTipoRiga.ApprovvigionamentoContoLavoro, MRPTipoRiga.ApprovvigionamentoProduzione
                    QuantitaSuggerita = Quantita
                Case Else
            End Select

            ' The bookkeeping columns are filled in the VALUES list as INUSE 0, empty USERINUSE
            ' and PRGINUSE, the server's CURRENT_TIMESTAMP for PWDATA, and an empty STATO.
            sSQL = "INSERT INTO dt_mrp_fabapp (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,"
            sSQL = sSQL & "CODICEPRODOTTO,TIPORIGA,CODICEPRODOTTOORIGINE,MAGAZZINO,UM,QUANTITA,QUANTITAFABBISOGNO,DATA,ANNO,SETTIMANA,LINEAPRODUZIONE,LINEAPRODUZIONEORIGINE,"
            sSQL = sSQL & "CHIAVEORDINE,CHIAVERIGAORDINE,INTESTATARIOORDINE,NUMEROORDINE,DATAORDINE,DATAINIZIOPRODUZIONE,DATAFINEPRODUZIONE,DATAINIZIOSUGGERITA,DATAFINESUGGERITA,QUANTITASUGGERITA,ORDINAMENTO,ANALIZZATO,CHIAVEFABBORIGINE,CODICECOMMESSA)"
            ' The three ? placeholders stand for PWUTENTE, PWPROGRAMMA and DITTA in that order.
            ' ODBC binds parameters by position, not by name, so the AddWithValue calls below must
            ' keep exactly this order.
            sSQL = sSQL & " VALUES(0,'','',CURRENT_TIMESTAMP,?,?,?,'',"
            sSQL = sSQL & Chiave & ","
            ' Each text value is joined with "" so Nothing becomes an empty string, then passed
            ' through Utility.ValidateString with MatchString before being wrapped in single
            ' quotes.
            sSQL = sSQL & "'" & Utility.ValidateString(CodiceProdotto & "", TelnoVan.TelnoVan.MatchType.MatchString) & "',"
            ' The row type is stored as the text returned by MRPTipoRiga_EnumToString, not as the
            ' enum's numeric value.
            sSQL = sSQL & "'" & MRPTipoRiga_EnumToString(TipoRiga) & "',"
            sSQL = sSQL & "'" & Utility.ValidateString(CodiceProdottoOrigine & "", TelnoVan.TelnoVan.MatchType.MatchString) & "',"
            sSQL = sSQL & "'" & Utility.ValidateString(Magazzino & "", TelnoVan.TelnoVan.MatchType.MatchString) & "',"
            sSQL = sSQL & "'" & Utility.ValidateString(UM & "", TelnoVan.TelnoVan.MatchType.MatchString) & "',"
            ' Quantities are rounded to 6 decimals and any comma is replaced with a dot, so a
            ' culture with a decimal comma still yields a valid SQL literal; for example 12,5 is
            ' written as 12.5.
            sSQL = sSQL & Math.Round(Quantita, 6).ToString.Replace(",", ".") & ","
            sSQL = sSQL & Math.Round(QuantitaFabbisogno, 6).ToString.Replace(",", ".") & ","
            ' DATA, ANNO and SETTIMANA are stored exactly as passed, with no derivation here.
            ' ModificaDateRigaMRPApprovvigionamento instead derives all three from the production
            ' end date.
            sSQL = sSQL & Data & ","
            sSQL = sSQL & Anno & ","
            sSQL = sSQL & Settimana & ","
            sSQL = sSQL & "'" & Utility.ValidateString(LineaProduzione & "", TelnoVan.TelnoVan.MatchType.MatchString) & "',"
            sSQL = sSQL & "'" & Utility.ValidateString(LineaProduzioneOrigine & "", TelnoVan.TelnoVan.MatchType.MatchString) & "',"
            sSQL = sSQL & ChiaveOrdine & ","
            sSQL = sSQL & ChiaveRigaOrdine & ","
            sSQL = sSQL & "'" & Utility.ValidateString(IntestatarioOrdine & "", TelnoVan.TelnoVan.MatchType.MatchString) & "',"
            sSQL = sSQL & "'" & Utility.ValidateString(NumeroOrdine & "", TelnoVan.TelnoVan.MatchType.MatchString) & "',"
            sSQL = sSQL & DataOrdine & ","
            sSQL = sSQL & DataInizioProduzione & ","
            sSQL = sSQL & DataFineProduzione & ","
            ' The suggested start and end dates start out equal to the production dates passed in.
            sSQL = sSQL & DataInizioProduzione & ","               'DATAINIZIOSUGGERITA
            sSQL = sSQL & DataFineProduzione & ","                    'DATAFINESUGGERITA
            sSQL = sSQL & Math.Round(QuantitaSuggerita, 6).ToString.Replace(",", ".") & ","               'QUANTITASUGGERITA
            ' ORDINAMENTO is computed from the row type by CalcolaOrdineTipoMRP, so rows of the
            ' same type share one sort value.
            sSQL = sSQL & CalcolaOrdineTipoMRP(TipoRiga) & ","               'ORDINAMENTO
            ' ANALIZZATO is written as 0 for every new row.
            sSQL = sSQL & "0,"               'ANALIZZATO
            sSQL = sSQL & ChiaveFabbOrigine & ","
            sSQL = sSQL & "'" & Utility.ValidateString(CodiceCommessa & "", TelnoVan.TelnoVan.MatchType.MatchString) & "'"
            sSQL = sSQL & ")"

            Dim cmdRiga As New Odbc.OdbcCommand(sSQL, DBdata, DBdataTran)
            cmdRiga.Parameters.AddWithValue("PWUTENTE", Login.Utente)
            cmdRiga.Parameters.AddWithValue("PWPROGRAMMA", Login.ApplicazioneDelTab)
            cmdRiga.Parameters.AddWithValue("DITTA", Login.Azienda)
            ' Exactly one affected row is required. Any other count throws, the catch logs it and
            ' returns 0, and the outer overload rolls the transaction back.
            If cmdRiga.ExecuteNonQuery <> 1 Then Throw New Exception("er_InserisciRigaFabbisogniApprovvigionamenti_Dati")


            Return Chiave

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes one row by key in its own transaction. It returns True only when the inner delete
    ''' reports success and the commit has run, and False otherwise after rolling back.
    ''' </summary>
    Public Function EliminaRigaMRPFabbisogniApprovvigionamenti(ByVal ChiaveRiga As Integer) As Boolean
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing

        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()

            If Not EliminaRigaMRPFabbisogniApprovvigionamenti(DBdata, DBdataTran, ChiaveRiga) = True Then
                Throw New Exception("er_EliminaRigaMRPFabbisogniApprovvigionamenti")
            Else
                DBdataTran.Commit()
                DBdata.Close()
                Return True
            End If

        Catch ex As Exception
            If Not (DBdataTran Is Nothing) Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try

    End Function
    ''' <summary>
    ''' Deletes the row whose CHIAVE equals ChiaveRiga using Utility.DeleteRecord inside the
    ''' caller's transaction. The delete must report exactly one row, so a key that does not exist
    ''' gives False rather than a silent success.
    ''' </summary>
    Public Function EliminaRigaMRPFabbisogniApprovvigionamenti(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveRiga As Integer) As Boolean
        Try
            Dim StrSel As New Collections.Specialized.StringCollection
            ' The selection collection holds a single condition on the key, so no other row can
            ' match.
            StrSel.Add("CHIAVE=" & ChiaveRiga)

            If Not Utility.DeleteRecord(DBdata, DBdataTran, "dt_mrp_fabapp", StrSel, True) = 1 Then
                Throw New Exception("er_EliminaRigaMRPFabbisogniApprovvigionamenti")
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Besides the transactional connection, this opens a second connection, dbDataRead, that is
    ''' not part of the transaction. It is passed down for reads made by ModificaOrdineProduzione.
    ''' </summary>
    Public Function ModificaDateRigaMRPApprovvigionamento(ByVal ChiaveRiga As Integer, ByVal DataInizioProduzione As Integer, ByVal DataFineProduzione As Integer) As Boolean
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing
        Dim dbDataRead As New Odbc.OdbcConnection

        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()

            dbDataRead.ConnectionString = Login.DBAziendaString
            dbDataRead.Open()

            If Not ModificaDateRigaMRPApprovvigionamento(dbDataRead, DBdata, DBdataTran, ChiaveRiga, DataInizioProduzione, DataFineProduzione) Then
                Throw New Exception("er_ModificaDateRigaMRPApprovvigionamento")
            Else
                DBdataTran.Commit()
                DBdata.Close()
                ' The read connection is closed along with the main one. The Finally block closes
                ' both again if an exception skipped these lines.
                dbDataRead.Close()
                Return True
            End If

        Catch ex As Exception
            If Not (DBdataTran Is Nothing) Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
            If dbDataRead.State <> ConnectionState.Closed Then dbDataRead.Close()
        End Try
    End Function

    ''' <summary>
    ''' Changes the dates of one MRP row and then copies the new dates onto the order document the
    ''' row is linked to. All steps run in the caller's transaction. When called through the outer
    ''' overload, a failure in the linked update also rolls back the MRP row update.
    ''' </summary>
    Public Function ModificaDateRigaMRPApprovvigionamento(ByRef dbDataRead As Odbc.OdbcConnection, _
                                                                      ByRef DBdata As Odbc.OdbcConnection, _
                                                                      ByRef DBdataTran As Odbc.OdbcTransaction, _
                                                                      ByVal ChiaveRiga As Integer, _
                                                                      ByVal DataInizioProduzione As Integer, _
                                                                      ByVal DataFineProduzione As Integer) As Boolean
        Try

            ' The current row is read first, on the transactional connection, because TipoRiga,
            ' ChiaveOrdine, ChiaveRigaOrdine and Magazzino decide the follow-up update. A key of
            ' zero or less means the row was not found.
            Dim RigaMrpApp As MRPFabbisogniApprovvigionamenti = RecuperaRigaMRPFabbisogniApprovvigionamenti(DBdata, DBdataTran, ChiaveRiga)
            If RigaMrpApp.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaMRPFabbisogniApprovvigionamenti")

            Dim sSQL As String = "UPDATE dt_mrp_fabapp"
            sSQL = sSQL & " SET PWDATA=CURRENT_TIMESTAMP,"
            sSQL = sSQL & " PWUTENTE=?,"
            sSQL = sSQL & " PWPROGRAMMA=?,"
            sSQL = sSQL & " DATAINIZIOPRODUZIONE=" & DataInizioProduzione & ","
            sSQL = sSQL & " DATAFINEPRODUZIONE=" & DataFineProduzione & ","
            ' DATA is set to the production end date, so the row is placed in time by the end of
            ' production.
            sSQL = sSQL & " DATA=" & DataFineProduzione & ","
            ' ANNO is taken from the first four characters of the end date, which assumes yyyyMMdd
            ' integers. A value with fewer than four digits makes Substring throw, which is logged
            ' and gives False.
            sSQL = sSQL & " ANNO=" & DataFineProduzione.ToString.Substring(0, 4) & ","
            ' SETTIMANA comes from Utility.WeekOfYear of the same end date, so DATA, ANNO and
            ' SETTIMANA all stay derived from one value.
            sSQL = sSQL & " SETTIMANA=" & Utility.WeekOfYear(DataFineProduzione)
            sSQL = sSQL & " WHERE CHIAVE=" & ChiaveRiga

            Dim cmd As New Odbc.OdbcCommand(sSQL, DBdata, DBdataTran)
            cmd.Parameters.AddWithValue("PWUTENTE", Login.Utente)
            cmd.Parameters.AddWithValue("PWPROGRAMMA", Login.ApplicazioneDelTab)
            ' The UPDATE must touch exactly one row. Otherwise the method throws before touching
            ' any linked order.
            If cmd.ExecuteNonQuery() <> 1 Then Throw New Exception("er_ModificaDateRigaMRPFabbisogniApprovvigionamenti")

            ' Only the three supply row types carry their dates over to a document. For any other
            ' type, only the MRP row is updated.
            Select Case RigaMrpApp.TipoRiga
                Case MRPTipoRiga.ApprovvigionamentoProduzione
                    ' The production branch finds its order through ChiaveOrdine. The
                    ' subcontracting and purchase branches below use ChiaveRigaOrdine instead.
                    Dim RigaOrdineProduzione As OrdineProduzione = RecuperaRigaOrdineProduzione(DBdata, DBdataTran, RigaMrpApp.ChiaveOrdine, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
                    If RigaOrdineProduzione.Chiave <= 0 Then Throw New Exception("er_OrdineProd")


                    ' The order is rewritten with its own quantity, warehouse and job code
                    ' unchanged. The end date is passed both as the order date argument and as the
                    ' planned end, and the start date as the planned start.
                    If Not ModificaOrdineProduzione(dbDataRead, DBdata, DBdataTran, RigaMrpApp.ChiaveOrdine, RigaOrdineProduzione.Quantita, DataFineProduzione,
                                                     RigaOrdineProduzione.Magazzino, DataInizioProduzione, DataFineProduzione, RigaOrdineProduzione.CodiceCommessa) Then
                        Throw New Exception("er_ModificaDataOrdineProduzione")
                    End If


                Case MRPTipoRiga.ApprovvigionamentoContoLavoro


                    ' A separate FunzioniOrdiniContoLavoro instance is built with the same Login,
                    ' and its methods run on this same connection and transaction.
                    Dim FunOrdCl As New FunzioniOrdiniContoLavoro(Login)

                    Dim RigaOrdC As FunzioniOrdiniContoLavoro.RigaOrdineContoLavoro = FunOrdCl.RecuperaRigaOrdineContoLavoro(DBdata, DBdataTran,
                                                                                                                               RigaMrpApp.ChiaveRigaOrdine, False, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)

                    If RigaOrdC.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaOrdineContoLavoro")


                    ' Every field read from the subcontracting row is passed back unchanged,
                    ' except the first date argument, which becomes the production end date.
                    ' DataConsegnaRichiesta is kept as it was.
                    If Not FunOrdCl.ModificaRigaOrdineContoLavoro(DBdata, DBdataTran, RigaOrdC.Chiave, DataFineProduzione, RigaOrdC.DataConsegnaRichiesta,
                                                                  RigaOrdC.Magazzino, RigaOrdC.Quantita, RigaOrdC.UnitaMisura, RigaOrdC.Prezzo,
                                                                  RigaOrdC.Sconto1, RigaOrdC.Sconto2, RigaOrdC.Sconto3, RigaOrdC.Sconto4, RigaOrdC.Sconto5, RigaOrdC.Sconto6,
                                                                  RigaOrdC.Sconto7, RigaOrdC.Sconto8, RigaOrdC.Sconto9, RigaOrdC.ConfermaPrz, RigaOrdC.Riferimenti, RigaOrdC.DataRiferimenti,
                                                                  False, New Collections.Hashtable, RigaOrdC.FaseLavorazione, RigaOrdC.DescProdotto, RigaOrdC.VoceDiCosto, RigaOrdC.CodiceIVA, RigaOrdC.CentroDiCosto) Then
                        Throw New Exception("er_ModificaRigaOrdineContoLavoro")
                    End If

                Case MRPTipoRiga.ApprovvigionamentoAcquisto


                    ' The purchase branch uses its own FunzioniOrdiniAcquisto built from the same
                    ' Login and reads the order row through ChiaveRigaOrdine.
                    Dim FunOrdAcq As New FunzioniOrdiniAcquisto(Login)

                    Dim RigaOrdA As FunzioniOrdiniAcquisto.RigaOrdineAcquisto = FunOrdAcq.RecuperaRigaOrdineAcquisto(DBdata, DBdataTran,
                                                                                    RigaMrpApp.ChiaveRigaOrdine, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)

                    If RigaOrdA.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaOrdineAcquisto")


                    ' The end date fills both date arguments, and the warehouse comes from the MRP
                    ' row rather than from the purchase row. All other values are passed back as
                    ' read.
                    If Not FunOrdAcq.ModificaRigaOrdineAcquisto(DBdata, DBdataTran, RigaMrpApp.ChiaveRigaOrdine, DataFineProduzione, DataFineProduzione, RigaMrpApp.Magazzino, RigaOrdA.Quantita, RigaOrdA.UnitaMisura, RigaOrdA.Prezzo,
                                                                    RigaOrdA.Sconto1, RigaOrdA.Sconto2, RigaOrdA.Sconto3, RigaOrdA.Sconto4, RigaOrdA.Sconto5,
                                                                    RigaOrdA.Sconto6, RigaOrdA.Sconto7, RigaOrdA.Sconto8, RigaOrdA.Sconto9, RigaOrdA.ConfermaPrz, RigaOrdA.Riferimenti,
                                                                    RigaOrdA.DataRiferimenti, False, New Collections.Hashtable,
                                                                    RigaOrdA.DescProdotto, RigaOrdA.VoceDiCosto, RigaOrdA.CodiceIVA, RigaOrdA.CentroDiCosto, RigaOrdA.KKit) Then
                        Throw New Exception("er_ModificaDataOrdineProduzione")
                    End If

            End Select

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

#End Region

#Region " Approvvigionamento "

    ''' <summary>
    ''' Creates a production order for supply requests in its own transaction. It returns the new
    ''' order key, or -1 when the inner overload fails or anything throws, in which case everything
    ''' is rolled back.
    ''' </summary>
    Public Function InserisciRigaOrdineProduzionePerApprovigionamento(ByVal CodiceProdotto As String, _
                                                                       ByVal Magazzino As String, _
                                                                       ByVal Quantita As Double, _
                                                                       ByVal LineaProduzione As String, _
                                                                       ByVal DataRichiestaOrdine As Integer, _
                                                                       ByVal DataInizioPrevista As Integer, _
                                                                       ByVal DataFinePrevista As Integer, _
                                                                       ByVal ElencoRichiestePerVendita As String, _
                                                                       Optional ByVal GeneraImpegniXProd As Boolean = True, _
                                                                       Optional ByVal GeneraCiclo As Boolean = True) As Integer

        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing
        ' The second connection is opened outside the transaction and is used for lookups such as
        ' the production line, the product and the sales row reference.
        Dim dbDataRead As New Odbc.OdbcConnection

        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()

            dbDataRead.ConnectionString = Login.DBAziendaString
            dbDataRead.Open()

            Dim ChiaveOrdine As Integer = InserisciRigaOrdineProduzionePerApprovigionamento(dbDataRead, DBdata, DBdataTran, CodiceProdotto, Magazzino, Quantita, LineaProduzione,
                                    DataRichiestaOrdine, DataInizioPrevista, DataFinePrevista, ElencoRichiestePerVendita,
                                    GeneraImpegniXProd, GeneraCiclo)
            If ChiaveOrdine <= 0 Then

                Throw New Exception("er_InserisciRigaOrdineProduzionePerApprovigionamento")
            Else
                DBdataTran.Commit()
                DBdata.Close()
                dbDataRead.Close()
                Return ChiaveOrdine
            End If

        Catch ex As Exception
            If Not (DBdataTran Is Nothing) Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
            If dbDataRead.State <> ConnectionState.Closed Then dbDataRead.Close()
        End Try
    End Function

    ''' <summary>
    ''' Checks that the production line and the product exist, then inserts a production order dated
    ''' today. It links the order to each listed request, sharing the ordered quantity among them,
    ''' and carries packaging and reference data over from the sales side. Finally it sets up the
    ''' order's packaging group. It returns the order key, or -1 after logging.
    ''' </summary>
    Public Function InserisciRigaOrdineProduzionePerApprovigionamento(ByRef DBdataRead As Odbc.OdbcConnection, _
                                                                   ByRef DBdata As Odbc.OdbcConnection, _
                                                                   ByRef DBdataTran As Odbc.OdbcTransaction, _
                                                                   ByVal CodiceProdotto As String, _
                                                                   ByVal Magazzino As String, _
                                                                   ByVal Quantita As Double, _
                                                                   ByVal LineaProduzione As String, _
                                                                   ByVal DataRichiestaOrdine As Integer, _
                                                                   ByVal DataInizioPrevista As Integer, _
                                                                   ByVal DataFinePrevista As Integer, _
                                                                   ByVal ElencoRichiestePerVendita As String, _
                                                                   Optional ByVal GeneraImpegniXProd As Boolean = True, _
                                                                   Optional ByVal GeneraCiclo As Boolean = True) As Integer


        Try

            Dim FunzioniRichieste As New FunzioniRichieste(Login)
            Dim FunzioniOrdini As New FunzioniOrdiniVendita(Login)
            Dim FunzioniProdotti As New FunzioniProdotti(Login)
            Dim FunzioniAnagrafiche As New FunzioniAnagrafiche(Login)


            ' The line is read on the non-transactional connection. An empty Codice means it was
            ' not found. Its Reparto is used for the order, and its NonAggiornareQuantitaCommessa
            ' flag is used in the request loop.
            Dim RigaLineaProduzione As FunzioniAnagrafiche.LineaProduzione = FunzioniAnagrafiche.RecuperaLineaProduzione(DBdataRead, LineaProduzione)
            If (RigaLineaProduzione.Codice & "").Trim = "" Then
                Throw New Exception("er_RecuperaLineaProduzione_" & LineaProduzione)
            End If

            ' Checks that the product exists: an empty code from PrelevaProdotto rejects the whole
            ' operation before any write.
            If (FunzioniProdotti.PrelevaProdotto(DBdataRead, CodiceProdotto, False, False).Codice & "").Trim = "" Then
                Throw New Exception("er_PrelevaProdotto_" & CodiceProdotto)
            End If

            ' The order date is today formatted as yyyyMMdd and converted to an Integer. The
            ' department comes from the production line just read.
            Dim ChiaveOrdAcq As Integer = InserisciRigaOrdineProduzione(DBdataRead, DBdata, DBdataTran, CodiceProdotto, CInt(Date.Now.ToString("yyyyMMdd")), Magazzino, Quantita, LineaProduzione, _
                                       RigaLineaProduzione.Reparto, DataRichiestaOrdine, DataInizioPrevista, DataFinePrevista, "", "", TipoNotaRigaOrdineProduzione.Utente, False, True, _
                                       GeneraImpegniXProd, False, False, 0, GeneraCiclo)

            ' Only a negative key is rejected here. The returned key is then used for every link,
            ' reference and packaging group below.
            If ChiaveOrdAcq < 0 Then
                Throw New Exception("er_InserisciRigaOrdineProduzione")
            End If


            ' Holds the first packaging group code found among the sales requests; it stays empty
            ' if none is found.
            Dim CodiceGruppoImballi As String = ""

            ' The quantity still left to share among the requests. It shrinks with each link that
            ' is written.
            Dim QuantitaDaImpegnare As Decimal = CDec(Quantita)

            ' Stays True only while no sales request has had a non-empty packaging list. It
            ' decides whether the default recalculation runs at the end.
            Dim GeneraGruppoImballoSuDestinazione As Boolean = True
            ' ElencoRichiestePerVendita is a comma-separated list of request keys. Blank entries
            ' are skipped, and a non-numeric entry makes CInt throw, so the whole call returns -1.
            For Each richiesta As String In ElencoRichiestePerVendita.Split(",")
                If (richiesta & "").Trim <> "" Then
                    Dim RigaRich As FunzioniRichieste.Richiesta = FunzioniRichieste.RecuperaRichiesta(DBdata, DBdataTran, CInt(richiesta), False, FunzioniCommenti.ModalitaRestituzioneNota.Html)

                    ' For a sales request on a line flagged NonAggiornareQuantitaCommessa, the
                    ' link is written with quantity 0. The remaining quantity is still reduced as
                    ' if the full amount had been linked.
                    Dim NonAggiornareQta As Boolean = ((RigaRich.TipoRichiesta = FunzioniRichieste.TipoRichiesta.PerVendita) AndAlso (RigaLineaProduzione.NonAggiornareQuantitaCommessa))

                    ' Worked example: with Quantita 10 and requests of 6 and 7, the first link
                    ' gets 6, leaving 4. The second request (7 > 4) gets a link of 4, leaving 0.
                    ' Any further request gets a link of 0.
                    If QuantitaDaImpegnare >= RigaRich.Quantita Then
                        'In questo caso basta la quantità della richiesta
                        Dim qtaLegame As Decimal = CDec(RigaRich.Quantita)
                        If NonAggiornareQta Then qtaLegame = CDec(0)
                        If FunzioniRichieste.InserisciRichiesteRigheOrdiniLegami(DBdata, DBdataTran, CInt(richiesta), _
                                                                                 ChiaveOrdAcq, TelnoVan.TelnoVan.TipoOrdine.OrdineDiProduzione, _
                                                                                 0, qtaLegame, _
                                                                                 LineaProduzione, DataRichiestaOrdine, _
                                                                                 0, CType(0, TelnoVan.TelnoVan.TipoDDT), 0, 0, CType(0, TelnoVan.TelnoVan.TipoFattura), 0) = False Then
                            Throw New Exception("er_InserisciRichiesteRigheOrdiniLegami_" & ChiaveOrdAcq)
                        End If
                        ' The request's own quantity is subtracted, so the remainder can never go
                        ' below zero on this branch.
                        QuantitaDaImpegnare = CDec(QuantitaDaImpegnare - RigaRich.Quantita)
                    Else
                        'In questo caso basta la quantità da impegnare
                        Dim qtaLegame As Decimal = QuantitaDaImpegnare
                        If NonAggiornareQta Then qtaLegame = CDec(0)
                        If FunzioniRichieste.InserisciRichiesteRigheOrdiniLegami(DBdata, DBdataTran, CInt(richiesta), _
                                                                                 ChiaveOrdAcq, TelnoVan.TelnoVan.TipoOrdine.OrdineDiProduzione, _
                                                                                 0, qtaLegame, _
                                                                                 LineaProduzione, DataRichiestaOrdine, _
                                                                                 0, CType(0, TelnoVan.TelnoVan.TipoDDT), 0, 0, CType(0, TelnoVan.TelnoVan.TipoFattura), 0) = False Then
                            Throw New Exception("er_InserisciRichiesteRigheOrdiniLegami_" & ChiaveOrdAcq)
                        End If
                        ' The whole remainder has been linked, so nothing is left for later
                        ' requests.
                        QuantitaDaImpegnare = CDec(0)
                    End If


                    'cerco la referenzaOrdine
                    If RigaRich.TipoRichiesta = FunzioniRichieste.TipoRichiesta.PerVendita AndAlso (CodiceGruppoImballi & "").Trim = "" Then

                        ' Packaging and reference data are looked up only for sales requests, and
                        ' only until a group code has been found. After that, later requests skip
                        ' both. The packaging rows come from the sales order row linked to the
                        ' request.
                        Dim ListaImballiRiga As ArrayList = FunzioniOrdini.RecuperaImballiRigaOrdine(DBdata, DBdataTran, RigaRich.ChiaveRigaOrdine)
                        If ListaImballiRiga.Count > 0 Then

                            For Each daiciconoimballidellariga As FunzioniOrdiniVendita.ImballoRigaOrdine In ListaImballiRiga
                                ' Only packaging rows with usage mode PerVenditaProduz or PerAll
                                ' are considered; all others are skipped.
                                If daiciconoimballidellariga.ModalitaUtilizzo = FunzioniProdotti.ModalitaUtilizzoImballo.PerVenditaProduz _
                                    OrElse daiciconoimballidellariga.ModalitaUtilizzo = FunzioniProdotti.ModalitaUtilizzoImballo.PerAll Then


                                    ' The first non-empty group code found is kept. Codes found
                                    ' later, on the same request or a following one, are ignored.
                                    If (daiciconoimballidellariga.CodiceGruppoImballi & "").Trim <> "" AndAlso (CodiceGruppoImballi & "").Trim = "" Then
                                        'se glielo passo e non esiste ne crea uno di default
                                        CodiceGruppoImballi = daiciconoimballidellariga.CodiceGruppoImballi
                                    End If

                                    ' A component whose unloading mode is Versamento is settled on
                                    ' the sales order row through
                                    ' SaldaComponenteImballoRigaOrdine. If that fails, the whole
                                    ' operation fails.
                                    If daiciconoimballidellariga.ScaricoComponente = FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi.Versamento Then
                                        'QUINDI devo scaricare me stesso
                                        If FunzioniOrdini.SaldaComponenteImballoRigaOrdine(DBdata, DBdataTran, daiciconoimballidellariga) = False Then
                                            Throw New Exception("er_SaldaComponenteImballoRigaOrdine")
                                        End If
                                    End If

                                End If

                            Next

                            ' Any non-empty packaging list turns off the default recalculation,
                            ' even when none of its rows matched the usage modes above.
                            GeneraGruppoImballoSuDestinazione = False
                        End If

                        'Inserisce la referenza dall'ordine di vendita su quello di produzione
                        Dim CercaReferenzaOrdVen As FunzioniOrdiniVendita.ReferenzaRiga = FunzioniOrdini.RecuperaReferenzaRiga(DBdataRead, RigaRich.ChiaveRigaOrdine)
                        ' The reference is read on the non-transactional connection and copied
                        ' onto the production order only when the sales row has one (Chiave
                        ' greater than 0).
                        If CercaReferenzaOrdVen.Chiave > 0 Then
                            If Not InserisciReferenzaRiga(DBdata, DBdataTran, ChiaveOrdAcq, CercaReferenzaOrdVen.CodiceReferenza, CercaReferenzaOrdVen.DescrizioneAggiuntiva, CercaReferenzaOrdVen.Etichette, CercaReferenzaOrdVen.DescrizioneAggiuntiva) Then
                                Throw New Exception("er_InserisciReferenzaRiga_" & ChiaveOrdAcq)
                            End If
                        End If


                    End If
                End If

            Next

            ' There are three possible outcomes. If a group code was found, a group is inserted
            ' for the full Quantita at the planned start date. If no code was found but some
            ' packaging existed, nothing is done. If there was no packaging at all,
            ' RicalcolaGruppoImballiOrdine builds the group.
            If (CodiceGruppoImballi & "").Trim <> "" Then
                'Vedi sopra, MELO PASSA e glielo creo su questa riga, altrimenti lo lasci creare a RicalcolaGruppoImballiOrdine cosi te lo crea di default
                If Not InserisciGruppoImballiOrdine(DBdata, DBdataTran, ChiaveOrdAcq, CodiceGruppoImballi, CDec(Quantita), 0, DataInizioPrevista, LineaProduzione) Then Throw New Exception("er_InserisciGruppoImballiOrdine")
            Else
                If GeneraGruppoImballoSuDestinazione Then
                    If RicalcolaGruppoImballiOrdine(DBdata, DBdataTran, ChiaveOrdAcq) = False Then Throw New Exception("er_RicalcolaGruppoImballiOrdine")
                End If
            End If

            Return ChiaveOrdAcq

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Runs the automatic production supply in its own transaction with a separate read connection.
    ''' It commits only when the overload that takes the connections returns True, and otherwise
    ''' rolls back and returns False.
    ''' </summary>
    Public Function InserisciApprovigionamentoAutomaticoProduttivo(ByVal CodiceProdotto As String, _
                                                                   ByVal Magazzino As String, _
                                                                   ByVal UnitaMisura As String, _
                                                                   ByVal Quantita As Double, _
                                                                   ByVal LineaProduzione As String, _
                                                                   ByVal Reparto As String, _
                                                                   ByVal DataConsegnaRichiesta As Integer, _
                                                                   ByVal DataInizioProdPrevista As Integer, _
                                                                   ByVal DataFineProdPrevista As Integer, _
                                                                   ByVal TipoOrdineRichiesta As TelnoVan.TelnoVan.TipoOrdine, _
                                                                   ByVal ChiaveOrdineRichiesta As Integer, _
                                                                   ByVal ChiaveRigaOrdineRichiesta As Integer) As Boolean

        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing
        Dim dbDataRead As New Odbc.OdbcConnection

        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()

            dbDataRead.ConnectionString = Login.DBAziendaString
            dbDataRead.Open()

            If Not InserisciApprovigionamentoAutomaticoProduttivo(dbDataRead, _
                                                                  DBdata, _
                                                                  DBdataTran, _
                                                                  CodiceProdotto, _
                                                                  Magazzino, _
                                                                  UnitaMisura, _
                                                                  Quantita, _
                                                                  LineaProduzione, _
                                                                  Reparto, _
                                                                  DataConsegnaRichiesta, _
                                                                  DataInizioProdPrevista, _
                                                                  DataFineProdPrevista, _
                                                                  TipoOrdineRichiesta, _
                                                                  ChiaveOrdineRichiesta, _
                                                                  ChiaveRigaOrdineRichiesta) Then
                Throw New Exception("er_InserisciApprovigionamentoAutomaticoDaOrdineProduzione")
            End If

            DBdataTran.Commit()
            DBdata.Close()
            dbDataRead.Close()
            Return True


        Catch ex As Exception
            If Not (DBdataTran Is Nothing) Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
            If dbDataRead.State <> ConnectionState.Closed Then dbDataRead.Close()
        End Try

    End Function

#End Region

End Class
