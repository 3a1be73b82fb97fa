' Reads, inserts and deletes the accounting rows tied to a supplier invoice key (KFATTURA): the
' CESPITERIF/CONTROPARTITA rows in dt_fatfor_cesp, the CoGe rows in dt_fatfor_coge, the tax rows
' in dt_fatfor_coim, and, for reading, the CoAn rows. Most public operations form overload chains.
' The version without a connection opens one from Login.DBAziendaString, the connection-only
' version passes Nothing as the transaction, and the transaction version does the work. The
' private RiempiStruttura helpers turn the current DataRow of an enumerator into a typed object by
' column name. Failures are logged through Utility.LogRecord and returned as Nothing, False or -1
' instead of being thrown, so every caller must check the result.
Imports System.Data.Odbc

Partial Public Class FunzioniFattureFornitore

#Region "Cespiti"
   ''' <summary>
   ''' Inserimento Dati Cespiti
   ''' </summary>
   ''' <param name="ControPartita">Conto che esegue il Cespite</param>
   ''' <param name="CespiteRif">Conto del Cespite</param>
   ''' <param name="Qta">Quantità Utilizzata()</param>
   ''' <param name="Importo">Importo (Utilizzo più Recente)</param>
   ''' <returns>Chiave del record inserito, -1 se errore</returns>
   Private Function calcDatiCespFatFor_insertDati(ByRef DBdata As OdbcConnection _
                                                   , ByRef DBdataTran As OdbcTransaction _
                                                   , ByVal kFattura As Integer _
                                                   , ByVal ControPartita As String _
                                                   , ByVal CespiteRif As String _
                                                   , ByVal Qta As Decimal _
                                                   , ByVal Importo As Decimal _
                                                   , ByVal CostoAgg As Boolean _
                                                   ) As Integer
      ' Any exception is logged and turns into -1, including an insert that affects a row count
      ' other than 1. A lookup that finds no key returns 0, so callers should treat any value
      ' below 1 as "no key".
      Try
         Dim WRK_String As String
         'PREPARAZIONE DATI
         WRK_String = "INSERT INTO dt_fatfor_cesp (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,"
         WRK_String = WRK_String & "KFATTURA,CONTROPARTITA,CESPITERIF,QTA,IMPORTO,COSTOAGG)"
         ' The three ? placeholders are bound by position, not by name, because ODBC ignores the
         ' names given to AddWithValue. The parameters added below must stay in the order
         ' USERINUSE, PWUTENTE, PWPROGRAMMA. INUSE is written as 0 and PRGINUSE as an empty
         ' string.
         WRK_String = WRK_String & " VALUES(0,?,'',"
         WRK_String = WRK_String & "CURRENT_TIMESTAMP,?,?,"
         ' The company code is escaped with Utility.ValidateString and written inline rather than
         ' bound. STATO is written as an empty string.
         WRK_String = WRK_String & "'" & Utility.ValidateString(Login.Azienda, TelnoVan.TelnoVan.MatchType.ConCaratteriPericolFullEscape) & "','',"
         ' The key is computed inside the insert itself. On an empty table MAX gives NULL, so
         ' COALESCE yields 1. If the highest CHIAVE is 41, the new row gets 42.
         WRK_String = WRK_String & "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_fatfor_cesp AS NEWK),"
         WRK_String = WRK_String & kFattura & ","
         WRK_String = WRK_String & "'" & Utility.ValidateString(ControPartita, TelnoVan.TelnoVan.MatchType.ConCaratteriPericolFullEscape) & "',"
         WRK_String = WRK_String & "'" & Utility.ValidateString(CespiteRif, TelnoVan.TelnoVan.MatchType.ConCaratteriPericolFullEscape) & "',"
         ' Each decimal is rounded, and any comma is then turned into a dot, so the SQL literal
         ' does not depend on the thread culture: under an Italian culture 1,5 becomes 1.5. Qta
         ' keeps six decimals and Importo keeps two. Math.Round defaults to rounding half to even,
         ' so an Importo of 12.345 is written as 12.34 and one of 12.355 as 12.36.
         WRK_String = WRK_String & Math.Round(Qta, 6).ToString.Replace(",", ".") & ","
         WRK_String = WRK_String & Math.Round(Importo, 2).ToString.Replace(",", ".") & " ,"
         ' COSTOAGG is stored as the integer that Utility.Convert_BooleanToInt gives for the flag.
         WRK_String = WRK_String & Utility.Convert_BooleanToInt(CostoAgg) & ")"

         Dim MyCommand = New OdbcCommand(WRK_String, DBdata, DBdataTran)
         ' Appending "" turns a Nothing login value into an empty string, so each placeholder
         ' always gets a value.
         MyCommand.Parameters.AddWithValue("USERINUSE", Login.SessionID & "")
         MyCommand.Parameters.AddWithValue("PWUTENTE", Login.Utente & "")
         MyCommand.Parameters.AddWithValue("PWPROGRAMMA", Login.ApplicazioneDelTab & "")

         ' Exactly one inserted row counts as success. Any other count goes to the Catch and the
         ' function returns -1.
         If MyCommand.ExecuteNonQuery <> 1 Then
            Throw New Exception("er_insert_dt_fatfor_cesp")
         End If

         Dim ChiaveFinale As Integer = 0
         ' The new key is read back as the highest CHIAVE among the rows that carry this session's
         ' USERINUSE. The query runs on the same transaction, so it sees the insert that has not
         ' been committed yet.
         WRK_String = "SELECT MAX(CHIAVE) FROM dt_fatfor_cesp WHERE USERINUSE=?"
         MyCommand = New OdbcCommand(WRK_String, DBdata, DBdataTran)
         MyCommand.Parameters.AddWithValue("USERINUSE", Login.SessionID & "")
         ' Appending "" turns a Nothing or DBNull result into an empty string, which leaves
         ' ChiaveFinale at 0.
         Dim WRK_Chiave As String = MyCommand.ExecuteScalar() & ""
         If WRK_Chiave <> "" Then
            ChiaveFinale = Integer.Parse(WRK_Chiave)
         End If

         Return ChiaveFinale
      Catch ex As Exception
         Utility.LogRecord(ex, Login.Utente)
         Return -1
      End Try
   End Function

#End Region

#Region "CoGe"
   ''' <summary>
   ''' Copies the enumerator's current DataRow into a new CoGeFattura, reading each column by name
   ''' through late binding. The caller must already have called MoveNext. A missing column, or a
   ''' value the property cannot hold, throws; the error is logged and the function returns Nothing.
   ''' </summary>
   Private Function RiempiStrutturaCoGeFattura(ByVal RigheDati As IEnumerator) As CoGeFattura
      Try
         Dim WCoGeFattura As New CoGeFattura
         With WCoGeFattura
            .Chiave = RigheDati.Current("CHIAVE")
            .KFattura = RigheDati.Current("KFATTURA")
            .ContoClie = RigheDati.Current("CONTOCLIE")
            .Contropartita = RigheDati.Current("CONTROPARTITA")
            .Importo = RigheDati.Current("IMPORTO")
            .Imposta = RigheDati.Current("IMPOSTA")
            .CodIva = RigheDati.Current("CODIVA")
            .ContoIva = RigheDati.Current("CONTOIVA")
            .Omaggio = RigheDati.Current("OMAGGIO")
            .ImportoVa = RigheDati.Current("IMPORTOVA")
            .ImpostaVA = RigheDati.Current("IMPOSTAVA")
            .StornoAcc = RigheDati.Current("STORNOACC")
         End With
         Return WCoGeFattura
      Catch ex As Exception
         Utility.LogRecord(ex, Login.Utente)
         Return Nothing
      End Try
   End Function
   ''' <summary>
   ''' Copies a tax row, as read from dt_fatfor_coim by RecuperaListaCoGeImposteFat, into a
   ''' CoGeImposteFat. A mapping error is handled the same way: it is logged and the function
   ''' returns Nothing.
   ''' </summary>
   Private Function RiempiStrutturaCoGeImposteFat(ByVal RigheDati As IEnumerator) As CoGeImposteFat
      Try
         Dim WCoGeImposteFat As New CoGeImposteFat
         With WCoGeImposteFat
            .Chiave = RigheDati.Current("CHIAVE")
            .KFattura = RigheDati.Current("KFATTURA")
            .CodIva = RigheDati.Current("CODIVA")
            .Importo = RigheDati.Current("IMPORTO")
            .Imposta = RigheDati.Current("IMPOSTA")
            .ContoIva = RigheDati.Current("CONTOIVA")
            .ImportoVa = RigheDati.Current("IMPORTOVA")
            .ImpostaVA = RigheDati.Current("IMPOSTAVA")
            .StornoAcc = RigheDati.Current("STORNOACC")
         End With
         Return WCoGeImposteFat
      Catch ex As Exception
         Utility.LogRecord(ex, Login.Utente)
         Return Nothing
      End Try
   End Function
   ''' <summary>
   ''' Reads only the five amount and VAT columns and no keys. Any result set that has IMPORTO,
   ''' IMPOSTA, CODIVA, IMPORTOVA and IMPOSTAVA can therefore feed it.
   ''' </summary>
   Private Function RiempiStrutturaContropartita(ByVal RigheDati As IEnumerator) As Contropartita
      Try
         Dim WContropartita As New Contropartita
         With WContropartita
            .Importo = RigheDati.Current("IMPORTO")
            .Imposta = RigheDati.Current("IMPOSTA")
            .CodIva = RigheDati.Current("CODIVA")
            .ImportoVa = RigheDati.Current("IMPORTOVA")
            .ImpostaVA = RigheDati.Current("IMPOSTAVA")
         End With
         Return WContropartita
      Catch ex As Exception
         Utility.LogRecord(ex, Login.Utente)
         Return Nothing
      End Try
   End Function

   ''' <summary>
   ''' Ritorna i dati di una riga di Costo/Ricavo Fattura Fornitore
   ''' </summary>
   Public Function RecuperaRigaCoGeFattura(ByVal KRiga As Integer) As CoGeFattura
      ' This overload owns the connection. Finally closes it on every path; the Close after a
      ' successful read only closes it sooner.
      Dim MyConnection As New Odbc.OdbcConnection
      Try
         MyConnection.ConnectionString = Login.DBAziendaString
         MyConnection.Open()

         Dim aCosto As CoGeFattura
         aCosto = RecuperaRigaCoGeFattura(MyConnection, KRiga)

         MyConnection.Close()

         Return aCosto
      Catch ex As Exception
         Utility.LogRecord(ex, Login.Utente)
         Return Nothing
      Finally
         If MyConnection.State <> ConnectionState.Closed Then MyConnection.Close()
      End Try
   End Function
   ''' <summary>
   ''' Ritorna i dati di una riga di Costo/Ricavo Fattura Fornitore
   ''' </summary>
   Public Function RecuperaRigaCoGeFattura(ByRef DBData As OdbcConnection, ByVal KRiga As Integer) As CoGeFattura
      Try
         ' Passing Nothing as the transaction makes the work overload build a command with no
         ' transaction on the caller's open connection.
         Return RecuperaRigaCoGeFattura(DBData, Nothing, KRiga)
      Catch ex As Exception
         Utility.LogRecord(ex, Login.Utente)
         Return Nothing
      End Try
   End Function
   ''' <summary>
   ''' Ritorna i dati di una riga di Costo/Ricavo Fattura Fornitore
   ''' </summary>
   Public Function RecuperaRigaCoGeFattura(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal KRiga As Integer) As CoGeFattura
      Try
         ' Because the result starts as an empty CoGeFattura, a KRiga that matches no row returns
         ' an object with default fields. Nothing is returned only after an error.
         Dim aCosto As New CoGeFattura
         'PREPARAZIONE DATI
         Dim WRK_String As String
         ' Unlike the list queries, this one has no DITTA filter and picks the row by CHIAVE
         ' alone. KRiga is an Integer, so the concatenation adds only digits.
         WRK_String = "SELECT * FROM dt_fatfor_coge WHERE CHIAVE=" & KRiga
         Dim MyCommand As Odbc.OdbcCommand = Nothing
         ' The transaction is attached only when one is given. An ODBC command run on a connection
         ' with a pending local transaction must carry that transaction, or it fails.
         If DBDataTran IsNot Nothing Then
            MyCommand = New Odbc.OdbcCommand(WRK_String, DBData, DBDataTran)
         Else
            MyCommand = New Odbc.OdbcCommand(WRK_String, DBData)
         End If
         Dim MyAdapter As New Odbc.OdbcDataAdapter(MyCommand)
         Dim MyTable As New DataTable
         MyAdapter.Fill(MyTable)

         Dim RwDatiWhile As IEnumerator = MyTable.Rows.GetEnumerator()
         ' Each matching row overwrites aCosto, so if several rows shared a CHIAVE the last one
         ' read would be returned.
         While (RwDatiWhile.MoveNext())
            aCosto = RiempiStrutturaCoGeFattura(RwDatiWhile)
         End While

         Return aCosto
      Catch ex As Exception
         Utility.LogRecord(ex, Login.Utente)
         Return Nothing
      End Try
   End Function
   ''' <summary>
   ''' Ritorna Lista Costi Fattura Fornitore
   ''' </summary>
   Public Function RecuperaListaCoGeFattura(ByVal KFattura As Integer) As ArrayList
      Dim MyConnection As New Odbc.OdbcConnection
      Try
         MyConnection.ConnectionString = Login.DBAziendaString
         MyConnection.Open()

         ' Uses the same pattern as RecuperaRigaCoGeFattura: open a connection, delegate, and let
         ' Finally close the connection.
         Dim aCoGeFatturaList As ArrayList = RecuperaListaCoGeFattura(MyConnection, KFattura)

         MyConnection.Close()

         Return aCoGeFatturaList
      Catch ex As Exception
         Utility.LogRecord(ex, Login.Utente)
         Return Nothing
      Finally
         If MyConnection.State <> ConnectionState.Closed Then MyConnection.Close()
      End Try
   End Function
   ''' <summary>
   ''' Ritorna Lista Costi Fattura Fornitore 
   ''' </summary>
   Public Function RecuperaListaCoGeFattura(ByRef DBData As Odbc.OdbcConnection, ByVal KFattura As Integer) As ArrayList
      Try
         ' Delegates with Nothing as the transaction, so the read runs outside any transaction.
         Return RecuperaListaCoGeFattura(DBData, Nothing, KFattura)
      Catch ex As Exception
         Utility.LogRecord(ex, Login.Utente)
         Return Nothing
      End Try
   End Function
   ''' <summary>
   ''' Ritorna Lista Costi Fattura Fornitore 
   ''' </summary>
   Public Function RecuperaListaCoGeFattura(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal KFattura As Integer) As ArrayList
      Try
         Dim aCoGeFatturaList As New ArrayList
         'PREPARAZIONE DATI
         Dim WRK_String As String
         ' Selects rows whose DITTA is null, empty or equal to the current company. ORDER BY
         ' CHIAVE DESC puts the highest key first. KFattura is written inline, and the only ? is
         ' the DITTA value bound below.
         WRK_String = "SELECT * FROM dt_fatfor_coge" _
                    & " WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND KFATTURA = " & KFattura _
                    & " ORDER BY CHIAVE DESC"
         Dim MyCommand As Odbc.OdbcCommand = Nothing
         If DBDataTran IsNot Nothing Then
            MyCommand = New Odbc.OdbcCommand(WRK_String, DBData, DBDataTran)
         Else
            MyCommand = New Odbc.OdbcCommand(WRK_String, DBData)
         End If
         MyCommand.Parameters.AddWithValue("DITTA", Login.Azienda & "")
         Dim MyAdapter As New Odbc.OdbcDataAdapter(MyCommand)
         Dim MyTable As New DataTable
         MyAdapter.Fill(MyTable)

         Dim RwDatiWhile As IEnumerator = MyTable.Rows.GetEnumerator()
         While (RwDatiWhile.MoveNext())
            ' A row that fails to map is logged and added as Nothing. The list length therefore
            ' always equals the number of rows read, and no rows gives an empty list rather than
            ' Nothing.
            aCoGeFatturaList.Add(RiempiStrutturaCoGeFattura(RwDatiWhile))
         End While

         Return aCoGeFatturaList
      Catch ex As Exception
         Utility.LogRecord(ex, Login.Utente)
         Return Nothing
      End Try
   End Function
   ''' <summary>
   ''' Ritorna Lista Contabilizzazione Imposte
   ''' </summary>
   Public Function RecuperaListaCoGeImposteFat(ByVal KFattura As Integer) As ArrayList
      Dim MyConnection As New Odbc.OdbcConnection
      Try
         MyConnection.ConnectionString = Login.DBAziendaString
         MyConnection.Open()

         ' Uses the same connection-owning pattern as the CoGe list.
         Dim aCoGeImposteFatList As ArrayList = RecuperaListaCoGeImposteFat(MyConnection, KFattura)

         MyConnection.Close()

         Return aCoGeImposteFatList
      Catch ex As Exception
         Utility.LogRecord(ex, Login.Utente)
         Return Nothing
      Finally
         If MyConnection.State <> ConnectionState.Closed Then MyConnection.Close()
      End Try
   End Function
   ''' <summary>
   ''' Ritorna Lista Contabilizzazione Imposte
   ''' </summary>
   Public Function RecuperaListaCoGeImposteFat(ByRef DBData As Odbc.OdbcConnection, ByVal KFattura As Integer) As ArrayList
      Try
         Return RecuperaListaCoGeImposteFat(DBData, Nothing, KFattura)
      Catch ex As Exception
         Utility.LogRecord(ex, Login.Utente)
         Return Nothing
      End Try
   End Function
   ''' <summary>
   ''' Ritorna Lista Contabilizzazione Imposte
   ''' </summary>
   Public Function RecuperaListaCoGeImposteFat(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal KFattura As Integer) As ArrayList
      Try
         Dim aCoGeImposteFatList As New ArrayList
         'PREPARAZIONE DATI
         Dim WRK_String As String
         ' Uses the same company and invoice filter and the same descending key order as
         ' RecuperaListaCoGeFattura, but reads the tax table dt_fatfor_coim.
         WRK_String = "SELECT * FROM dt_fatfor_coim" _
                    & " WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND KFATTURA = " & KFattura _
                    & " ORDER BY CHIAVE DESC"
         Dim MyCommand As Odbc.OdbcCommand = Nothing
         If DBDataTran IsNot Nothing Then
            MyCommand = New Odbc.OdbcCommand(WRK_String, DBData, DBDataTran)
         Else
            MyCommand = New Odbc.OdbcCommand(WRK_String, DBData)
         End If
         MyCommand.Parameters.AddWithValue("DITTA", Login.Azienda & "")
         Dim MyAdapter As New Odbc.OdbcDataAdapter(MyCommand)
         Dim MyTable As New DataTable
         MyAdapter.Fill(MyTable)

         Dim RwDatiWhile As IEnumerator = MyTable.Rows.GetEnumerator()
         While (RwDatiWhile.MoveNext())
            ' As with the CoGe list, a row that fails to map becomes a Nothing entry.
            aCoGeImposteFatList.Add(RiempiStrutturaCoGeImposteFat(RwDatiWhile))
         End While

         Return aCoGeImposteFatList
      Catch ex As Exception
         Utility.LogRecord(ex, Login.Utente)
         Return Nothing
      End Try
   End Function

   ''' <summary>
   ''' Elimina Scritture di COGE legati ad una fattura senza aprire transaction
   ''' </summary>
   Public Function EliminaCOGEDaKFattura(ByVal KFattura As Integer) As Boolean
      Dim MyConnection As New OdbcConnection
      Try
         MyConnection.ConnectionString = Login.DBAziendaString
         MyConnection.Open()

         ' This path opens no transaction. If a delete fails part-way, the rows already deleted
         ' stay removed.
         Dim Risultato As Boolean = EliminaCOGEDaKFattura(MyConnection, KFattura)

         MyConnection.Close()

         Return Risultato
      Catch ex As Exception
         Utility.LogRecord(ex, Login.Utente)
         Return False
      Finally
         If MyConnection.State <> ConnectionState.Closed Then MyConnection.Close()
      End Try
   End Function
   ''' <summary>
   ''' Elimina Scritture di COGE legati ad una fattura senza aprire transaction
   ''' </summary>
   Public Function EliminaCOGEDaKFattura(ByRef DBData As OdbcConnection, ByVal KFattura As Integer) As Boolean
      Try
         Return EliminaCOGEDaKFattura(DBData, Nothing, KFattura)
      Catch ex As Exception
         Utility.LogRecord(ex, Login.Utente)
         Return False
      End Try
   End Function
   ''' <summary>
   ''' Elimina Scritture di COGE legati ad una fattura senza aprire transaction
   ''' </summary>
   Public Function EliminaCOGEDaKFattura(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal KFattura As Integer) As Boolean
      Try
         ' Rows are listed with the same DITTA and KFATTURA filter, so only rows visible to the
         ' current company are deleted.
         Dim ListaScrittureCOGE As ArrayList = RecuperaListaCoGeFattura(DBData, DBDataTran, KFattura)
         ' A Nothing list (the read failed) is an error and the method returns False. An empty
         ' list counts as nothing to delete, and the method returns True.
         If ListaScrittureCOGE Is Nothing Then
            Throw New Exception("er_RecuperaListaCoGeFattura_" & KFattura)
         End If
         If ListaScrittureCOGE IsNot Nothing AndAlso ListaScrittureCOGE IsNot DBNull.Value AndAlso ListaScrittureCOGE.Count > 0 Then
            ' Rows are deleted one at a time, and the loop stops at the first failure. Earlier
            ' deletions are undone only if the caller rolls back DBDataTran.
            For Each aCosto As CoGeFattura In ListaScrittureCOGE
               If Not EliminaCOGEFattura(DBData, DBDataTran, aCosto.Chiave) Then
                  Throw New Exception("er_EliminaCOGEFattura_" & aCosto.Chiave)
               End If
            Next
         End If

         Return True
      Catch ex As Exception
         Utility.LogRecord(ex, Login.Utente)
         Return False
      End Try
   End Function
   ''' <summary>
   ''' Elimina una Scrittura di COGE aprendo una transaction
   ''' </summary>
   Public Function EliminaCOGEFattura(ByVal Chiave As Integer) As Boolean
      ' This overload owns both the connection and the transaction. It commits only after the
      ' inner delete reports success, and any failure rolls back the whole change.
      Dim MyConnection As New OdbcConnection
      Dim MyTransaction As OdbcTransaction = Nothing
      Try
         MyConnection.ConnectionString = Login.DBAziendaString
         MyConnection.Open()
         MyTransaction = MyConnection.BeginTransaction()

         If Not EliminaCOGEFattura(MyConnection, MyTransaction, Chiave) Then
            Throw New Exception("er_EliminaCOGEFattura")
         End If

         MyTransaction.Commit()
         MyConnection.Close()

         Return True
      Catch ex As Exception
         ' MyTransaction is still Nothing if opening the connection or beginning the transaction
         ' failed, so there is nothing to roll back in that case.
         If MyTransaction IsNot Nothing Then MyTransaction.Rollback()
         Utility.LogRecord(ex, Login.Utente)
         Return False
      Finally
         If MyConnection.State <> ConnectionState.Closed Then MyConnection.Close()
      End Try
   End Function
   ''' <summary>
   ''' Elimina una Scrittura di COGE senza aprire transaction
   ''' </summary>
   Public Function EliminaCOGEFattura(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer) As Boolean
      Try
         Dim Condizioni As New System.Collections.Specialized.StringCollection
         ' Chiave is an Integer, so the condition passed to Utility.DeleteRecord is always
         ' "CHIAVE=" followed by digits.
         Condizioni.Add("CHIAVE=" & Chiave)
         ' Exactly one deleted row counts as success. A key that no longer exists (0 rows) is
         ' reported as a failure, which also stops the loop in EliminaCOGEDaKFattura.
         If Utility.DeleteRecord(DBdata, DBdataTran, "dt_fatfor_coge", Condizioni, True) <> 1 Then
            Throw New Exception("er_EliminaCOGEFattura_" & Chiave)
         End If
         Return True
      Catch ex As Exception
         Utility.LogRecord(ex, Login.Utente)
         Return False
      End Try
   End Function
#End Region

#Region "CoAn"
   ''' <summary>
   ''' Copies an analytic row into a CoAnFattura. Besides the keys and the CONTOCLIE/CONTROPARTITA
   ''' accounts, it takes CENTRODICOSTO, VOCEDICOSTO, DATACOMPETENZA, IMPORTO and IMPORTOVA, but no
   ''' tax columns. A mapping error is logged and the function returns Nothing.
   ''' </summary>
   Private Function RiempiStrutturaCoAnFattura(ByVal RigheDati As IEnumerator) As CoAnFattura
      Try
         Dim WCoAnFattura As New CoAnFattura
         With WCoAnFattura
            .Chiave = RigheDati.Current("CHIAVE")
            .KFattura = RigheDati.Current("KFATTURA")
            .ContoClie = RigheDati.Current("CONTOCLIE")
            .Contropartita = RigheDati.Current("CONTROPARTITA")
            .CentroDiCosto = RigheDati.Current("CENTRODICOSTO")
            .VoceDiCosto = RigheDati.Current("VOCEDICOSTO")
            .DataCompetenza = RigheDati.Current("DATACOMPETENZA")
            .Importo = RigheDati.Current("IMPORTO")
            .ImportoVa = RigheDati.Current("IMPORTOVA")
         End With
         Return WCoAnFattura
      Catch ex As Exception
         Utility.LogRecord(ex, Login.Utente)
         Return Nothing
      End Try
   End Function
   ''' <summary>
   ''' Ritorna Lista Costi Fattura Fornitore
   ''' </summary>
   Public Function RecuperaListaCoAnFattura(ByVal KFattura As Integer) As ArrayList
      Dim MyConnection As New Odbc.OdbcConnection
      Try
         MyConnection.ConnectionString = Login.DBAziendaString
         MyConnection.Open()

         ' Uses the same connection-owning pattern: open from Login.DBAziendaString, delegate, and
         ' always close in Finally.
         Dim aCoAnFatturaList As ArrayList = RecuperaListaCoAnFattura(MyConnection, KFattura)

         MyConnection.Close()

         Return aCoAnFatturaList
      Catch ex As Exception
         Utility.LogRecord(ex, Login.Utente)
         Return Nothing
      Finally
         If MyConnection.State <> ConnectionState.Closed Then MyConnection.Close()
      End Try
   End Function
   ''' <summary>
   ''' Ritorna Lista Costi Fattura Fornitore 
   ''' </summary>
   Public Function RecuperaListaCoAnFattura(ByRef DBData As Odbc.OdbcConnection, ByVal KFattura As Integer) As ArrayList
      Try
         ' Delegates with Nothing as the transaction. Any error is logged, and the function
         ' returns Nothing.
         Return RecuperaListaCoAnFattura(DBData, Nothing, KFattura)
      Catch ex As Exception
         Utility.LogRecord(ex, Login.Utente)
         Return Nothing
      End Try
   End Function
#End Region

End Class
