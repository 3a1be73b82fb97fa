' Loads production plant records from the an_prz_impianti table over ODBC and maps each row into
' an ImpiantoProduzione object. Each lookup comes in three overloads. One opens and closes its own
' connection from Login.DBAziendaString, one takes an open connection, and one also takes an
' optional transaction; the first two pass Nothing for whatever they lack and hand off to the full
' one. Every query keeps only rows whose DITTA is null, empty or equal to Login.Azienda. The line
' lookups match a code inside the comma-separated LINEAPRODUZIONE list, and the department lookup
' first gets its lines from RecuperaLineeProdDaReparto. Failures are logged with Utility.LogRecord
' and returned as Nothing.
Imports OdbcClient = System.Data.Odbc
Imports PWKernel.FunzioniTabelle.TabellaCausaliMovimento
Imports PWKernel.FunzioniAnagrafiche.TabellaAnagraficaTerzista
Imports PWKernel.FunzioniTabelle.TabellaUnitaMisura
Imports PWKernel.FunzioniAnagrafiche.UnitàDimensionaleRicetta
Imports PWKernel.FunzioniAnagrafiche

Partial Public Class FunzioniAnagrafiche

#Region "Funzioni e procedure anagrafica Impianto di Produzione"

    ''' <summary>
    ''' Reads the row at the enumerator's current position, so the caller must already have called
    ''' MoveNext and got True. Any column that is missing or cannot be converted sends control to
    ''' the Catch. The whole plant is then dropped and Nothing is returned, not a partly filled
    ''' object.
    ''' </summary>
    Private Function RiempiStrutturaImpiantoProduzione(ByVal RigheDati As IEnumerator) As ImpiantoProduzione
        Try
            Dim ImpiantoProduzione_ As ImpiantoProduzione = New ImpiantoProduzione

            ImpiantoProduzione_.Stato = RigheDati.Current("STATO")
            ImpiantoProduzione_.Codice = RigheDati.Current("CODICE")
            ImpiantoProduzione_.Descrizione = RigheDati.Current("DESCRIZIONE")
            ' Concatenating with "" turns a DBNull into an empty string before ToString and Trim.
            ' Only "I" and "E" are recognised, and any other value, including empty, falls back to
            ' Interno.
            Select Case (RigheDati.Current("TIPOIMPIANTO") & "").ToString.Trim
                Case "I"
                    ImpiantoProduzione_.TipoImpianto = FunzioniAnagrafiche.TipoImpiantoProduzione.Interno
                Case "E"
                    ImpiantoProduzione_.TipoImpianto = FunzioniAnagrafiche.TipoImpiantoProduzione.Esterno
                Case Else
                    ImpiantoProduzione_.TipoImpianto = FunzioniAnagrafiche.TipoImpiantoProduzione.Interno
            End Select
            ImpiantoProduzione_.LineaProduzione = RigheDati.Current("LINEAPRODUZIONE")
            ImpiantoProduzione_.FaseAssegnata = RigheDati.Current("FASEASSEGNATA")
            ImpiantoProduzione_.CodicePistola = RigheDati.Current("CODICEPISTOLA")
            ImpiantoProduzione_.CostoOrarioMacchina = RigheDati.Current("COSTOORARIOMACCHINA")
            ImpiantoProduzione_.CostoOrarioManodopera = RigheDati.Current("COSTOORARIOMANODOPERA")
            ImpiantoProduzione_.CostoOrarioAttrezzaggio = RigheDati.Current("COSTOORARIOATTREZZAGGIO")

            ' Each of these three flags defaults to False, so a null or blank column gives False
            ' without parsing. Non-blank text must be "True" or "False" for Boolean.Parse, which
            ' ignores case. A value such as "1" throws FormatException and makes the whole row map
            ' to Nothing.
            ImpiantoProduzione_.SpecificaDipendenti = False
            If (RigheDati.Current("SPECIFICADIPENDENTI") & "").trim <> "" Then ImpiantoProduzione_.SpecificaDipendenti = Boolean.Parse(RigheDati.Current("SPECIFICADIPENDENTI") & "")
            ImpiantoProduzione_.Controllo = False
            If (RigheDati.Current("CONTROLLO") & "").trim <> "" Then ImpiantoProduzione_.Controllo = Boolean.Parse(RigheDati.Current("CONTROLLO") & "")
            ImpiantoProduzione_.SommaOrdini = False
            If (RigheDati.Current("SOMMAORDINI") & "").trim <> "" Then ImpiantoProduzione_.SommaOrdini = Boolean.Parse(RigheDati.Current("SOMMAORDINI") & "")

            ImpiantoProduzione_.PezziOra = RigheDati.Current("PEZZIORA")
            ImpiantoProduzione_.NumeroOperai = RigheDati.Current("NUMEROOPERAI")
            ImpiantoProduzione_.TolleranzaQuantitaVersamento = RigheDati.Current("TOLLERANZAQUANTITAVERSAMENTO")
            ImpiantoProduzione_.NumeroMacchine = RigheDati.Current("NUMEROMACCHINE")

            ImpiantoProduzione_.Reparto = RigheDati.Current("REPARTO") '@ 3.8.0
            ImpiantoProduzione_.CodMagazzino = RigheDati.Current("CODMAGA") '@ 3.9.0
            ImpiantoProduzione_.costoFisso = CType(RigheDati.Current("COSTOFISSO"), tipoValCostoProd) '@ 4.0.0
            ' Unlike the flags above, these columns go through CBool and CType with no blank-value
            ' default. A DBNull in any of them throws, and the mapping returns Nothing. For
            ' numeric columns, CBool gives False for 0 and True for any other number.
            ImpiantoProduzione_.VersAuto = CBool(RigheDati.Current("VERSAUTO")) '@ 4.1.0
            ImpiantoProduzione_.AbilitaMES = CBool(RigheDati.Current("ABILITAMES")) '@ 4.1.0
            ImpiantoProduzione_.AutoQueue = CBool(RigheDati.Current("AUTOQUEUE")) '@ 4.1.0
            ImpiantoProduzione_.PesoMassimo = CType(RigheDati.Current("PESOMASSIMO"), Decimal) '@ 4.2.0
            ImpiantoProduzione_.MinRilevazioneDefault = CType(RigheDati.Current("MINRILEVAZIONEDEFAULT"), Decimal) '@ 4.9.5
            ImpiantoProduzione_.VersaAZero = CBool(RigheDati.Current("VERSAAZERO")) '@ 5.1.0
            ImpiantoProduzione_.Sede = CType(RigheDati.Current("SEDE"), String) '@ 5.2.2
            ImpiantoProduzione_.ModalitaVersamento = CType(RigheDati.Current("MODALITAVERSAMENTO"), ModalitaVersamento) '@ 5.0.1

            Return ImpiantoProduzione_
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Owns its connection for the duration of one lookup. The Finally closes it when an exception
    ''' was thrown after Open, because the explicit Close is then skipped.
    ''' </summary>
    Public Function RecuperaImpiantoProduzione(ByVal Codice As String) As ImpiantoProduzione
        Dim DBdata As New OdbcClient.OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            ' Passes Nothing as the transaction, so the command runs outside any transaction.
            Dim Impianto As ImpiantoProduzione = RecuperaImpiantoProduzione(DBdata, Nothing, Codice)

            DBdata.Close()

            Return Impianto
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try

    End Function
    ''' <summary>
    ''' The caller owns the connection and must have it open. This overload neither opens nor closes
    ''' it.
    ''' </summary>
    Public Function RecuperaImpiantoProduzione(ByRef DBdata As OdbcClient.OdbcConnection, ByVal Codice As String) As ImpiantoProduzione
        Try
            Return RecuperaImpiantoProduzione(DBdata, Nothing, Codice)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Core lookup by plant code. It runs inside DBTran when one is given, so it can see rows
    ''' written earlier in the same transaction.
    ''' </summary>
    Public Function RecuperaImpiantoProduzione(ByRef DBdata As OdbcClient.OdbcConnection,
                                             ByRef DBTran As OdbcClient.OdbcTransaction,
                                             ByVal Codice As String) As ImpiantoProduzione
        Try
            Dim RigaImpiantoProduzione As ImpiantoProduzione = Nothing

            ' DITTA is bound as a parameter. The plant code is placed in the SQL as a quoted
            ' literal after Utility.ValidateString processes it.
            Dim from As String = "SELECT * FROM an_prz_impianti " &
                                    "WHERE (DITTA IS NULL OR DITTA = '' OR DITTA=?)"
            from += " AND CODICE='" + Utility.ValidateString(Codice & "", TelnoVan.TelnoVan.MatchType.StringaSecca) + "'"
            Dim COMM As OdbcClient.OdbcCommand = Nothing
            If DBTran IsNot Nothing Then
                COMM = New OdbcClient.OdbcCommand(from, DBdata, DBTran)
            Else
                COMM = New OdbcClient.OdbcCommand(from, DBdata)
            End If
            ' ODBC binds parameters by the position of each ? marker, not by name. Any new
            ' parameter must be added in the same order its ? appears in the text.
            COMM.Parameters.AddWithValue("DITTA", Login.Azienda & "")

            Dim DataAdapter As New OdbcClient.OdbcDataAdapter(COMM)
            Dim DataTable_ As New DataTable
            DataAdapter.Fill(DataTable_)
            Dim RigheDati As IEnumerator = DataTable_.Rows.GetEnumerator
            ' Each matching row overwrites the previous result, so the last row returned wins.
            ' With no ORDER BY that row is not fixed, for example when both a company-specific row
            ' and a blank-DITTA row share the code. No rows leaves the result as Nothing.
            While RigheDati.MoveNext
                RigaImpiantoProduzione = RiempiStrutturaImpiantoProduzione(RigheDati)
            End While
            Return RigaImpiantoProduzione
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Same connection handling as RecuperaImpiantoProduzione, but the lookup is by gun code.
    ''' </summary>
    Public Function RecuperaImpiantoProduzioneDaCodicePistola(ByVal CodicePistola As String) As ImpiantoProduzione
        Dim DBdata As New OdbcClient.OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim Impianto As ImpiantoProduzione = RecuperaImpiantoProduzioneDaCodicePistola(DBdata, Nothing, CodicePistola)

            DBdata.Close()

            Return Impianto
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try

    End Function
    Public Function RecuperaImpiantoProduzioneDaCodicePistola(ByRef DBdata As OdbcClient.OdbcConnection, ByVal CodicePistola As String) As ImpiantoProduzione
        Try
            Return RecuperaImpiantoProduzioneDaCodicePistola(DBdata, Nothing, CodicePistola)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Core lookup by CODICEPISTOLA. The gun code is embedded in the SQL the same way as the plant
    ''' code in RecuperaImpiantoProduzione.
    ''' </summary>
    Public Function RecuperaImpiantoProduzioneDaCodicePistola(ByRef DBdata As OdbcClient.OdbcConnection,
                                             ByRef DBTran As OdbcClient.OdbcTransaction,
                                             ByVal CodicePistola As String) As ImpiantoProduzione
        Try
            Dim RigaImpiantoProduzione As ImpiantoProduzione = Nothing

            Dim from As String = "SELECT * FROM an_prz_impianti " &
                                    "WHERE (DITTA IS NULL OR DITTA = '' OR DITTA=?)"
            from += " AND CODICEPISTOLA='" + Utility.ValidateString(CodicePistola & "", TelnoVan.TelnoVan.MatchType.StringaSecca) + "'"
            Dim COMM As OdbcClient.OdbcCommand = Nothing
            If DBTran IsNot Nothing Then
                COMM = New OdbcClient.OdbcCommand(from, DBdata, DBTran)
            Else
                COMM = New OdbcClient.OdbcCommand(from, DBdata)
            End If
            COMM.Parameters.AddWithValue("DITTA", Login.Azienda & "")

            Dim DataAdapter As New OdbcClient.OdbcDataAdapter(COMM)
            Dim DataTable_ As New DataTable
            DataAdapter.Fill(DataTable_)
            Dim RigheDati As IEnumerator = DataTable_.Rows.GetEnumerator
            ' As in the lookup by code, several plants sharing a gun code collapse to whichever
            ' row comes last.
            While RigheDati.MoveNext
                RigaImpiantoProduzione = RiempiStrutturaImpiantoProduzione(RigheDati)
            End While
            Return RigaImpiantoProduzione
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns the codes of every plant attached to the line as one comma-separated string. It
    ''' returns Nothing if the lookup fails.
    ''' </summary>
    Public Function RecuperaCodiceImpiantoDaLineaProduzione(ByVal CodiceLineaProduzione As String) As String
        Dim DBdata As New OdbcClient.OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim CodiceImpianto As String = RecuperaCodiceImpiantoDaLineaProduzione(DBdata, Nothing, CodiceLineaProduzione)

            DBdata.Close()

            Return CodiceImpianto
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try

    End Function
    Public Function RecuperaCodiceImpiantoDaLineaProduzione(ByRef DBdata As OdbcClient.OdbcConnection,
                                                            ByVal CodiceLineaProduzione As String) As String
        Try
            Return RecuperaCodiceImpiantoDaLineaProduzione(DBdata, Nothing, CodiceLineaProduzione)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Core line-to-plant query. It returns "" when no plant lists the line.
    ''' </summary>
    Public Function RecuperaCodiceImpiantoDaLineaProduzione(ByRef DBdata As OdbcClient.OdbcConnection,
                                                            ByRef DBTran As OdbcClient.OdbcTransaction,
                                                            ByVal CodiceLineaProduzione As String) As String
        Try
            Dim CodiciImpianti As String = ""

            Dim from As String = "SELECT CODICE FROM an_prz_impianti " &
                                    "WHERE (DITTA IS NULL OR DITTA = '' OR DITTA=?)"
            from += " AND concat(',',LINEAPRODUZIONE,',') LIKE concat('%,',?,',%')"
            Dim COMM As OdbcClient.OdbcCommand = Nothing
            If DBTran IsNot Nothing Then
                COMM = New OdbcClient.OdbcCommand(from, DBdata, DBTran)
            Else
                COMM = New OdbcClient.OdbcCommand(from, DBdata)
            End If
            COMM.Parameters.AddWithValue("DITTA", Login.Azienda & "")
            COMM.Parameters.AddWithValue("LINEAPRODUZIONE", CodiceLineaProduzione & "")

            Dim DataAdapter As New OdbcClient.OdbcDataAdapter(COMM)
            Dim DataTable_ As New DataTable
            DataAdapter.Fill(DataTable_)
            Dim RigheDati As IEnumerator = DataTable_.Rows.GetEnumerator
            While RigheDati.MoveNext
                ' Builds a string such as "P1,P2," that the next step cuts down. A DBNull code
                ' adds only its comma, and codes are not trimmed, so padding inside the list is
                ' kept.
                CodiciImpianti &= RigheDati.Current("CODICE") & ","
            End While
            ' TrimEnd removes every trailing comma, then Trim removes outer spaces. For rows P1
            ' and P2 this gives "P1,P2".
            If (CodiciImpianti & "").EndsWith(",") Then CodiciImpianti = (CodiciImpianti & "").TrimEnd(",").Trim

            Return CodiciImpianti
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns full ImpiantoProduzione objects for the line rather than just codes. This wrapper
    ''' manages its own connection.
    ''' </summary>
    Public Function RecuperaListaImpiantiDaLineaProduzione(ByVal CodiceLineaProduzione As String) As ArrayList
        Dim DBdata As New OdbcClient.OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim ListaImpianti As ArrayList = RecuperaListaImpiantiDaLineaProduzione(DBdata, Nothing, CodiceLineaProduzione)

            DBdata.Close()

            Return ListaImpianti
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try

    End Function
    Public Function RecuperaListaImpiantiDaLineaProduzione(ByRef DBdata As OdbcClient.OdbcConnection,
                                                            ByVal CodiceLineaProduzione As String) As ArrayList
        Try
            Return RecuperaListaImpiantiDaLineaProduzione(DBdata, Nothing, CodiceLineaProduzione)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Runs one query for the codes and then one more full lookup per code. An empty ArrayList
    ''' means no plant lists the line.
    ''' </summary>
    Public Function RecuperaListaImpiantiDaLineaProduzione(ByRef DBdata As OdbcClient.OdbcConnection,
                                                            ByRef DBTran As OdbcClient.OdbcTransaction,
                                                            ByVal CodiceLineaProduzione As String) As ArrayList
        Try
            Dim ListaImpianti As New ArrayList

            Dim ImpiantoProduzione_ As New ImpiantoProduzione

            Dim from As String = "SELECT CODICE FROM an_prz_impianti " &
                                    "WHERE (DITTA IS NULL OR DITTA = '' OR DITTA=?)"
            from += " AND concat(',',LINEAPRODUZIONE,',') LIKE concat('%,',?,',%')"
            Dim COMM As OdbcClient.OdbcCommand = Nothing
            If DBTran IsNot Nothing Then
                COMM = New OdbcClient.OdbcCommand(from, DBdata, DBTran)
            Else
                COMM = New OdbcClient.OdbcCommand(from, DBdata)
            End If
            COMM.Parameters.AddWithValue("DITTA", Login.Azienda & "")
            COMM.Parameters.AddWithValue("LINEAPRODUZIONE", CodiceLineaProduzione & "")

            Dim DataAdapter As New OdbcClient.OdbcDataAdapter(COMM)
            Dim DataTable_ As New DataTable
            DataAdapter.Fill(DataTable_)
            Dim RigheDati As IEnumerator = DataTable_.Rows.GetEnumerator
            While RigheDati.MoveNext
                ' Reuses the same connection and transaction, so each nested lookup sees the same
                ' uncommitted data. A plant whose lookup fails is still added, as a Nothing
                ' element, so callers must check each item.
                ListaImpianti.Add(RecuperaImpiantoProduzione(DBdata, DBTran, (RigheDati.Current("CODICE") & "").trim))
            End While
            Return ListaImpianti
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Gathers the plants of every production line that belongs to the department. This wrapper
    ''' manages its own connection.
    ''' </summary>
    Public Function RecuperaListaImpiantiDaReparto(ByVal CodiceReparto As String) As ArrayList
        Dim DBdata As New OdbcClient.OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim ListaImpianti As ArrayList = RecuperaListaImpiantiDaReparto(DBdata, Nothing, CodiceReparto)

            DBdata.Close()

            Return ListaImpianti
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try

    End Function
    Public Function RecuperaListaImpiantiDaReparto(ByRef DBdata As OdbcClient.OdbcConnection, ByVal CodiceReparto As String) As ArrayList
        Try
            Return RecuperaListaImpiantiDaReparto(DBdata, Nothing, CodiceReparto)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' If RecuperaLineeProdDaReparto returns Nothing, the For Each throws, and the Catch turns that
    ''' into a Nothing result rather than an empty list.
    ''' </summary>
    Public Function RecuperaListaImpiantiDaReparto(ByRef DBdata As OdbcClient.OdbcConnection, ByRef DBTran As OdbcClient.OdbcTransaction, ByVal CodiceReparto As String) As ArrayList
        Try
            Dim ListaImpianti As New ArrayList
            ' Holds the trimmed codes already added, because one plant can list several lines of
            ' the same department. For example, a plant with "L1,L2", where both lines belong to
            ' the department, is added while L1 is processed and skipped for L2. The result keeps
            ' line order, then row order within each line.
            Dim CodiciAggiunti As New ArrayList
            Dim ImpiantoProduzione_ As New ImpiantoProduzione

            Dim ListaLineeProd As ArrayList = RecuperaLineeProdDaReparto(DBdata, DBTran, CodiceReparto)

            For Each LineaProduzione_ As LineaProduzione In ListaLineeProd
                ' The query and command are rebuilt for every line, with the current line's code
                ' bound to the second ? marker.
                Dim from As String = "SELECT CODICE FROM an_prz_impianti " &
                                        "WHERE (DITTA IS NULL OR DITTA = '' OR DITTA=?)"
                from += " AND concat(',',LINEAPRODUZIONE,',') LIKE concat('%,',?,',%')"
                Dim COMM As OdbcClient.OdbcCommand = Nothing
                If DBTran IsNot Nothing Then
                    COMM = New OdbcClient.OdbcCommand(from, DBdata, DBTran)
                Else
                    COMM = New OdbcClient.OdbcCommand(from, DBdata)
                End If
                COMM.Parameters.AddWithValue("DITTA", Login.Azienda & "")
                COMM.Parameters.AddWithValue("LINEAPRODUZIONE", LineaProduzione_.Codice & "")

                Dim DataAdapter As New OdbcClient.OdbcDataAdapter(COMM)
                Dim DataTable_ As New DataTable
                DataAdapter.Fill(DataTable_)
                Dim RigheDati As IEnumerator = DataTable_.Rows.GetEnumerator
                While RigheDati.MoveNext
                    If Not CodiciAggiunti.Contains((RigheDati.Current("CODICE") & "").trim) Then
                        CodiciAggiunti.Add((RigheDati.Current("CODICE") & "").trim)
                        ' Each unseen code costs an extra round trip through
                        ' RecuperaImpiantoProduzione on the shared connection and transaction. As
                        ' with the line lookup, a failed load is stored as Nothing.
                        ListaImpianti.Add(RecuperaImpiantoProduzione(DBdata, DBTran, (RigheDati.Current("CODICE") & "").trim))
                    End If
                End While
            Next

            Return ListaImpianti
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#End Region

End Class
