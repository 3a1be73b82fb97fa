' Keeps the component lines of a production order's bill of materials in table dt_ordprz_dis, and
' keeps the stock reserved for production in step with them. Routines that take no connection open
' their own connection and transaction, call the overload that does, and commit only when it
' reports success. The overloads that take DBdata/DBdataTran run inside the caller's transaction,
' log any failure and report it by return value (-1, 0 or False), so the caller must roll back.
' Numbers are written into the SQL text, while strings go in as positional ODBC "?" parameters, so
' the order of the AddWithValue calls must match the order of the placeholders.
Imports System.IO
Imports System.Web
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniOrdiniProduzione

#Region "COMPONENTI DELLA DISTINTA"

	''' <summary>
	''' Inserts the line and then, for components that are not recovered, reserves Quantita under
	''' ImpegnataPerProduzione in the same transaction. Returns the new key or -1. If the
	''' reservation fails, the inserted row stays in the caller's transaction until the caller rolls
	''' it back.
	''' </summary>
	Public Function InserisciComponenteDistitaOrdineProd(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveOrdine As Integer, ByVal CodiceAssieme As String, ByVal Sequenza As Integer, ByVal CodiceProdotto As String, ByVal DescrizioneProdotto As String, ByVal Magazzino As String, ByVal LineaProduzione As String, ByVal Avanzamento As String, ByVal DataInizioOrdine As Integer, ByVal DataScadenzaImpegno As Integer, ByVal Coefficiente As Decimal, ByVal UnitaMisura As String, ByVal Quantita As Decimal, ByVal QuantitaPrelevata As Decimal, ByVal QuantitaScarti As Decimal, ByVal Produttore As String, ByVal AnnoScadenza As Integer, ByVal SettimanaScadenza As Integer, ByVal FaseProduzioneAssociata As String, ByVal Recupero As Boolean, ByVal ChiaveDettaglioRigaCommessa As Integer) As Integer

		Try

			Dim ReturnValue As Integer
			ReturnValue = InserisciComponenteDistitaOrdineProd_Dati(DBdata, DBdataTran, ChiaveOrdine, CodiceAssieme, Sequenza, CodiceProdotto, DescrizioneProdotto, Magazzino, LineaProduzione, Avanzamento, DataInizioOrdine, DataScadenzaImpegno, Coefficiente, UnitaMisura, Quantita, QuantitaPrelevata, QuantitaScarti, Produttore, AnnoScadenza, SettimanaScadenza, FaseProduzioneAssociata, Recupero, ChiaveDettaglioRigaCommessa)
			' The _Dati routine returns -1 on any failure and its keys start at 1, so "<= 0"
			' catches every failure.
			If ReturnValue <= 0 Then Throw New Exception("er_InserisciDistitaOrdineProduzione_Dati")

			' Recovery lines reserve no stock, so only the row is written for them.
			If Recupero = False Then ' GESTIONE DELLA GIACENZA SOLO PER I COMPONENTI NON RECUPERABILI
				Dim FunzioniMagazzino As FunzioniMagazzino = New FunzioniMagazzino(Login)
                If FunzioniMagazzino.AggiornaGiacenzaProdotto(DBdata, DBdataTran, Magazzino, CodiceProdotto, CType(Quantita, Double), FunzioniMagazzino.TipologiaGiacenza.ImpegnataPerProduzione, False, 0) = False Then Throw New Exception("er_AggiornaGiacenzaProdotto")
			End If

			Return ReturnValue

		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			Return -1
		End Try

	End Function

    ''' <summary>
    ''' Builds the new key as MAX(CHIAVE)+1. For example, a largest key of 41 gives 42. On an empty
    ''' table MAX returns NULL, which becomes "" and leaves the key at 1. Returns that key, or -1 if
    ''' the read, the insert or the row count fails.
    ''' </summary>
    Public Function InserisciComponenteDistitaOrdineProd_Dati(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveOrdine As Integer, ByVal CodiceAssieme As String, ByVal Sequenza As Integer, ByVal CodiceProdotto As String, ByVal DescrizioneProdotto As String, ByVal Magazzino As String, ByVal LineaProduzione As String, ByVal Avanzamento As String, ByVal DataInizioOrdine As Integer, ByVal DataScadenzaImpegno As Integer, ByVal Coefficiente As Decimal, ByVal UnitaMisura As String, ByVal Quantita As Decimal, ByVal QuantitaPrelevata As Decimal, ByVal QuantitaScarti As Decimal, ByVal Produttore As String, ByVal AnnoScadenza As Integer, ByVal SettimanaScadenza As Integer, ByVal FaseProduzioneAssociata As String, ByVal Recupero As Boolean, ByVal ChiaveDettaglioRigaCommessa As Integer) As Integer

        Try
            ' myErr holds the new key, not an error code. Its starting value of 1 is the key used
            ' when the table is empty.
            Dim myErr As Integer = 1
            Dim SQLstring As String

            SQLstring = "SELECT MAX(CHIAVE) FROM dt_ordprz_dis"
            Dim SQLcommand As Odbc.OdbcCommand = New Odbc.OdbcCommand(SQLstring, DBdata, DBdataTran)
            ' Appending "" turns a NULL or DBNull result into an empty string, so the empty-table
            ' case needs no separate test.
            Dim MaxKey As String = SQLcommand.ExecuteScalar & ""

            If MaxKey <> "" Then myErr = Int32.Parse(MaxKey) + 1

            ' The lock columns INUSE/USERINUSE/PRGINUSE start cleared, and STATO,
            ' SALDARIGADISTINTA, AVANZPRELIEVO and QUANTITAIMPEGNATA start at fixed empty or zero
            ' values.
            SQLstring = "INSERT INTO dt_ordprz_dis (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,CHIAVEORDINE,"
            SQLstring += "CODICEASSIEME,SEQUENZA,CODICEPRODOTTO,DESCRIZIONEPRODOTTO,MAGAZZINO,LINEAPRODUZIONE,AVANZAMENTO,"
            SQLstring += "DATAINIZIOORDINE,DATASCADENZAIMPEGNO,COEFFICIENTE,UM,QUANTITA,QUANTITAPRELEVATA,"
            SQLstring += "QUANTITASCARTI,PRODUTTORE,ANNOSCADENZA,SETTIMANASCADENZA,FASEPRODUZIONEASSOCIATA,RECUPERO,SALDARIGADISTINTA,AVANZPRELIEVO,CHIAVEDETTAGLIORIGACOMMESSA,QUANTITAIMPEGNATA)"
            SQLstring += " VALUES(0,'','',"

            ' There are 12 placeholders, in this order: PWUTENTE, PWPROGRAMMA, DITTA,
            ' CODICEASSIEME, CODICEPRODOTTO, DESCRIZIONEPRODOTTO, MAGAZZINO, LINEAPRODUZIONE,
            ' AVANZAMENTO, UM, PRODUTTORE, FASEPRODUZIONEASSOCIATA. ODBC binds them by position
            ' and ignores the "@" names.
            SQLstring += "CURRENT_TIMESTAMP,?,?,"
            SQLstring += "?,'',"
            SQLstring += myErr & ","
            SQLstring += ChiaveOrdine & ","
            SQLstring += "?,"
            SQLstring += Sequenza & ","
            SQLstring += "?,"
            SQLstring += "?,"
            SQLstring += "?,"
            SQLstring += "?,"
            SQLstring += "?,"
            SQLstring += DataInizioOrdine & ","
            SQLstring += DataScadenzaImpegno & ","
            ' Decimals are rounded to 6 places, and a comma decimal separator from the current
            ' culture is swapped for a dot, so a value shown as "1,5" goes into the SQL as 1.5.
            SQLstring += Math.Round(Coefficiente, 6).ToString.Replace(",", ".") & ","
            SQLstring += "?,"
            SQLstring += Math.Round(Quantita, 6).ToString.Replace(",", ".") & ","
            SQLstring += Math.Round(QuantitaPrelevata, 6).ToString.Replace(",", ".") & ","
            SQLstring += Math.Round(QuantitaScarti, 6).ToString.Replace(",", ".") & ","
            SQLstring += "?,"
            SQLstring += AnnoScadenza & ","
            SQLstring += SettimanaScadenza & ","
            SQLstring += "?,"
            SQLstring += Utility.Convert_BooleanToInt(Recupero) & ","
            SQLstring += "'',"
            SQLstring += 0 & ","
            SQLstring += ChiaveDettaglioRigaCommessa & ","
            SQLstring += "0"
            SQLstring += ")"

            SQLcommand = New Odbc.OdbcCommand(SQLstring, DBdata, DBdataTran)
            SQLcommand.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
            SQLcommand.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            ' The identifier and description strings pass through Utility.ValidateString with
            ' AlphaNumeric first, while Avanzamento and UnitaMisura are bound as given, with
            ' Nothing turned into "".
            SQLcommand.Parameters.AddWithValue("@DITTA", Utility.ValidateString(Login.Azienda, MatchType.AlphaNumeric) & "")
            SQLcommand.Parameters.AddWithValue("@CODICEASSIEME", Utility.ValidateString(CodiceAssieme, MatchType.AlphaNumeric) & "")
            SQLcommand.Parameters.AddWithValue("@CODICEPRODOTTO", Utility.ValidateString(CodiceProdotto, MatchType.AlphaNumeric) & "")
            SQLcommand.Parameters.AddWithValue("@DESCRIZIONEPRODOTTO", Utility.ValidateString(DescrizioneProdotto, MatchType.AlphaNumeric) & "")
            SQLcommand.Parameters.AddWithValue("@MAGAZZINO", Utility.ValidateString(Magazzino, MatchType.AlphaNumeric) & "")
            SQLcommand.Parameters.AddWithValue("@LINEAPRODUZIONE", Utility.ValidateString(LineaProduzione, MatchType.AlphaNumeric) & "")
            SQLcommand.Parameters.AddWithValue("@AVANZAMENTO", Avanzamento & "")
            SQLcommand.Parameters.AddWithValue("@UM", UnitaMisura & "")
            SQLcommand.Parameters.AddWithValue("@PRODUTTORE", Utility.ValidateString(Produttore & "", MatchType.AlphaNumeric) & "")
            SQLcommand.Parameters.AddWithValue("@FASEPRODUZIONEASSOCIATA", Utility.ValidateString(FaseProduzioneAssociata & "", MatchType.AlphaNumeric) & "")
            ' Exactly one inserted row counts as success. Any other count goes to the catch and
            ' returns -1.
            If SQLcommand.ExecuteNonQuery() <> 1 Then Throw New Exception("er_InserisciDistitaOrdineProduzione_Dati")

            Return myErr

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try

    End Function


    ''' <summary>
    ''' Runs the quantity and date overload in a transaction of its own. It commits only when that
    ''' overload returns True; otherwise it rolls back and returns False. Finally closes the
    ''' connection on every path.
    ''' </summary>
    Private Function ModificaComponenteDistitaOrdineProd(ByVal ChiaveComponente As Integer, ByVal Quantita As Decimal, ByVal DataFabbisogno As Integer) As Boolean
		Dim DBdata As System.Data.Odbc.OdbcConnection = New System.Data.Odbc.OdbcConnection
		Dim DBdataTran As System.Data.Odbc.OdbcTransaction = Nothing

		Try
			DBdata.ConnectionString = Login.DBAziendaString
			DBdata.Open()
			DBdataTran = DBdata.BeginTransaction

			' The inner overload reports failure with False instead of throwing, so this throw is
			' what leads to the rollback.
			If ModificaComponenteDistitaOrdineProd(DBdata, DBdataTran, ChiaveComponente, Quantita, DataFabbisogno) = False Then Throw New Exception("er_ModificaDistitaOrdineProduzione")

			DBdataTran.Commit()
			DBdata.Close()

			Return True

		Catch ex As Exception
			' DBdataTran is still Nothing if Open or BeginTransaction failed, and in that case
			' there is nothing to roll back.
			If Not (DBdataTran Is Nothing) Then DBdataTran.Rollback()
			Utility.LogRecord(ex, Login.Utente)
			Return False

		Finally
			If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
		End Try

	End Function


	''' <summary>
	''' Opens a plain connection with no transaction just to read the order quantity. Returns 0 when
	''' anything fails.
	''' </summary>
	Public Function RecuperaQuantitaDaChiaveOrdine(ByVal ChiaveOrdine As Integer) As Integer
		Try
			Dim DBdata As Odbc.OdbcConnection = New Odbc.OdbcConnection
			Dim Result As Integer

			DBdata.ConnectionString = Login.DBAziendaString
			DBdata.Open()
			Result = RecuperaQuantitaDaChiaveOrdine(DBdata, ChiaveOrdine)
			DBdata.Close()

			Return Result

		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			Return 0

		End Try

	End Function


	''' <summary>
	''' Reads QUANTITA from the order header and converts it to Integer, so a fractional quantity
	''' comes back rounded to a whole number. A missing order gives Nothing, which becomes 0, so 0
	''' covers a missing order, a zero quantity and an error alike.
	''' </summary>
	Public Function RecuperaQuantitaDaChiaveOrdine(ByRef DBdata As Odbc.OdbcConnection, ByVal ChiaveOrdine As Integer) As Integer
		Try
			Dim ReturnValue As Integer = 0
			Dim SQLstring As String

			SQLstring = "SELECT QUANTITA FROM dt_ordprz WHERE CHIAVE =" & ChiaveOrdine
			Dim SQLcommand As Odbc.OdbcCommand = New Odbc.OdbcCommand(SQLstring, DBdata)
			ReturnValue = SQLcommand.ExecuteScalar()

			If ReturnValue = 0 Then Throw New Exception("er_RecuperaQuantitaDaChiaveOrdine")

			Return ReturnValue

		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			Return 0

		End Try

	End Function


	''' <summary>
	''' Works out the component quantity from the order again instead of taking it from the caller.
	''' It converts the order quantity by the reference product's unit ratio, multiplies by the new
	''' coefficient and converts to the component's unit. It rewrites coefficient, recovery flag,
	''' phase and warehouse, but leaves the stock reservation unchanged. The order and both products
	''' are read by calls that are not given DBdata/DBdataTran.
	''' </summary>
	Public Function ModificaComponenteDistitaOrdineProd(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveComponenteDistinta As Integer, ByVal CodiceProdotto As String, ByVal CoefficienteNew As Decimal, ByVal RecuperoNew As Boolean, ByVal FaseNew As String, ByVal MagazzinoNew As String, ByVal ChiaveOrdine As Integer) As Boolean

		Try
			Dim FunzioniProdotti As FunzioniProdotti = New FunzioniProdotti(Login)
			Dim FunzioniOrdiniProduzione As FunzioniOrdiniProduzione = New FunzioniOrdiniProduzione(Login)

			Dim OrdineProduzione As OrdineProduzione = FunzioniOrdiniProduzione.RecuperaRigaOrdineProduzione(ChiaveOrdine, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
			If OrdineProduzione.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaOrdineProduzione")

			Dim ProdottoRiferimento As FunzioniProdotti.Prodotto = FunzioniProdotti.PrelevaProdotto(OrdineProduzione.CodiceProdotto, False, False)
			If (ProdottoRiferimento.Codice & "").Trim = "" Then Throw New Exception("er_PrelevaProdotto")

			Dim Prodotto As FunzioniProdotti.Prodotto = FunzioniProdotti.PrelevaProdotto(CodiceProdotto, False, False)
			If (Prodotto.Codice & "").Trim = "" Then Throw New Exception("er_PrelevaProdotto")

            ' Example: order 100, reference ratio 1, coefficient 2.5 and component ratio 1000 give
            ' 100, then 250, then 250000. A reference ratio of zero throws DivideByZeroException,
            ' which is caught and returns False.
            Dim Quantita As Decimal = OrdineProduzione.Quantita / ProdottoRiferimento.RapportoUnitaMisura
            Dim Quantitativo As Decimal = CoefficienteNew * Quantita

            Quantitativo = Quantitativo * Prodotto.RapportoUnitaMisura
            ' Recovery lines are stored with a negative quantity. The insert routine takes the
            ' sign from its caller instead.
            If RecuperoNew Then Quantitativo = -Quantitativo

			Dim SQLstring As String
			SQLstring = "UPDATE dt_ordprz_dis"
			SQLstring += " SET PWDATA=CURRENT_TIMESTAMP,"
			SQLstring += " PWUTENTE=?,"
			SQLstring += " PWPROGRAMMA=?,"
			' The quantity is rounded to 2 places here but to 6 on insert, and the coefficient is
			' written without rounding.
			SQLstring += " QUANTITA=" & Math.Round(Quantitativo, 2).ToString.Replace(",", ".") & ","
			SQLstring += " COEFFICIENTE=" & CoefficienteNew.ToString.Replace(",", ".") & ","
			SQLstring += " RECUPERO=" & Utility.Convert_BooleanToInt(RecuperoNew) & ","
            SQLstring += " FASEPRODUZIONEASSOCIATA=?,"
			SQLstring += " MAGAZZINO=?"
			SQLstring += " WHERE CHIAVE=" & ChiaveComponenteDistinta

			' The four placeholders bind in the order PWUTENTE, PWPROGRAMMA,
			' FASEPRODUZIONEASSOCIATA, MAGAZZINO.
			Dim SQLcommand As System.Data.Odbc.OdbcCommand = New System.Data.Odbc.OdbcCommand(SQLstring, DBdata, DBdataTran)
			SQLcommand.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
			SQLcommand.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
			SQLcommand.Parameters.AddWithValue("@FASEPRODUZIONEASSOCIATA", FaseNew & "")
			SQLcommand.Parameters.AddWithValue("@MAGAZZINO", MagazzinoNew & "")
			If SQLcommand.ExecuteNonQuery <> 1 Then Throw New Exception("er_ModificaComponenteDistitaOrdineProduzione")

			Return True

		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			Return False
		End Try

	End Function


	''' <summary>
	''' Sets a line's quantity and uses DataFabbisogno, a yyyyMMdd integer, for both its start date
	''' and its reservation date. The year is taken from the first four digits and the week from
	''' Utility.WeekOfYear. It reads the line first so the stock adjustment can use the old
	''' quantity, the picked quantity, the warehouse and the product.
	''' </summary>
	Private Function ModificaComponenteDistitaOrdineProd(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveComponente As Integer, ByVal Quantita As Decimal, ByVal DataFabbisogno As Integer) As Boolean

		Try
			' The read goes through the same transaction, so it sees any change the caller has
			' already made to this row.
			Dim Distinta As FunzioniOrdiniProduzione.DistintaOrdine = RecuperaDistinta(DBdata, DBdataTran, ChiaveComponente)
			If Distinta.Chiave <= 0 Then Throw New Exception("er_RecuperaDistinta")

			Dim SQLstring As String
			SQLstring = "UPDATE dt_ordprz_dis"
			SQLstring += " SET PWDATA=CURRENT_TIMESTAMP,"
			SQLstring += " PWUTENTE=?,"
			SQLstring += " PWPROGRAMMA=?,"
			SQLstring += " QUANTITA=" & Math.Round(Quantita, 2).ToString.Replace(",", ".") & ","
			SQLstring += " DATAINIZIOORDINE=" & DataFabbisogno & ","
			SQLstring += " DATASCADENZAIMPEGNO=" & DataFabbisogno & ","
			' A value with fewer than four digits, such as 0, makes Substring throw. The method
			' then logs the error and returns False.
			SQLstring += " ANNOSCADENZA=" & DataFabbisogno.ToString.Substring(0, 4) & ","
			SQLstring += " SETTIMANASCADENZA=" & Utility.WeekOfYear(DataFabbisogno)
			SQLstring += " WHERE CHIAVE=" & ChiaveComponente

			Dim SQLcommand As System.Data.Odbc.OdbcCommand = New System.Data.Odbc.OdbcCommand(SQLstring, DBdata, DBdataTran)
			SQLcommand.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
			SQLcommand.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
			If SQLcommand.ExecuteNonQuery <> 1 Then Throw New Exception("er_ModificaDistitaOrdineProduzione")

			' Only the outstanding part of a line is reserved. Old 50 with 20 picked releases 30,
			' new 80 reserves 60, a net change of +30. The release and the new reservation run in
			' the caller's transaction, so a failure in either rolls back the UPDATE too.
			' Recovery lines reserve no stock, so their reservation is left untouched.
			If Distinta.Quantita <> Quantita AndAlso Not Distinta.Recupero Then
				Dim FunzioniMagazzino As FunzioniMagazzino = New FunzioniMagazzino(Login)

				Dim QtaProdottoOrdine As Decimal = Distinta.Quantita - Distinta.QuantitaPrelevata

                If FunzioniMagazzino.AggiornaGiacenzaProdotto(DBdata, DBdataTran, Distinta.Magazzino, Distinta.CodiceProdotto, -QtaProdottoOrdine, FunzioniMagazzino.TipologiaGiacenza.ImpegnataPerProduzione, False, System.DateTime.Now.ToString("yyyyMMdd")) = False Then Throw New Exception("er_AggiornaGiacenzaProdotto")

				' If the new quantity is below what has already been picked, the amount reserved
				' goes negative. For example, a new quantity of 15 with 20 picked reserves -5.
				Dim QtaProdottoModificatoOrdine As Decimal = Quantita - Distinta.QuantitaPrelevata

                If FunzioniMagazzino.AggiornaGiacenzaProdotto(DBdata, DBdataTran, Distinta.Magazzino, Distinta.CodiceProdotto, QtaProdottoModificatoOrdine, FunzioniMagazzino.TipologiaGiacenza.ImpegnataPerProduzione, False, System.DateTime.Now.ToString("yyyyMMdd")) = False Then Throw New Exception("er_AggiornaGiacenzaProdotto")
			End If

			Return True

		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			Return False
		End Try

	End Function


	''' <summary>
	''' Works like the overload above, but takes the component quantity the caller has already
	''' computed and only flips its sign for recovery lines. It looks up no order or product and
	''' changes no stock.
	''' </summary>
	Public Function ModificaQuantitaComponenteDistitaOrdineProd(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveComponenteDistinta As Integer, ByVal CodiceProdotto As String, ByVal CoefficienteNew As Decimal, ByVal RecuperoNew As Boolean, ByVal FaseNew As String, ByVal MagazzinoNew As String, ByVal ChiaveOrdine As Integer, ByVal QuantitaComponente As Decimal) As Boolean

		Try
			If RecuperoNew Then
				QuantitaComponente = -QuantitaComponente
			End If

			Dim SQLstring As String
			SQLstring = "UPDATE dt_ordprz_dis"
			SQLstring += " SET PWDATA=CURRENT_TIMESTAMP,"
			SQLstring += " PWUTENTE=?,"
			SQLstring += " PWPROGRAMMA=?,"
			SQLstring += " QUANTITA=" & Math.Round(QuantitaComponente, 2).ToString.Replace(",", ".") & ","
			SQLstring += " COEFFICIENTE=" & CoefficienteNew.ToString.Replace(",", ".") & ","
			' RECUPERO is written directly as 1 or 0 here rather than through
			' Utility.Convert_BooleanToInt.
			SQLstring += " RECUPERO=" & If(RecuperoNew, 1, 0) & ","
            SQLstring += " FASEPRODUZIONEASSOCIATA=?,"
			SQLstring += " MAGAZZINO=?"
			SQLstring += " WHERE CHIAVE=" & ChiaveComponenteDistinta

			Dim SQLcommand As System.Data.Odbc.OdbcCommand = New System.Data.Odbc.OdbcCommand(SQLstring, DBdata, DBdataTran)
			SQLcommand.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
			SQLcommand.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
			SQLcommand.Parameters.AddWithValue("@FASEPRODUZIONEASSOCIATA", FaseNew & "")
			SQLcommand.Parameters.AddWithValue("@MAGAZZINO", MagazzinoNew & "")
			If SQLcommand.ExecuteNonQuery <> 1 Then Throw New Exception("er_ModificaComponenteDistitaOrdineProduzione")

			Return True

		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			Return False
		End Try

	End Function


	''' <summary>
	''' Opens two connections: DBdata holds the transaction for the writes, and DBRead is a second
	''' connection without a transaction that is passed on for reads. Both are closed in Finally,
	''' and only a True result is committed.
	''' </summary>
	Public Function EliminaComponenteDistitaOrdineProduzione(ByVal ChiaveDistinta As Integer) As Boolean
		Dim DBdata As System.Data.Odbc.OdbcConnection = New System.Data.Odbc.OdbcConnection
		Dim DBdataTran As System.Data.Odbc.OdbcTransaction = Nothing
		Dim DBRead As Odbc.OdbcConnection = New Odbc.OdbcConnection

		Try
			DBdata.ConnectionString = Login.DBAziendaString
			DBdata.Open()
			DBdataTran = DBdata.BeginTransaction

			DBRead.ConnectionString = Login.DBAziendaString
			DBRead.Open()

			' The overload returns False instead of throwing, so this throw is what makes the
			' rollback run.
			If EliminaComponenteDistitaOrdineProduzione(DBRead, DBdata, DBdataTran, ChiaveDistinta) = False Then Throw New Exception("er_EliminaComponenteDistitaOrdineProduzione")

			DBdataTran.Commit()
			DBdata.Close()
			DBRead.Close()

			Return True

		Catch ex As Exception
			If Not (DBdataTran Is Nothing) Then DBdataTran.Rollback()
			Utility.LogRecord(ex, Login.Utente)
			Return False

		Finally
			If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
			If DBRead.State <> ConnectionState.Closed Then DBRead.Close()
		End Try

	End Function


	''' <summary>
	''' Loads the line by key inside the caller's transaction and fails early if it does not exist.
	''' Otherwise it hands the loaded record to the DistintaOrdine overload and returns that
	''' overload's result unchanged.
	''' </summary>
	Public Function EliminaComponenteDistitaOrdineProduzione(ByRef dbDataRead As Odbc.OdbcConnection, ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveDistinta As Integer) As Boolean
		Try
			Dim Distinta As FunzioniOrdiniProduzione.DistintaOrdine
			Distinta = RecuperaDistinta(DBdata, DBdataTran, ChiaveDistinta)
			If Distinta.Chiave <= 0 Then Throw New Exception("er_RecuperaDistinta")

			Return EliminaComponenteDistitaOrdineProduzione(dbDataRead, DBdata, DBdataTran, Distinta)

		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			Return False
		End Try

	End Function

#End Region


End Class
