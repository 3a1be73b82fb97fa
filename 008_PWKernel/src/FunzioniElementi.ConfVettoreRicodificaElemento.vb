Imports System.Data.Odbc
Partial Public Class FunzioniElementi
#Region "Classi di struttura"
#End Region
#Region "Gestione Conferme Calcolo Vettore"
#Region "Calcola"
   ''' <summary>
   ''' Restituisce il codice del vettore in base alla conferma di calcolo 
   ''' </summary>
   ''' <param name="DBData">Connessione con il database</param>
   ''' <param name="Adr">Adr (utilizzare ADR, non assoggettato ad ADR, indifferente)</param>
   ''' <param name="Prodotto">Prodotto</param>
   ''' <param name="Famiglia">Famiglia</param>
   ''' <param name="Nazione">Nazione del cliente</param>
   ''' <param name="LocEstEu">Locale, Estero, Europa</param>
   ''' <param name="Peso">Peso netto della spedizione</param>
   ''' <param name="Volume">Volume della spedizione</param>
   ''' <param name="PesoVol">Confronto con Peso/Volume</param>
   ''' <returns>Restiuisce CODVETTORE</returns>
   Public Function CalcolaConfCalcVettore(ByRef DBData As OdbcConnection, ByVal Adr As FunzioniProdotti.UtilizzareAdr, ByVal Prodotto As String, ByVal Famiglia As String, _
                                          ByVal Causale As String, ByVal Nazione As Integer, ByVal LocEstEu As FunzioniAnagrafiche.LocaEst, _
                                          ByVal Peso As Decimal, ByVal Volume As Decimal, ByVal PesoVol As PesoVolume) As String
      Try
         ' Runs the search without a transaction on the given connection. Errors are logged and
         ' give "".
         CalcolaConfCalcVettore = CalcolaConfCalcVettore(DBData, Nothing, Adr, Prodotto, Famiglia, Causale, Nazione, LocEstEu, Peso, Volume, PesoVol)

      Catch ex As Exception
         Utility.LogRecord(ex, Login.Utente)
         CalcolaConfCalcVettore = ""
      End Try
   End Function
   ''' <summary>
   ''' Restituisce il codice del vettore in base alla conferma di calcolo 
   ''' </summary>
   ''' <param name="DBData">Connessione con il database</param>
   ''' <param name="DBDataTran">Tansazione</param>
   ''' <param name="Adr">Adr (utilizzare ADR, non assoggettato ad ADR, indifferente)</param>
   ''' <param name="Prodotto">Prodotto</param>
   ''' <param name="Nazione">Nazione del cliente</param>
   ''' <param name="LocEstEu">Locale, Estero, Europa</param>
   ''' <param name="Peso">Peso netto della spedizione</param>
   ''' <param name="Volume">Volume della spedizione</param>
   ''' <param name="PesoVol">Confronto con Peso/Volume</param>
   ''' <returns>Restiuisce CODVETTORE</returns>
   Public Function CalcolaConfCalcVettore(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Adr As FunzioniProdotti.UtilizzareAdr, ByVal Prodotto As String, ByVal Famiglia As String, _
                                          ByVal Causale As String, ByVal Nazione As Integer, ByVal LocEstEu As FunzioniAnagrafiche.LocaEst, _
                                          ByVal Peso As Decimal, ByVal Volume As Decimal, ByVal PesoVol As PesoVolume) As String
      Try
         Dim Sql As String

         ' Only rules with no company or the current company are considered. Only active rules
         ' count: STATO null or ''. Cancelled rules have STATO 'A'.
         Sql = "SELECT CODVETTORE FROM dt_selautovet WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND (STATO IS NULL OR STATO = '')"

         'ADR
         Sql &= " AND (ADR = " & CInt(Adr) & " OR ADR = " & -1 & ")"

         ' ODBC binds ? placeholders by position, so the names P0, P1... are not used. Values must
         ' be added in the same order the placeholders were appended: product, then family, then
         ' reason.
         Dim Parametri As New Specialized.StringCollection

         'PRODOTTO
         Sql &= " AND (PRODOTTO = ''"
         ' A blank column in a rule means "any". A blank or Nothing input matches only those
         ' wildcard rules. A non-blank input matches wildcard rules or exact ones.
         If (Prodotto & "").Trim <> "" Then
            Sql &= " OR PRODOTTO = ?"
            Parametri.Add((Prodotto & "").Trim)
         End If
         Sql &= ")"

         'FAMIGLIA
         Sql &= " AND (FAMIGLIA = ''"
         If (Famiglia & "").Trim <> "" Then
            Sql &= " OR FAMIGLIA = ?" 'Use Equal
            Parametri.Add((Famiglia & "").Trim)
         End If
         Sql &= ")"

         'CAUSALE
         Sql &= " AND (CAUSALE = ''"
         If (Causale & "").Trim <> "" Then
            Sql &= " OR CAUSALE = ?" 'Use Equal
            Parametri.Add((Causale & "").Trim)
         End If
         Sql &= ")"

         'NAZIONE
         Sql &= " AND (NAZIONE = 0 OR NAZIONE = " & Nazione & ")"

         'LOCESTEU
         Sql &= " AND (LOCESTEU = " & 0 & " OR LOCESTEU = " & CInt(LocEstEu) '0 = indifferente
         ' Any value other than 0 and Locale also matches rules stored with LOCESTEU 2 (estero). A
         ' foreign or European shipment can use a generic foreign rule, but a local one never can.
         If LocEstEu <> 0 AndAlso LocEstEu <> FunzioniAnagrafiche.LocaEst.Locale Then

            Sql &= " OR LOCESTEU=" & 2 '2 = estero
         End If
         Sql &= ")"

         'PESO/VOLUME (ESEMPIO: VOLUME DA X A Y, PESO DA X A Y)
         Select Case PesoVol

            ' With no weight/volume mode, PESOVOL is not filtered at all. The raw numbers decide
            ' which threshold is checked. For example, Peso 120 and Volume 3 checks only PESODA <=
            ' 120. Peso 2 and Volume 5 checks only VOLUMEDA <= 5. When they are equal, either
            ' threshold may match.
            Case FunzioniElementi.PesoVolume.NonImpostato
               Select Case Decimal.Compare(Peso, Volume)
                  Case Is > 0
                     ' A decimal comma of the current culture becomes the SQL dot. For example, 12,3456789
                     ' rounds to 12,345679 and is written as 12.345679.
                     Sql &= " AND PESODA <= " & Math.Round(Peso, 6, MidpointRounding.AwayFromZero).ToString.Replace(",", ".")
                  Case Is < 0
                     Sql &= " AND VOLUMEDA <= " & Math.Round(Volume, 6, MidpointRounding.AwayFromZero).ToString.Replace(",", ".")
                  Case 0
                     Sql &= " AND (PESODA <= " & Math.Round(Peso, 6, MidpointRounding.AwayFromZero).ToString.Replace(",", ".") & " OR VOLUMEDA <= " & Math.Round(Volume, 6, MidpointRounding.AwayFromZero).ToString.Replace(",", ".") & ")"
               End Select

            Case FunzioniElementi.PesoVolume.Peso
               ' Weight mode accepts rules whose PESOVOL is 0 or 1 and checks only the weight
               ' threshold.
               Sql &= " AND (PESOVOL = " & 0 & " OR PESOVOL = " & 1 & ")"
               Sql &= " AND PESODA <= " & Math.Round(Peso, 6, MidpointRounding.AwayFromZero).ToString.Replace(",", ".")

            Case FunzioniElementi.PesoVolume.Volume
               ' Volume mode accepts rules whose PESOVOL is 0 or 2 and checks only the volume
               ' threshold.
               Sql &= " AND (PESOVOL = " & 0 & " OR PESOVOL = " & 2 & ")"
               Sql &= " AND VOLUMEDA <= " & Math.Round(Volume, 6, MidpointRounding.AwayFromZero).ToString.Replace(",", ".")
         End Select

         ' FieldOrder is always empty here, so the order is LOCESTEU DESC then ORDINE ASC.
         ' ExecuteScalar returns only the first column of the first row, so rules with a higher
         ' LOCESTEU value beat the 0 (indifferent) rules, and then the lowest ORDINE wins. A
         ' specific product, family or reason gets no priority over a blank one.
         Dim FieldOrder$ = ""
         Sql &= " ORDER BY " & If((FieldOrder & "").Trim <> "", (FieldOrder & "").Trim & ", ", "") & "LOCESTEU DESC, ORDINE ASC"


         Dim myCommand As OdbcCommand = Nothing
         ' The command joins the transaction only when one is given. Otherwise it runs directly on
         ' the connection.
         If DBDataTran Is Nothing Then
            myCommand = New OdbcCommand(Sql, DBData)
         Else
            myCommand = New OdbcCommand(Sql, DBData, DBDataTran)
         End If
         For i As Integer = 0 To Parametri.Count - 1
            myCommand.Parameters.AddWithValue("P" & i, Parametri(i))
         Next
         ' ExecuteScalar returns Nothing when no rule matches, and & "" turns that into "". A
         ' caller cannot tell "no rule" from an error, because both return "".
         Return CStr((myCommand.ExecuteScalar & "").Trim)

      Catch ex As Exception
         Utility.LogRecord(ex, Login.Utente)
         Return ""
      End Try
   End Function
#End Region
#Region "Annulla"
   ''' <summary>
   ''' Annulla conferma di calcolo vettore
   ''' </summary>
   ''' <param name="Chiave">Chiave della conferma</param>
   ''' <returns>Ritorna True se la conferma è stata annullata, False se c'è stato un problema</returns>
   ''' <remarks>Imposta STATO = 'A'</remarks>
   Public Function AnnullaConf(ByVal Chiave As Integer) As Boolean
      ' This overload owns its connection and transaction. It commits only when the inner call
      ' returns True, rolls back on any failure, and always closes the connection in Finally.
      Dim DBData As New OdbcConnection()
      Dim DBDataTran As OdbcTransaction = Nothing
      Try
         DBData.ConnectionString = Login.DBAziendaString
         DBData.Open()
         DBDataTran = DBData.BeginTransaction

         If AnnullaConf(DBData, DBDataTran, Chiave) = False Then Throw New Exception("er_AnnullaConf_" & Chiave)

         DBDataTran.Commit()
         DBData.Close()
         Return True

      Catch ex As Exception
         Utility.LogRecord(ex, Login.Utente)
         If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
         Return False
      Finally
         If Not DBData.State = ConnectionState.Closed Then DBData.Close()
      End Try
   End Function
   ''' <summary>
   ''' Annulla conferma di calcolo vettore
   ''' </summary>
   ''' <param name="DBData">Connessione con il database</param>
   ''' <param name="DBDataTran">Tansazione</param>
   ''' <param name="Chiave">Chiave della conferma</param>
   ''' <returns>Ritorna True se la conferma è stata annullata, False se c'è stato un problema</returns>
   ''' <remarks>Imposta STATO = 'A'</remarks>
   Public Function AnnullaConf(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Chiave As Integer) As Boolean
      Try
         Dim WhereFields As New Specialized.StringCollection
         WhereFields.Add("CHIAVE=" & Chiave)

         ' The flag update must report exactly one row. An unknown key fails, and the outer
         ' overload rolls back.
         If Utility.SetFlag(DBData, DBDataTran, "dt_selautovet", "A", "STATO", WhereFields) <> 1 Then Throw New Exception("er_AnnullaConf_" & Chiave)
         Return True
      Catch ex As Exception
         Utility.LogRecord(ex, Login.Utente)
         Return False
      End Try
   End Function
#End Region
#Region "Ripristina"
   ''' <summary>
   ''' Ripristina conferma di calcolo vettore
   ''' </summary>
   ''' <param name="Chiave">Chiave della conferma</param>
   ''' <returns>Ritorna True se la conferma è stata ripristinata, False se c'è stato un problema</returns>
   ''' <remarks>Imposta STATO = ''</remarks>
   Public Function RipristinaConf(ByVal Chiave As Integer) As Boolean
      Dim DBData As New OdbcConnection()
      Dim DBDataTran As OdbcTransaction = Nothing
      Try
         DBData.ConnectionString = Login.DBAziendaString
         DBData.Open()
         DBDataTran = DBData.BeginTransaction

         If RipristinaConf(DBData, DBDataTran, Chiave) = False Then Throw New Exception("er_RipristinaConf_" & Chiave)

         DBDataTran.Commit()
         DBData.Close()
         Return True

      Catch ex As Exception
         Utility.LogRecord(ex, Login.Utente)
         If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
         Return False
      Finally
         If Not DBData.State = ConnectionState.Closed Then DBData.Close()
      End Try
   End Function
   ''' <summary>
   ''' Ripristina conferma di calcolo vettore
   ''' </summary>
   ''' <param name="DBData">Connessione con il database</param>
   ''' <param name="DBDataTran">Tansazione</param>
   ''' <param name="Chiave">Chiave della conferma</param>
   ''' <returns>Ritorna True se la conferma è stata ripristinata, False se c'è stato un problema</returns>
   ''' <remarks>Imposta STATO = ''</remarks>
   Public Function RipristinaConf(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Chiave As Integer) As Boolean
      Try
         Dim WhereFields As New Specialized.StringCollection
         WhereFields.Add("CHIAVE=" & Chiave)

         ' Setting STATO back to '' makes the rule pass the active filter in
         ' CalcolaConfCalcVettore again.
         If Utility.SetFlag(DBData, DBDataTran, "dt_selautovet", "", "STATO", WhereFields) <> 1 Then Throw New Exception("er_RipristinaConf_" & Chiave)
         Return True
      Catch ex As Exception
         Utility.LogRecord(ex, Login.Utente)
         Return False
      End Try
   End Function
#End Region
#Region "Elimina"
   ''' <summary>
   ''' Elimina una conferma di calcolo vettore
   ''' </summary>
   ''' <param name="Chiave">Chiave della conferma</param>
   ''' <returns>Ritorna True se la conferma è stata eliminata, False se c'è stato un problema</returns>
   ''' <remarks>Elimina dalla dt_selautovet dove CHIAVE</remarks>
   Public Function EliminaConf(ByVal Chiave As Integer) As Boolean
      Dim DBData As New OdbcConnection
      Dim DBDataTran As OdbcTransaction = Nothing
      Try
         DBData.ConnectionString = Login.DBAziendaString
         DBData.Open()
         DBDataTran = DBData.BeginTransaction

         If EliminaConf(DBData, DBDataTran, Chiave) = False Then Throw New Exception("er_EliminaConf_" & Chiave)

         DBDataTran.Commit()
         DBData.Close()
         Return True

      Catch ex As Exception
         Utility.LogRecord(ex, Login.Utente)
         If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
         Return False
      Finally
         If Not DBData.State = ConnectionState.Closed Then DBData.Close()
      End Try
   End Function
   ''' <summary>
   ''' Elimina una conferma di calcolo vettore
   ''' </summary>
   ''' <param name="DBData">Connessione con il database</param>
   ''' <param name="DBDataTran">Tansazione</param>
   ''' <param name="Chiave">Chiave della conferma</param>
   ''' <returns>Ritorna True se la conferma è stata eliminata, False se c'è stato un problema</returns>
   ''' <remarks>Elimina dalla dt_selautovet dove CHIAVE</remarks>
   Public Function EliminaConf(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Chiave As Integer) As Boolean
      Try
         Dim WhereFields As New Specialized.StringCollection
         WhereFields.Add("CHIAVE=" & Chiave)

         ' The delete must report exactly one row, otherwise the call fails.
         If Utility.DeleteRecord(DBData, DBDataTran, "dt_selautovet", WhereFields, True) <> 1 Then Throw New Exception("er_EliminaConf_" & Chiave)
         Return True
      Catch ex As Exception
         Utility.LogRecord(ex, Login.Utente)
         Return False
      End Try
   End Function
#End Region
#Region "Inserisci"
   ''' <summary>
   ''' Inserisce una conferma di calcolo vettore
   ''' </summary>
   ''' <param name="Vettore">Codice del vetore</param>
   ''' <param name="Ordine">Ordine di priorità</param>
   ''' <param name="Adr">Adr(0/1/-1)</param>
   ''' <param name="Prodotto">Codice del prodotto</param>
   ''' <param name="Nazione">Nazione del cliente</param>
   ''' <param name="LocEstEu">Locale, Estero, Europa</param>
   ''' <param name="Peso">Peso netto della spedizione</param>
   ''' <param name="Volume">Volume della spedizione</param>
   ''' <param name="PesoVol">Confronto con Peso/Volume</param>
   ''' <returns>Ritorna True se la conferma è stata inserita, False se c'è stato un problema</returns>
   ''' <remarks>Inserisce la conferma selezionata in dt_selautovet</remarks>
   Public Function InserisciConfVettore(ByVal Vettore As String, ByVal Ordine As Integer, ByVal Adr As FunzioniProdotti.UtilizzareAdr, ByVal Prodotto As String, ByVal Famiglia As String, _
                                        ByVal Causale As String, ByVal Nazione As Integer, ByVal LocEstEu As FunzioniAnagrafiche.LocaEst, ByVal Peso As Decimal, ByVal Volume As Decimal, _
                                        ByVal PesoVol As PesoVolume) As Boolean
      Dim DBData As New OdbcConnection
      Dim DBDataTran As OdbcTransaction = Nothing
      Try
         DBData.ConnectionString = Login.DBAziendaString
         DBData.Open()
         DBDataTran = DBData.BeginTransaction

         ' The inner call returns False instead of throwing. This throw is what routes that
         ' failure to the rollback.
         If InserisciConfVettore(DBData, DBDataTran, Vettore, Ordine, Adr, Prodotto, Famiglia, Causale, Nazione, LocEstEu, Peso, Volume, PesoVol) = False Then Throw New Exception("er_InserisciConfVettore")
         DBDataTran.Commit()
         DBData.Close()
         Return True

      Catch ex As Exception
         Utility.LogRecord(ex, Login.Utente)
         If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
         Return False
      Finally
         If Not DBData.State = ConnectionState.Closed Then DBData.Close()
      End Try
   End Function
   ''' <summary>
   ''' Inserisce una conferma di calcolo vettore
   ''' </summary>
   ''' <param name="DBData">Connessione con il database</param>
   ''' <param name="DBDataTran">Tansazione</param>
   ''' <param name="Vettore">Codice del vetore</param>
   ''' <param name="Ordine">Ordine di priorità</param>
   ''' <param name="Adr">Adr(0/1/-1)</param>
   ''' <param name="Prodotto">Codice del prodotto</param>
   ''' <param name="Nazione">Nazione del cliente</param>
   ''' <param name="LocEstEu">Locale, Estero, Europa</param>
   ''' <param name="Peso">Peso netto della spedizione</param>
   ''' <param name="Volume">Volume della spedizione</param>
   ''' <param name="PesoVol">Confronto con Peso/Volume</param>
   ''' <returns>Ritorna True se la conferma è stata inserita, False se c'è stato un problema</returns>
   ''' <remarks>Inserisce la conferma selezionata in dt_selautovet</remarks>
   Public Function InserisciConfVettore(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Vettore As String, ByVal Ordine As Integer, ByVal Adr As FunzioniProdotti.UtilizzareAdr, ByVal Prodotto As String, ByVal Famiglia As String, _
                                        ByVal Causale As String, ByVal Nazione As Integer, ByVal LocEstEu As FunzioniAnagrafiche.LocaEst, ByVal Peso As Decimal, ByVal Volume As Decimal, _
                                        ByVal PesoVol As PesoVolume) As Boolean
      Try
         Dim Sql As String

         'FIELD
         Sql = "INSERT INTO dt_selautovet(INUSE, USERINUSE, PRGINUSE, PWDATA, PWUTENTE, PWPROGRAMMA, DITTA, STATO, CHIAVE, CODVETTORE, ORDINE, ADR, PRODOTTO, FAMIGLIA, CAUSALE, NAZIONE, LOCESTEU, PESODA, VOLUMEDA, PESOVOL) VALUES"
         ' A new rule starts unlocked (INUSE 0, empty user and program) and active (STATO ''). It
         ' is stamped with the current user, program and company.
         Sql &= "(0, '', '', CURRENT_TIMESTAMP, '" & Login.Utente & "', '" & Login.ApplicazioneDelTab & "', '" & Login.Azienda & "', '',"
         ' The key is computed inside the same INSERT as the highest existing CHIAVE plus one, or
         ' 1 on an empty table. For example, keys 1, 2 and 7 give 8.
         Sql &= "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_selautovet AS NEWK),"
         ' The four ? placeholders are bound in order CODVETTORE, PRODOTTO, FAMIGLIA, CAUSALE. The
         ' AddWithValue calls below must keep that order.
         Sql &= "?,"
         Sql &= Ordine & ","
         Sql &= CInt(Adr) & ","
         Sql &= "?,"
         Sql &= "?,"
         Sql &= "?,"
         Sql &= Nazione & ","
         Sql &= CInt(LocEstEu) & ","
         ' Same comma-to-dot conversion as in the search, so stored thresholds compare with the
         ' same precision of 6 decimals.
         Sql &= Math.Round(Peso, 6, MidpointRounding.AwayFromZero).ToString.Replace(",", ".") & ","
         Sql &= Math.Round(Volume, 6, MidpointRounding.AwayFromZero).ToString.Replace(",", ".") & ","
         Sql &= CInt(PesoVol)
         Sql &= ")"

         Dim cmdCommon As New OdbcCommand(Sql, DBData, DBDataTran)
         cmdCommon.Parameters.AddWithValue("CODVETTORE", (Vettore & "").Trim)
         cmdCommon.Parameters.AddWithValue("PRODOTTO", (Prodotto & "").Trim)
         cmdCommon.Parameters.AddWithValue("FAMIGLIA", (Famiglia & "").Trim)
         cmdCommon.Parameters.AddWithValue("CAUSALE", (Causale & "").Trim)
         If cmdCommon.ExecuteNonQuery <= 0 Then Throw New Exception("er_InserisciConfVettore")
         Return True

      Catch ex As Exception
         Utility.LogRecord(ex, Login.Utente)
         Return False
      End Try
   End Function
#End Region
#Region "Modifica"
   ''' <summary>
   ''' Modifica una conferma di calcolo vettore
   ''' </summary>
   ''' <param name="Chiave">Chiave della conferma</param>
   ''' <param name="Vettore">Codice del vetore</param>
   ''' <param name="Ordine">Ordine di priorità</param>
   ''' <param name="Adr">Adr(0/1/-1)</param>
   ''' <param name="Prodotto">Codice del prodotto</param>
   ''' <param name="Nazione">Nazione del cliente</param>
   ''' <param name="LocEstEu">Locale, Estero, Europa</param>
   ''' <param name="Peso">Peso netto della spedizione</param>
   ''' <param name="Volume">Volume della spedizione</param>
   ''' <param name="PesoVol">Confronto con Peso/Volume</param>
   ''' <returns>Ritorna True se la conferma è stata modificata, False se c'è stato un problema</returns>
   ''' <remarks>Modifica la conferma in dt_selautovet selezionata dove CHIAVE</remarks>
   Public Function ModificaConfVettore(ByVal Chiave As Integer, ByVal Vettore As String, ByVal Ordine As Integer, ByVal Adr As FunzioniProdotti.UtilizzareAdr, ByVal Prodotto As String, ByVal Famiglia As String, _
                                       ByVal Causale As String, ByVal Nazione As Integer, ByVal LocEstEu As FunzioniAnagrafiche.LocaEst, ByVal Peso As Decimal, ByVal Volume As Decimal, _
                                       ByVal PesoVol As PesoVolume) As Boolean
      Dim DBData As New OdbcConnection
      Dim DBDataTran As OdbcTransaction = Nothing
      Try
         DBData.ConnectionString = Login.DBAziendaString
         DBData.Open()
         DBDataTran = DBData.BeginTransaction

         If ModificaConfVettore(DBData, DBDataTran, Chiave, Vettore, Ordine, Adr, Prodotto, Famiglia, Causale, Nazione, LocEstEu, Peso, Volume, PesoVol) = False Then Throw New Exception("er_ModificaConfVettore_" & Chiave)

         DBDataTran.Commit()
         DBData.Close()
         Return True

      Catch ex As Exception
         Utility.LogRecord(ex, Login.Utente)
         If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
         Return False
      Finally
         If Not DBData.State = ConnectionState.Closed Then DBData.Close()
      End Try
   End Function
   ''' <summary>
   ''' Modifica una conferma di calcolo vettore
   ''' </summary>
   ''' <param name="DBData">Connessione con il database</param>
   ''' <param name="DBDataTran">Tansazione</param>
   ''' <param name="Chiave">Chiave della conferma</param>
   ''' <param name="Vettore">Codice del vetore</param>
   ''' <param name="Ordine">Ordine di priorità</param>
   ''' <param name="Adr">Adr(0/1/-1)</param>
   ''' <param name="Prodotto">Codice del prodotto</param>
   ''' <param name="Nazione">Nazione del cliente</param>
   ''' <param name="LocEstEu">Locale, Estero, Europa</param>
   ''' <param name="Peso">Peso netto della spedizione</param>
   ''' <param name="Volume">Volume della spedizione</param>
   ''' <param name="PesoVol">Confronto con Peso/Volume</param>
   ''' <returns>Ritorna True se la conferma è stata modificata, False se c'è stato un problema</returns>
   ''' <remarks>Modifica la conferma in dt_selautovet selezionata dove CHIAVE</remarks>
   Public Function ModificaConfVettore(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Chiave As Integer, ByVal Vettore As String, ByVal Ordine As Integer, ByVal Adr As FunzioniProdotti.UtilizzareAdr, ByVal Prodotto As String, ByVal Famiglia As String, _
                                       ByVal Causale As String, ByVal Nazione As Integer, ByVal LocEstEu As FunzioniAnagrafiche.LocaEst, ByVal Peso As Decimal, ByVal Volume As Decimal, _
                                       ByVal PesoVol As PesoVolume) As Boolean
      Try
         ' The edit rewrites every rule field but leaves DITTA, STATO and CHIAVE untouched. A
         ' cancelled rule stays cancelled after editing.
         Dim Sql As String = " UPDATE dt_selautovet SET PWDATA = CURRENT_TIMESTAMP, PWUTENTE = '" & Login.Utente & "', PWPROGRAMMA  = '" & Login.ApplicazioneDelTab & "',"
         Sql &= " CODVETTORE = ?,"
         Sql &= " ORDINE = " & Ordine & ","
         Sql &= " ADR = " & CInt(Adr) & ","
         Sql &= " PRODOTTO = ?,"
         Sql &= " FAMIGLIA = ?,"
         Sql &= " CAUSALE = ?,"
         Sql &= " NAZIONE = " & Nazione & ","
         Sql &= " LOCESTEU = " & CInt(LocEstEu) & ","
         Sql &= " PESODA = " & Math.Round(Peso, 6, MidpointRounding.AwayFromZero).ToString.Replace(",", ".") & ","
         Sql &= " VOLUMEDA = " & Math.Round(Volume, 6, MidpointRounding.AwayFromZero).ToString.Replace(",", ".") & ","
         Sql &= " PESOVOL = " & CInt(PesoVol)

         Sql &= " WHERE CHIAVE = " & Chiave

         Dim cmd As New OdbcCommand(Sql, DBData, DBDataTran)
         cmd.Parameters.AddWithValue("CODVETTORE", (Vettore & "").Trim)
         cmd.Parameters.AddWithValue("PRODOTTO", (Prodotto & "").Trim)
         cmd.Parameters.AddWithValue("FAMIGLIA", (Famiglia & "").Trim)
         cmd.Parameters.AddWithValue("CAUSALE", (Causale & "").Trim)
         ' Exactly one row must change. An unknown key makes the call fail, and the wrapper rolls
         ' back.
         If cmd.ExecuteNonQuery() <> 1 Then Throw New Exception("er_ModificaConfVettore_" & Chiave)
         Return True

      Catch ex As Exception
         Utility.LogRecord(ex, Login.Utente)
         Return False
      End Try
   End Function
#End Region
#End Region
#Region "Ricodificacodice Elemento"
   Public Function RicodificaElemento(ByVal OldCodice As String, ByVal NewCodice As String) As Boolean
      Dim DBData As New OdbcConnection
      Dim DBDataTran As OdbcTransaction = Nothing
      Try
         DBData.ConnectionString = Login.DBAziendaString
         DBData.Open()
         DBDataTran = DBData.BeginTransaction

         If RicodificaElemento(DBData, DBDataTran, OldCodice, NewCodice) = False Then Throw New Exception("er_RicodificaProdotto_OLD_" & OldCodice & "_NEW_" & NewCodice)

         DBDataTran.Commit()
         DBData.Close()
         Return True
      Catch ex As Exception
         ' Rollback happens before logging, so the transaction is released even if logging fails.
         If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
         Utility.LogRecord(ex, Login.Utente)
         Return False
      Finally
         If Not DBData.State = ConnectionState.Closed Then DBData.Close()
      End Try
   End Function
   Public Function RicodificaElemento(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal OldCodice As String, ByVal NewCodice As String) As Boolean
      Try
         ' The old code must exist. A blank code in the record read back is taken as missing.
         If (PrelevaAnagraficaElementi(DBdata, DBdataTran, OldCodice, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, False, False, False, False).Codice & "").Trim = "" Then Throw New Exception("er_PrelevaAnagraficaElementi_" & OldCodice)

         'Controllo se esiste un elemento col nuovo codice
         Dim Sql As String = "SELECT COUNT(*) FROM an_enti WHERE CODICE=?"
         Dim cmd As New OdbcCommand(Sql, DBdata, DBdataTran)
         cmd.Parameters.AddWithValue("CODICE", NewCodice & "")
         ' The rename is refused if the new code is already in use. The check and the update run
         ' in the same transaction.
         If CInt(cmd.ExecuteScalar) <> 0 Then Throw New Exception("er_NEW_CODE_" & NewCodice) 'Se esiste lancio eccezzione

         Sql = "UPDATE an_enti SET PWDATA=CURRENT_TIMESTAMP, PWUTENTE='" & Login.Utente & "', PWPROGRAMMA='" & Login.ApplicazioneDelTab & "', CODICE=? WHERE CODICE=?"
         cmd = New OdbcCommand(Sql, DBdata, DBdataTran)
         cmd.Parameters.AddWithValue("NEWCODICE", NewCodice & "")
         cmd.Parameters.AddWithValue("CODICE", OldCodice & "")
         ' Only an_enti is rewritten here, and exactly one row must change, otherwise the outer
         ' overload rolls back.
         If cmd.ExecuteNonQuery <> 1 Then Throw New Exception("er_RicodificaProdotto(an_enti)_OLD_" & OldCodice & "_NEW_" & NewCodice)

         Return True

      Catch ex As Exception
         Utility.LogRecord(ex, Login.Utente)
         Return False
      End Try
   End Function
#End Region
#Region "Interfaccia esenzione CONAI"
   ''' <summary>
   ''' Popola la struttura EsenzioneCONAI
   ''' </summary>
   ''' <param name="RigheDati">Enumeratore delle righe lette</param>
   ''' <returns>Record della an_enti_esenconai</returns>
   Private Function RiempiStrutturaEsenzioneCONAI(ByVal RigheDati As IEnumerator) As EsenzioneCONAI
      Try
         ' Columns are read by name from the current row. Date fields are stored as integers. A
         ' DBNull in any column makes the conversion throw, and the method then returns Nothing.
         Return New EsenzioneCONAI With {.Stato = CStr(RigheDati.Current("STATO")), _
                        .Chiave = CInt(RigheDati.Current("CHIAVE")), _
                        .Elemento = CStr(RigheDati.Current("ELEMENTO")), _
                        .TipoElemento = CStr(RigheDati.Current("TIPOELEMENTO")), _
                        .NumeroDich = CStr(RigheDati.Current("NUMERODICH")), _
                        .DataDich = CInt(RigheDati.Current("DATADICH")), _
                        .DataInizio = CInt(RigheDati.Current("DATAINIZIO")), _
                        .DataFine = CInt(RigheDati.Current("DATAFINE")), _
                        .PercEsen = CDec(RigheDati.Current("PERCESEN")), _
                        .ClasseConai = CStr(RigheDati.Current("CLASSECONAI"))
                       }
      Catch ex As Exception
         Utility.LogRecord(ex, Login.Utente)

         Return Nothing
      End Try
   End Function

   Public Function RecuperaEsenzioneCONAI(ByVal Chiave As Integer) As EsenzioneCONAI
      Dim DBData As New OdbcConnection
      Try
         DBData.ConnectionString = Login.DBAziendaString
         DBData.Open()

         Dim Elem As EsenzioneCONAI
         Elem = RecuperaEsenzioneCONAI(DBData, Nothing, Chiave)
         ' A key of zero or less is treated as "not found". The error is logged and Nothing is
         ' returned.
         If Elem.Chiave <= 0 Then Throw New Exception("er_RecuperaEsenzioneCONAI_" & Chiave)

         DBData.Close()
         Return Elem
      Catch ex As Exception
         Utility.LogRecord(ex, Login.Utente)
         Return Nothing
      Finally
         If DBData.State <> ConnectionState.Closed Then DBData.Close()
      End Try
   End Function
   ''' <summary>
   ''' Convenience overload for callers that have a connection but no transaction.
   ''' </summary>
   Public Function RecuperaEsenzioneCONAI(ByRef DBData As OdbcConnection, ByVal Chiave As Integer) As EsenzioneCONAI
      Try
         Return RecuperaEsenzioneCONAI(DBData, Nothing, Chiave)
      Catch ex As Exception
         Utility.LogRecord(ex, Login.Utente)
         Return Nothing
      End Try
   End Function
   Public Function RecuperaEsenzioneCONAI(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Chiave As Integer) As EsenzioneCONAI
      Try
         ' Chiave is an Integer, so building it into the text cannot break the SQL.
         Dim Sql As String = "SELECT * FROM an_enti_esenconai WHERE CHIAVE = " & Chiave

         Dim ReadRow As IEnumerator = Utility.GetIEnumerator(DBData, DBDataTran, Sql, Nothing)

         If ReadRow Is Nothing Then Throw New Exception("er_GetIEnumerator_" & Sql)
         Dim Elem As New EsenzioneCONAI
         ' Every row read overwrites Elem, so the last row wins. With CHIAVE as the key, at most
         ' one row is expected.
         While (ReadRow.MoveNext())
            Elem = RiempiStrutturaEsenzioneCONAI(ReadRow)
         End While
         Return Elem
      Catch ex As Exception
         Utility.LogRecord(ex, Login.Utente)
         Return Nothing
      End Try
   End Function

#End Region
End Class
