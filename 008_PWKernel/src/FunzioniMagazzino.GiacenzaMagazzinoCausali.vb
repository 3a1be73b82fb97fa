' Reads and updates the stock rows kept per warehouse and product, and turns a movement-reason
' data row into a CausaliMovimentoMagazzino structure. Most operations come in overloads. One
' opens its own connection, and for the update also its own transaction. Another takes the
' caller's open connection and an optional transaction, and that is where the SQL runs. Failures
' are logged through Utility.LogRecord and reported as False or Nothing rather than thrown, so
' callers must check the return value.
Imports System.IO
Imports System.Data.Odbc
Imports System.Web
Imports System.Net.Mail
Imports TelnoVan
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniMagazzino

    ''' <summary>
    ''' Standalone update in its own transaction. It commits only when the inner overload returns
    ''' True, and any failure rolls back and returns False.
    ''' </summary>
    Public Function ModificaQuantitaRigaGiacenzaProdotto(Magazzino As String, Prodotto As String, Quantita As Decimal, QuantitaScorta As Decimal, QuantitaTrasportoUscita As Decimal, QuantitaTrasportoIngresso As Decimal, QuantitaInAllestimento As Decimal, QuantitaInLavorazione As Decimal, QuantitaInOrdineAcquisto As Decimal, QuantitaInOrdineContoLavoro As Decimal, QuantitaImpegnataPerContoLavoro As Decimal, QuantitaImpegnataPerProduzione As Decimal, QuantitaImpegnataPerOrdineCliente As Decimal, qtaImpegnataPerProgOrdClie As Decimal, qtaInProgOrdAcquisto As Decimal, qtaImpegnataPerOffVen As Decimal, reorderPoint As Decimal) As Boolean
        Dim myDB As New OdbcConnection
        Dim myTransaction As OdbcTransaction = Nothing
        Try
            myDB.ConnectionString = Me.Login.DBAziendaString
            myDB.Open()
            myTransaction = myDB.BeginTransaction

            ' The inner overload logs and returns False instead of throwing. This Throw is what
            ' sends a failure to the rollback below.
            If (ModificaQuantitaRigaGiacenzaProdotto(myDB, myTransaction, Magazzino, Prodotto, Quantita, QuantitaScorta, QuantitaTrasportoUscita, QuantitaTrasportoIngresso, QuantitaInAllestimento, QuantitaInLavorazione, QuantitaInOrdineAcquisto, QuantitaInOrdineContoLavoro, QuantitaImpegnataPerContoLavoro, QuantitaImpegnataPerProduzione, QuantitaImpegnataPerOrdineCliente, qtaImpegnataPerProgOrdClie, qtaInProgOrdAcquisto, qtaImpegnataPerOffVen, reorderPoint) = False) Then
                Throw New Exception("er_ModificaQuantitaRigaGiacenzaProdotto")
            End If
            myTransaction.Commit()
            myDB.Close()
            Return True
        Catch ex As Exception
            ' myTransaction is still Nothing when Open or BeginTransaction failed, so there is
            ' nothing to roll back.
            If Not myTransaction Is Nothing Then myTransaction.Rollback()
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        Finally
            ' The error path skips the Close above, so the connection is closed here too.
            If myDB.State <> ConnectionState.Closed Then myDB.Close()
        End Try
    End Function
    ''' <summary>
    ''' Overwrites every quantity column of one warehouse and product row with the values given.
    ''' These are new totals, not deltas, so a caller that wants to add must read the row first. It
    ''' runs in the caller's transaction and returns False, after logging, when the row is not
    ''' updated exactly once.
    ''' </summary>
    Public Function ModificaQuantitaRigaGiacenzaProdotto(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, Magazzino As String, Prodotto As String, Quantita As Decimal, QuantitaScorta As Decimal, QuantitaTrasportoUscita As Decimal, QuantitaTrasportoIngresso As Decimal, QuantitaInAllestimento As Decimal, QuantitaInLavorazione As Decimal, QuantitaInOrdineAcquisto As Decimal, QuantitaInOrdineContoLavoro As Decimal, QuantitaImpegnataPerContoLavoro As Decimal, QuantitaImpegnataPerProduzione As Decimal, QuantitaImpegnataPerOrdineCliente As Decimal, qtaImpegnataPerProgOrdClie As Decimal, qtaInProgOrdAcquisto As Decimal, qtaImpegnataPerOffVen As Decimal, reorderPoint As Decimal) As Boolean

        Try
            Dim strSQLSE As String = "UPDATE dt_maga_gia"
            ' The three ? placeholders bind by position, not by name. The parameters added below
            ' must stay in the order PWUTENTE, PWPROGRAMMA, DITTA.
            strSQLSE += " SET PWDATA=CURRENT_TIMESTAMP,"
            strSQLSE += " PWUTENTE=?,"
            strSQLSE += " PWPROGRAMMA=?,"
            ' Each quantity is rounded to 6 decimals, and a comma decimal separator from the
            ' current culture becomes a dot for the SQL literal. For example, 12,5 is written as
            ' 12.5.
            strSQLSE += " QUANTITA=" & Math.Round(Quantita, 6).ToString.Replace(",", ".") & ","
            strSQLSE += " QUANTITATRASPORTOUSCITA=" & Math.Round(QuantitaTrasportoUscita, 6).ToString.Replace(",", ".") & ","
            strSQLSE += " QUANTITATRASPORTOINGRESSO=" & Math.Round(QuantitaTrasportoIngresso, 6).ToString.Replace(",", ".") & ","
            strSQLSE += " QUANTITAINALLESTIMENTO=" & Math.Round(QuantitaInAllestimento, 6).ToString.Replace(",", ".") & ","
            strSQLSE += " QUANTITAINLAVORAZIONE=" & Math.Round(QuantitaInLavorazione, 6).ToString.Replace(",", ".") & ","
            strSQLSE += " QUANTITAINORDINEACQUISTO=" & Math.Round(QuantitaInOrdineAcquisto, 6).ToString.Replace(",", ".") & ","
            strSQLSE += " QUANTITAINORDINECONTOLAVORO=" & Math.Round(QuantitaInOrdineContoLavoro, 6).ToString.Replace(",", ".") & ","
            strSQLSE += " QUANTITAIMPEGNATAPERCONTOLAVORO=" & Math.Round(QuantitaImpegnataPerContoLavoro, 6).ToString.Replace(",", ".") & ","
            strSQLSE += " QUANTITAIMPEGNATAPERPRODUZIONE=" & Math.Round(QuantitaImpegnataPerProduzione, 6).ToString.Replace(",", ".") & ","
            strSQLSE += " QUANTITAIMPEGNATAPERORDINECLIENTE=" & Math.Round(QuantitaImpegnataPerOrdineCliente, 6).ToString.Replace(",", ".") & ","
            strSQLSE += " QUANTITASCORTA=" & Math.Round(QuantitaScorta, 6).ToString.Replace(",", ".") & ","
            strSQLSE += " QTAIMPEGNATAPERPROGORDCLIE=" & Math.Round(qtaImpegnataPerProgOrdClie, 6).ToString.Replace(",", ".") & ","
            strSQLSE += " QTAINPROGORDACQUISTO=" & Math.Round(qtaInProgOrdAcquisto, 6).ToString.Replace(",", ".") & ","
            strSQLSE += " QTAIMPEGNATAPEROFFVEN=" & Math.Round(qtaImpegnataPerOffVen, 6).ToString.Replace(",", ".") & ","
            strSQLSE += " REORDERPOINT =" & Math.Round(reorderPoint, 6).ToString.Replace(",", ".")


            ' DITTA must equal the logged-in company exactly. Unlike the reads in this file, rows
            ' with an empty or null DITTA are not matched here.
            strSQLSE += " WHERE DITTA=?"
            strSQLSE += " AND MAGAZZINO='" & Utility.ValidateString(Magazzino, MatchType.StringaBase) & "'"
            strSQLSE += " AND PRODOTTO='" & Utility.ValidateString(Prodotto, MatchType.StringaBase) & "'"
            Dim command As OdbcCommand = New OdbcCommand(strSQLSE, DBdata, DBdataTran)
            command.Parameters.AddWithValue("@PWUTENTE", Me.Login.Utente & "")
            command.Parameters.AddWithValue("@PWPROGRAMMA", Me.Login.ApplicazioneDelTab & "")
            command.Parameters.AddWithValue("@DITTA", Me.Login.Azienda & "")
            ' Zero rows means no row exists for this warehouse and product, and more than one
            ' means the pair is duplicated. Both count as failure, and the message carries product
            ' and warehouse.
            If (command.ExecuteNonQuery <> 1) Then
                Throw New Exception("er_ModificaQuantitaRigaGiacenzaProdotto_" & Prodotto & "_" & Magazzino)
            End If
            Return True
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection and uses no transaction. It returns Nothing on any error, and the
    ''' error is logged rather than thrown.
    ''' </summary>
    Public Function RecuperaGiacenzaMagazzino(Magazzino As String, Optional valDisp1 As String = Nothing, Optional valDisp2 As String = Nothing, Optional valDisp3 As String = Nothing) As ArrayList
        Dim myDB As New OdbcConnection

        Try
            myDB.ConnectionString = Me.Login.DBAziendaString
            myDB.Open()
            Dim lOutput As ArrayList = RecuperaGiacenzaMagazzino(myDB, Nothing, Magazzino, valDisp1, valDisp2, valDisp3)
            myDB.Close()
            Return lOutput
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        Finally
            If myDB.State <> ConnectionState.Closed Then myDB.Close()
        End Try
    End Function
    ''' <summary>
    ''' Runs the query on the caller's open connection without a transaction.
    ''' </summary>
    Public Function RecuperaGiacenzaMagazzino(ByRef DBdata As OdbcConnection, Magazzino As String, Optional valDisp1 As String = Nothing, Optional valDisp2 As String = Nothing, Optional valDisp3 As String = Nothing) As ArrayList
        Try
            Return RecuperaGiacenzaMagazzino(DBdata, Nothing, Magazzino, valDisp1, valDisp2, valDisp3)
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns one entry per row of vl_maga_gia for the warehouse with QUANTITA above zero. An
    ''' empty list means nothing matched, and Nothing means the query failed.
    ''' </summary>
    Public Function RecuperaGiacenzaMagazzino(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, Magazzino As String, Optional valDisp1 As String = Nothing, Optional valDisp2 As String = Nothing, Optional valDisp3 As String = Nothing) As ArrayList
        Try
            Dim ritorno As New ArrayList

            Dim strSQLSE As String = "SELECT * "

            ' Each non-empty valDisp is placed as written into the select list as an extra
            ' computed column, DISP1 to DISP3. For example, valDisp1 "QUANTITA-QUANTITASCORTA"
            ' adds ",(QUANTITA-QUANTITASCORTA) AS DISP1". A null or empty value adds nothing.
            If valDisp1 IsNot Nothing AndAlso valDisp1 <> "" Then strSQLSE = strSQLSE & ",(" & valDisp1 & ") AS DISP1"

            If valDisp2 IsNot Nothing AndAlso valDisp2 <> "" Then strSQLSE = strSQLSE & ",(" & valDisp2 & ") AS DISP2"

            If valDisp3 IsNot Nothing AndAlso valDisp3 <> "" Then strSQLSE = strSQLSE & ",(" & valDisp3 & ") AS DISP3"

            ' A row with an empty or null DITTA matches any company, as well as rows of the
            ' logged-in company. DITTA is the only ? parameter in this query.
            strSQLSE = strSQLSE & " FROM vl_maga_gia WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?)"
            strSQLSE = strSQLSE & " AND MAGAZZINO='" & Utility.ValidateString(Magazzino, MatchType.StringaBase) & "'"
            strSQLSE += " AND QUANTITA > 0"
            Dim Comando As OdbcCommand = Nothing
            ' The transaction is attached only when one is given. This lets the read see rows
            ' written earlier in the same transaction.
            If (DBdataTran Is Nothing) Then
                Comando = New OdbcCommand(strSQLSE, DBdata)
            Else
                Comando = New OdbcCommand(strSQLSE, DBdata, DBdataTran)
            End If
            Comando.Parameters.AddWithValue("@DITTA", Me.Login.Azienda & "")
            Dim MyDA As New OdbcDataAdapter(Comando)
            Dim MyDT As New DataTable
            MyDA.Fill(MyDT)

            ' The enumerator itself is handed to the mapping function, already positioned on the
            ' current row by MoveNext.
            Dim MyEnum As IEnumerator(Of DataRow)
            MyEnum = MyDT.Rows.GetEnumerator
            While (MyEnum.MoveNext())
                ritorno.Add(RiempiStrutturaGiacenzaProdottoAMagazzino(MyEnum))
            End While
            Return ritorno
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Maps one movement-reason row into a CausaliMovimentoMagazzino. RigheDati is late-bound, so
    ''' it may be a DataRow or an enumerator whose Current is the row. It returns Nothing, after
    ''' logging, when a column is missing or a value cannot be converted.
    ''' </summary>
    Private Function RiempiStrutturaCausaleMovimenoMagazzino(ByVal RigheDati As Object) As CausaliMovimentoMagazzino
        Try
            ' A lone DataRow is wrapped in a one-element array enumerator and advanced once. After
            ' that, RigheDati.Current yields the row, so both input forms share the reads below.
            If TypeOf RigheDati Is DataRow Then RigheDati = {RigheDati}.GetEnumerator() : RigheDati.MoveNext() ' the callers hand over one DataRow
            Dim Ritorno As New CausaliMovimentoMagazzino
            Ritorno.Codice = RigheDati.Current("CODICE")
            Ritorno.Descrizione = RigheDati.Current("DESCRIZIONE")
            Ritorno.TipoCausale = RigheDati.Current("TIPOCAUSALE")
            Ritorno.Segno = RigheDati.Current("SEGNO")
            ' Each flag follows the same pattern. It starts as False and stays False when the
            ' column is null or blank, since & "" turns DBNull into an empty string. Any other
            ' value goes through Boolean.Parse, which accepts only True or False in any case. Text
            ' such as 1 or S throws, and the whole mapping returns Nothing.
            Ritorno.AggiornaDataUltimoMovimento = False
            If (RigheDati.Current("AGGIORNADATAULTIMOMOVIMENTO") & "").Trim <> "" Then
                Ritorno.AggiornaDataUltimoMovimento = Boolean.Parse(RigheDati.Current("AGGIORNADATAULTIMOMOVIMENTO"))
            End If
            Ritorno.NecessitaBolla = False
            If (RigheDati.Current("NECESSITABOLLA") & "").Trim <> "" Then
                Ritorno.NecessitaBolla = Boolean.Parse(RigheDati.Current("NECESSITABOLLA"))
            End If
            Ritorno.NecessitaOrdine = False
            If (RigheDati.Current("NECESSITAORDINE") & "").Trim <> "" Then
                Ritorno.NecessitaOrdine = Boolean.Parse(RigheDati.Current("NECESSITAORDINE"))
            End If
            Ritorno.NecessitaElemento = RigheDati.Current("NECESSITAELEMENTO")
            Ritorno.Utilizzabile = False
            If (RigheDati.Current("UTILIZZABILI") & "").Trim <> "" Then
                Ritorno.Utilizzabile = Boolean.Parse(RigheDati.Current("UTILIZZABILI"))
            End If
            Ritorno.ControlloCoerenzaQuantita = False
            If (RigheDati.Current("CONTROLLOCOERENZAQUANTITA") & "").Trim <> "" Then
                Ritorno.ControlloCoerenzaQuantita = Boolean.Parse(RigheDati.Current("CONTROLLOCOERENZAQUANTITA"))
            End If
            Ritorno.MovimentoContabile = False
            If (RigheDati.Current("MOVIMENTOCONTABILE") & "").Trim <> "" Then
                Ritorno.MovimentoContabile = Boolean.Parse(RigheDati.Current("MOVIMENTOCONTABILE"))
            End If
            Ritorno.Valorizzazione = False
            If (RigheDati.Current("VALORIZZAZIONE") & "").Trim <> "" Then
                Ritorno.Valorizzazione = Boolean.Parse(RigheDati.Current("VALORIZZAZIONE"))
            End If
            ' The Agg fields are kept as text, and & "" stores a null column as an empty string
            ' instead of failing.
            Ritorno.AggQuantita = RigheDati.Current("AGGQUANTITA") & ""
            Ritorno.AggQuantitaTrasportoInUscita = RigheDati.Current("AGGQUANTITATRASPORTOINUSCITA") & ""
            Ritorno.AggQuantitaTrasportoInIngresso = RigheDati.Current("AGGQUANTITATRASPORTOININGRESSO") & ""
            Ritorno.AggQuantitaInAllestimento = RigheDati.Current("AGGQUANTITAINALLESTIMENTO") & ""
            Ritorno.AggQuantitaInLavorazione = RigheDati.Current("AGGQUANTITAINLAVORAZIONE") & ""
            Ritorno.AggQuantitaInOrdineAcquisto = RigheDati.Current("AGGQUANTITAINORDINEACQUISTO") & ""
            Ritorno.AggQuantitaInOrdineContoLavoro = RigheDati.Current("AGGQUANTITAINORDINECONTOLAVORO") & ""
            Ritorno.AggQuantitaImpegnataPerContoLavoro = RigheDati.Current("AGGQUANTITAIMPEGNATAPERCONTOLAVORO") & ""
            Ritorno.AggQuantitaImpegnataPerProduzione = RigheDati.Current("AGGQUANTITAIMPEGNATAPERPRODUZIONE") & ""
            Ritorno.AggQuantitaImpegnataPerOrdineCliente = RigheDati.Current("AGGQUANTITAIMPEGNATAPERORDINECLIENTE") & ""
            Ritorno.AggMovimentiDisponibili = RigheDati.Current("AGGMOVIMENTIDISPONIBILI") & ""
            Ritorno.CausaleCollegata = RigheDati.Current("CAUSALECOLLEGATA") & ""
            Ritorno.AggLottoCollaudo = RigheDati.Current("AGGLOTTOCOLLAUDO") & ""
            Ritorno.AggLottoDisponibile = RigheDati.Current("AGGLOTTODISPONIBILE") & ""
            Ritorno.AggLottoUtilizzata = RigheDati.Current("AGGLOTTOUTILIZZATA") & ""
            Ritorno.AggDistintaProduzioneQtaPrelevata = RigheDati.Current("AGGDISTINTAPRODUZIONEQTAPRELEVATA") & ""
            Ritorno.AggDistintaContoLavoroQtaUtilizzata = RigheDati.Current("AGGDISTINTACONTOLAVOROQTAUTILIZZATA") & ""
            Ritorno.AggImballiVenditaQtaUtilizzata = RigheDati.Current("AGGIMBALLIVENDITAQTAUTILIZZATA") & ""
            Ritorno.AggImballiProduzioneQtaUtilizzata = RigheDati.Current("AGGIMBALLIPRODUZIONEQTAUTILIZZATA") & ""
            Ritorno.NaturaTransazione = RigheDati.Current("NATURATRANSAZIONE")
            Ritorno.CondizioneConsegna = RigheDati.Current("CONDIZIONECONSEGNA")
            Ritorno.CambioCodice = RigheDati.Current("CAMBIOCODICE")
            Return Ritorno
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection and uses no transaction. It returns Nothing on any error, and the
    ''' error is logged rather than thrown.
    ''' </summary>
    Public Function RecuperaInformazioniCausaliMovimentoMagazzino(CodiceCausale As String) As CausaliMovimentoMagazzino
        Dim myDB As New OdbcConnection
        Try
            myDB.ConnectionString = Me.Login.DBAziendaString
            myDB.Open()
            Dim lOutput As CausaliMovimentoMagazzino = RecuperaInformazioniCausaliMovimentoMagazzino(myDB, Nothing, CodiceCausale)
            myDB.Close()
            Return lOutput
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        Finally
            If myDB.State <> ConnectionState.Closed Then myDB.Close()
        End Try
    End Function
    ''' <summary>
    ''' Runs the lookup on the caller's open connection, passing Nothing as the transaction.
    ''' </summary>
    Public Function RecuperaInformazioniCausaliMovimentoMagazzino(ByRef DBdata As OdbcConnection, CodiceCausale As String) As CausaliMovimentoMagazzino
        Try
            Return RecuperaInformazioniCausaliMovimentoMagazzino(DBdata, Nothing, CodiceCausale)
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function

End Class
