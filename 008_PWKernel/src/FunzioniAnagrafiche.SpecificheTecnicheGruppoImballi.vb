' Keeps two registry tables, the technical specifications in an_spetec and the packaging groups in
' an_imballi, using positional ODBC parameters. Each operation comes in two forms. A public form
' opens a company connection and a transaction, calls its twin that takes an open connection and
' transaction, then commits, or rolls back when the twin reports failure. The twins catch their
' own errors, log them and return False, Nothing or an empty string. That lets a caller chain
' several of them inside one shared transaction and decide for itself whether to commit.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniAnagrafiche

  ''' <summary>
  ''' Turns a possibly Nothing value into text for an ODBC parameter: Nothing becomes an empty
  ''' string and anything else goes through CStr, so optional text arguments never reach the driver
  ''' as a null reference.
  ''' </summary>
  Private Shared Function ValoreTesto(ByVal Valore As Object) As String
    If Valore Is Nothing Then
      Return ""
    End If
    Return CStr(Valore)
  End Function

#Region "Specifiche Tecniche"

  ''' <summary>
  ''' Inserts one technical specification in its own transaction and returns True only if the row
  ''' was written and committed. On any failure nothing from this call stays in the database.
  ''' </summary>
  Public Function InserisciSpecificaTecnica(ByVal Codice As String, ByVal Descrizione As String, ByVal DescrizioneLunga As String, ByVal TipoSpecificaTecnica As TipoSpecificaTecnica, ByVal TipoConfronto As TipoConfronto, _
                                           ByVal Um As String, ByVal ValoriPredefiniti As String, ByVal Decimali As Integer, ByVal DataBase As String, ByVal Tabella As String, ByVal ColonnaCodice As String, ByVal ColonnaDescrizione As String, _
                                           ByVal CondizioneTabella As String, ByVal UtilizzaComeFiltro As Boolean, ByVal VisualizzaWeb As Boolean, ByVal AliasCodice As String, ByVal TipoTolleranza As FunzioniOrdiniProduzione.TipoTolleranza, ByVal Tolleranza As Decimal, _
                                           ByVal TipoDatoEreditato As TipoDatoEreditato, ByVal CondizioneEreditato As String, ByVal Obbligatorio As Boolean) As Boolean

    Dim DBdata As New OdbcConnection
    Dim DBdataTran As OdbcTransaction = Nothing

    Try

      DBdata.ConnectionString = Login.DBAziendaString
      DBdata.Open()
      ' The transaction is created here and passed down, so the insert below joins it and the
      ' commit further on covers it.
      DBdataTran = DBdata.BeginTransaction

      ' The twin swallows its own exceptions and returns False, so this throw is what turns its
      ' failure into a rollback in the Catch below.
      If Not (InserisciSpecificaTecnica(DBdata, DBdataTran, Codice, Descrizione, DescrizioneLunga, TipoSpecificaTecnica, TipoConfronto, Um, ValoriPredefiniti, Decimali, DataBase, Tabella, ColonnaCodice, ColonnaDescrizione, CondizioneTabella, UtilizzaComeFiltro, VisualizzaWeb, AliasCodice, TipoTolleranza, Tolleranza, TipoDatoEreditato, CondizioneEreditato, Obbligatorio)) Then
        Throw New Exception("er_InserisciSpecificaTecnica")
      End If

      DBdataTran.Commit()
      DBdata.Close()

      Return True

    Catch ex As Exception
      ' DBdataTran is still Nothing if the connection failed to open, and then there is nothing to
      ' roll back.
      If DBdataTran IsNot Nothing Then
        ' RollBack Transazione
        DBdataTran.Rollback()
      End If
      Utility.LogRecord(ex, Login.Utente)
      Return False
    Finally
      ' Runs on both paths. After a successful Close it does nothing, and after an exception it
      ' releases the connection the Catch left open.
      If DBdata.State <> ConnectionState.Closed Then
        DBdata.Close()
      End If
    End Try

  End Function
  ''' <summary>
  ''' Writes the specification row inside the caller's connection and transaction without
  ''' committing. It returns False when the licence is invalid, when the insert does not affect
  ''' exactly one row, or when any parameter or database error occurs.
  ''' </summary>
  Public Function InserisciSpecificaTecnica(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Codice As String, ByVal Descrizione As String, ByVal DescrizioneLunga As String, ByVal TipoSpecificaTecnica As TipoSpecificaTecnica, ByVal TipoConfronto As TipoConfronto, _
                                            ByVal Um As String, ByVal ValoriPredefiniti As String, ByVal Decimali As Integer, ByVal DataBase As String, ByVal Tabella As String, ByVal ColonnaCodice As String, ByVal ColonnaDescrizione As String, _
                                            ByVal CondizioneTabella As String, ByVal UtilizzaComeFiltro As Boolean, ByVal VisualizzaWeb As Boolean, ByVal AliasCodice As String, ByVal TipoTolleranza As FunzioniOrdiniProduzione.TipoTolleranza, ByVal Tolleranza As Decimal, _
                                            ByVal TipoDatoEreditato As TipoDatoEreditato, ByVal CondizioneEreditato As String, ByVal Obbligatorio As Boolean) As Boolean

    Try

      ' --- Controllo Licenza
      If Not Login.validLicense Then
        ' Refuses to write anything without a valid licence. The exception is caught below, so the
        ' caller only sees False.
        Throw New Exception("er_validLicense")
      End If

      Dim SQLString As String

      ' The column list and the placeholders must stay in the same order. ODBC binds each "?" by
      ' position, so the AddWithValue calls below must follow this exact sequence: 24 placeholders
      ' for 24 parameters.
      SQLString = "INSERT INTO an_spetec (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,"
      SQLString += "CODICE,DESCRIZIONE,TIPO,TIPOCONFRONTO,UM,VALORIPREDEFINITI,DECIMALI,DB,TABELLA,COLONNACODICE,COLONNADESCRIZIONE,CONDIZIONETABELLA,USAFILTRO,VISUALIZZAWEB,DESCRIZIONELUNGA,ALIASCODICE,TOLLERANZA,TIPOTOLLERANZA,TIPODATOEREDITATO,CONDIZIONEEREDITATO,OBBLIGATORIO)"
      ' INUSE, USERINUSE, PRGINUSE and STATO are fixed literals, so a new specification starts
      ' unlocked and not cancelled. PWDATA takes the database server's clock, not the client's.
      SQLString += " VALUES(0,'','',"
      SQLString += "CURRENT_TIMESTAMP,?,?,"
      SQLString += "?,''," ''Stato
      SQLString += "?,?,?,?,?,?,"

      SQLString += "?,?,?,?,?,?,?,?,?,?,"

      SQLString += "?,?,?,?,?)"

      Dim innerBookingCmd As OdbcCommand

      ' The command is bound to the caller's transaction. ODBC needs this because the connection
      ' already has a transaction open.
      innerBookingCmd = New OdbcCommand(SQLString, DBdata, DBdataTran)
      innerBookingCmd.Parameters.AddWithValue("?", ValoreTesto(Login.Utente))
      innerBookingCmd.Parameters.AddWithValue("?", ValoreTesto(Login.ApplicazioneDelTab))
      innerBookingCmd.Parameters.AddWithValue("?", ValoreTesto(Login.Azienda))
      innerBookingCmd.Parameters.AddWithValue("?", ValoreTesto(Codice))
      innerBookingCmd.Parameters.AddWithValue("?", ValoreTesto(Descrizione))
      ' Both enum arguments go through ValoreTesto and are stored as their text conversion.
      ' TipoTolleranza and TipoDatoEreditato, by contrast, are stored as integers via CInt.
      innerBookingCmd.Parameters.AddWithValue("?", ValoreTesto(TipoSpecificaTecnica))
      innerBookingCmd.Parameters.AddWithValue("?", ValoreTesto(TipoConfronto))
      innerBookingCmd.Parameters.AddWithValue("?", ValoreTesto(Um))
      innerBookingCmd.Parameters.AddWithValue("?", ValoreTesto(ValoriPredefiniti))
      innerBookingCmd.Parameters.AddWithValue("?", Decimali)
      innerBookingCmd.Parameters.AddWithValue("?", ValoreTesto(DataBase))
      innerBookingCmd.Parameters.AddWithValue("?", ValoreTesto(Tabella))
      innerBookingCmd.Parameters.AddWithValue("?", ValoreTesto(ColonnaCodice))
      innerBookingCmd.Parameters.AddWithValue("?", ValoreTesto(ColonnaDescrizione))
      innerBookingCmd.Parameters.AddWithValue("?", ValoreTesto(CondizioneTabella))
      ' USAFILTRO and VISUALIZZAWEB receive the lowercase words "true" or "false", while
      ' OBBLIGATORIO goes through Utility.Convert_BooleanToInt. The three flags are therefore
      ' stored in different forms.
      innerBookingCmd.Parameters.AddWithValue("?", UtilizzaComeFiltro.ToString.ToLower)
      innerBookingCmd.Parameters.AddWithValue("?", VisualizzaWeb.ToString.ToLower)
      innerBookingCmd.Parameters.AddWithValue("?", ValoreTesto(DescrizioneLunga))
      innerBookingCmd.Parameters.AddWithValue("?", ValoreTesto(AliasCodice))
      ' The tolerance is rounded to the specification's own number of decimals, using Math.Round's
      ' default midpoint rule. For example, 0.125 with Decimali 2 gives 0.12 and 1.4567 gives
      ' 1.46. A Decimali below 0 or above 28 makes Math.Round throw, which ends in False.
      innerBookingCmd.Parameters.AddWithValue("?", Math.Round(Tolleranza, Decimali))
      innerBookingCmd.Parameters.AddWithValue("?", CInt(TipoTolleranza))
      innerBookingCmd.Parameters.AddWithValue("?", CInt(TipoDatoEreditato))
      innerBookingCmd.Parameters.AddWithValue("?", ValoreTesto(CondizioneEreditato))
      innerBookingCmd.Parameters.AddWithValue("?", Utility.Convert_BooleanToInt(Obbligatorio))

      ' Exactly one row must be inserted; any other count is treated as failure.
      If innerBookingCmd.ExecuteNonQuery() <> 1 Then
        Throw New Exception("er_InserisciSpecificaTecnica")
      End If

      Return True

    Catch ex As Exception

      Utility.LogRecord(ex, Login.Utente)
      Return False

    End Try

  End Function

  ''' <summary>
  ''' Updates an existing specification in its own transaction, with the same open, commit, rollback
  ''' and close pattern as the insert wrapper. It returns True only after the commit.
  ''' </summary>
  Public Function ModificaSpecificaTecnica(ByVal Codice As String, ByVal Descrizione As String, ByVal DescrizioneLunga As String, ByVal TipoSpecificaTecnica As TipoSpecificaTecnica, ByVal TipoConfronto As TipoConfronto, _
                                           ByVal Um As String, ByVal ValoriPredefiniti As String, ByVal Decimali As Integer, ByVal DataBase As String, ByVal Tabella As String, ByVal ColonnaCodice As String, ByVal ColonnaDescrizione As String, _
                                           ByVal CondizioneTabella As String, ByVal UtilizzaComeFiltro As Boolean, ByVal VisualizzaWeb As Boolean, ByVal AliasCodice As String, ByVal TipoTolleranza As FunzioniOrdiniProduzione.TipoTolleranza, ByVal Tolleranza As Decimal, _
                                           ByVal TipoDatoEreditato As TipoDatoEreditato, ByVal CondizioneEreditato As String, ByVal Obbligatorio As Boolean) As Boolean

    Dim DBdata As New OdbcConnection
    Dim DBdataTran As OdbcTransaction = Nothing

    Try

      DBdata.ConnectionString = Login.DBAziendaString
      DBdata.Open()
      DBdataTran = DBdata.BeginTransaction

      ' The throw converts the twin's False into the Catch branch, which rolls back.
      If Not ModificaSpecificaTecnica(DBdata, DBdataTran, Codice, Descrizione, DescrizioneLunga, TipoSpecificaTecnica, TipoConfronto, Um, ValoriPredefiniti, Decimali, DataBase, Tabella, ColonnaCodice, ColonnaDescrizione, CondizioneTabella, UtilizzaComeFiltro, VisualizzaWeb, AliasCodice, TipoTolleranza, Tolleranza, TipoDatoEreditato, CondizioneEreditato, Obbligatorio) Then
        Throw New Exception("er_ModificaSpecificaTecnica")
      End If

      DBdataTran.Commit()
      DBdata.Close()

      Return True

    Catch ex As Exception
      If DBdataTran IsNot Nothing Then
        ' RollBack Transazione
        DBdataTran.Rollback()
      End If
      Utility.LogRecord(ex, Login.Utente)
      Return False
    Finally
      If DBdata.State <> ConnectionState.Closed Then
        DBdata.Close()
      End If
    End Try

  End Function
  ''' <summary>
  ''' Transaction-aware entry point for updates. It currently delegates everything to
  ''' ModificaSpecificaTecnica_Dati and only adds its own log entry and False when that step fails.
  ''' </summary>
  Public Function ModificaSpecificaTecnica(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Codice As String, ByVal Descrizione As String, ByVal DescrizioneLunga As String, ByVal TipoSpecificaTecnica As TipoSpecificaTecnica, ByVal TipoConfronto As TipoConfronto, _
                                           ByVal Um As String, ByVal ValoriPredefiniti As String, ByVal Decimali As Integer, ByVal DataBase As String, ByVal Tabella As String, ByVal ColonnaCodice As String, ByVal ColonnaDescrizione As String, _
                                           ByVal CondizioneTabella As String, ByVal UtilizzaComeFiltro As Boolean, ByVal VisualizzaWeb As Boolean, ByVal AliasCodice As String, ByVal TipoTolleranza As FunzioniOrdiniProduzione.TipoTolleranza, ByVal Tolleranza As Decimal, _
                                           ByVal TipoDatoEreditato As TipoDatoEreditato, ByVal CondizioneEreditato As String, ByVal Obbligatorio As Boolean) As Boolean

    Try

      ' Modifica i dati di anagrafica
      If Not ModificaSpecificaTecnica_Dati(DBdata, DBdataTran, Codice, Descrizione, DescrizioneLunga, TipoSpecificaTecnica, TipoConfronto, Um, ValoriPredefiniti, Decimali, DataBase, Tabella, ColonnaCodice, ColonnaDescrizione, CondizioneTabella, UtilizzaComeFiltro, VisualizzaWeb, AliasCodice, TipoTolleranza, Tolleranza, TipoDatoEreditato, CondizioneEreditato, Obbligatorio) Then
        Throw New Exception("er_ModificaSpecificaTecnica_Dati")
      End If

      Return True

    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return False
    End Try

  End Function
  ''' <summary>
  ''' Rewrites every editable column of the specification identified by Codice. CODICE, DITTA and
  ''' STATO are not touched, so this update neither renames nor restores a cancelled row.
  ''' </summary>
  Private Function ModificaSpecificaTecnica_Dati(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Codice As String, ByVal Descrizione As String, ByVal DescrizioneLunga As String, ByVal TipoSpecificaTecnica As TipoSpecificaTecnica, ByVal TipoConfronto As TipoConfronto, _
                                           ByVal Um As String, ByVal ValoriPredefiniti As String, ByVal Decimali As Integer, ByVal DataBase As String, ByVal Tabella As String, ByVal ColonnaCodice As String, ByVal ColonnaDescrizione As String, _
                                           ByVal CondizioneTabella As String, ByVal UtilizzaComeFiltro As Boolean, ByVal VisualizzaWeb As Boolean, ByVal AliasCodice As String, ByVal TipoTolleranza As FunzioniOrdiniProduzione.TipoTolleranza, ByVal Tolleranza As Decimal, _
                                           ByVal TipoDatoEreditato As TipoDatoEreditato, ByVal CondizioneEreditato As String, ByVal Obbligatorio As Boolean) As Boolean

    Try

      Dim SQLString As String

      ' The SET list has 22 placeholders plus one for CODICE in the WHERE clause. Here
      ' TIPOTOLLERANZA comes before TOLLERANZA, the reverse of the insert, and the parameters
      ' below follow this order.
      SQLString = "UPDATE an_spetec"
      SQLString += " SET PWDATA=CURRENT_TIMESTAMP,"
      SQLString += " PWUTENTE=?,"
      SQLString += " PWPROGRAMMA=?,"
      SQLString += " DESCRIZIONE=?,"
      SQLString += " DESCRIZIONELUNGA=?,"
      SQLString += " TIPO=?,"
      SQLString += " TIPOCONFRONTO=?,"
      SQLString += " UM=?,"
      SQLString += " VALORIPREDEFINITI=?,"
      SQLString += " DECIMALI=?,"
      SQLString += " DB=?,"
      SQLString += " TABELLA=?,"
      SQLString += " COLONNACODICE=?,"
      SQLString += " COLONNADESCRIZIONE=?,"
      SQLString += " CONDIZIONETABELLA=?,"
      SQLString += " USAFILTRO=?,"
      SQLString += " VISUALIZZAWEB=?,"
      SQLString += " ALIASCODICE=?,"
      SQLString += " TIPOTOLLERANZA=?,"
      SQLString += " TOLLERANZA=?,"
      SQLString += " TIPODATOEREDITATO=?,"
      SQLString += " CONDIZIONEEREDITATO=?, "
      SQLString += " OBBLIGATORIO=?"
      ' The row is matched on CODICE alone; DITTA is not part of the condition.
      SQLString += " WHERE CODICE=?"

      Dim mySQLCmd As OdbcCommand
      mySQLCmd = New OdbcCommand(SQLString, DBdata, DBdataTran)
      ' Parameters are added in the same order as the SET list, then Codice last for the WHERE.
      ' Reordering either side would silently write values into the wrong columns.
      mySQLCmd.Parameters.AddWithValue("?", ValoreTesto(Login.Utente))
      mySQLCmd.Parameters.AddWithValue("?", ValoreTesto(Login.ApplicazioneDelTab))
      mySQLCmd.Parameters.AddWithValue("?", ValoreTesto(Descrizione))
      mySQLCmd.Parameters.AddWithValue("?", ValoreTesto(DescrizioneLunga))
      mySQLCmd.Parameters.AddWithValue("?", ValoreTesto(TipoSpecificaTecnica))
      mySQLCmd.Parameters.AddWithValue("?", ValoreTesto(TipoConfronto))
      mySQLCmd.Parameters.AddWithValue("?", ValoreTesto(Um))
      mySQLCmd.Parameters.AddWithValue("?", ValoreTesto(ValoriPredefiniti))
      mySQLCmd.Parameters.AddWithValue("?", Decimali)
      mySQLCmd.Parameters.AddWithValue("?", ValoreTesto(DataBase))
      mySQLCmd.Parameters.AddWithValue("?", ValoreTesto(Tabella))
      mySQLCmd.Parameters.AddWithValue("?", ValoreTesto(ColonnaCodice))
      mySQLCmd.Parameters.AddWithValue("?", ValoreTesto(ColonnaDescrizione))
      mySQLCmd.Parameters.AddWithValue("?", ValoreTesto(CondizioneTabella))
      mySQLCmd.Parameters.AddWithValue("?", UtilizzaComeFiltro.ToString.ToLower)
      mySQLCmd.Parameters.AddWithValue("?", VisualizzaWeb.ToString.ToLower)
      mySQLCmd.Parameters.AddWithValue("?", ValoreTesto(AliasCodice))
      ' TipoTolleranza is bound before the rounded tolerance, matching the UPDATE column order
      ' above.
      mySQLCmd.Parameters.AddWithValue("?", CInt(TipoTolleranza))
      mySQLCmd.Parameters.AddWithValue("?", Math.Round(Tolleranza, Decimali))
      mySQLCmd.Parameters.AddWithValue("?", CInt(TipoDatoEreditato))
      mySQLCmd.Parameters.AddWithValue("?", ValoreTesto(CondizioneEreditato))
      mySQLCmd.Parameters.AddWithValue("?", Utility.Convert_BooleanToInt(Obbligatorio))
      mySQLCmd.Parameters.AddWithValue("?", ValoreTesto(Codice))

      ' A count other than one fails the update. Zero means no row has that CODICE, and more than
      ' one means the code is not unique across the table.
      If mySQLCmd.ExecuteNonQuery <> 1 Then
        Throw New Exception("er_ModificaParametroMacchina_Dati")
      End If

      Return True

    Catch ex As Exception

      Utility.LogRecord(ex, Login.Utente)
      Return False

    End Try

  End Function

  ''' <summary>
  ''' Cancels a specification by flag rather than deleting it, inside its own transaction, and
  ''' returns True only after the commit.
  ''' </summary>
  Public Function AnnullaSpecificaTecnica(ByVal Codice As String) As Boolean

    Dim DBdata As New OdbcConnection
    Dim DBdataTran As OdbcTransaction = Nothing

    Try

      DBdata.ConnectionString = Login.DBAziendaString
      DBdata.Open()
      DBdataTran = DBdata.BeginTransaction

      ' Same pattern as the other wrappers: a False from the twin is rethrown so that the Catch
      ' rolls back.
      If Not AnnullaSpecificaTecnica(DBdata, DBdataTran, Codice) Then
        Throw New Exception("er_AnnullaSpecificaTecnica")
      End If

      DBdataTran.Commit()
      DBdata.Close()

      Return True

    Catch ex As Exception
      ' RollBack Transazione
      If DBdataTran IsNot Nothing Then
        DBdataTran.Rollback()
      End If
      Utility.LogRecord(ex, Login.Utente)
      Return False
    Finally
      If DBdata.State <> ConnectionState.Closed Then
        DBdata.Close()
      End If
    End Try

  End Function
  ''' <summary>
  ''' Marks the specification with Codice as cancelled by setting STATO to "A" through
  ''' Utility.SetFlag, within the caller's transaction.
  ''' </summary>
  Public Function AnnullaSpecificaTecnica(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Codice As String) As Boolean

    Try
      ' Setto il flag di annullamento
      Dim Where As New System.Collections.Specialized.StringCollection
      ' The condition is built as text, not as a parameter. Codice is passed through
      ' Utility.ValidateString before being quoted, and a Nothing code becomes an empty string.
      Where.Add("CODICE='" & Utility.ValidateString(If(Codice, ""), MatchType.Accurate) & "'")

      ' SetFlag's result is compared with 1: only a result of exactly one counts as success, and
      ' any other value is treated as failure.
      If Utility.SetFlag(DBdata, DBdataTran, "an_spetec", "A", "STATO", Where) <> 1 Then
        Throw New Exception("er_AnnullaSpecificaTecnica")
      End If
      Return True

    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return False
    End Try

  End Function

  ''' <summary>
  ''' Restores a cancelled specification in its own transaction, mirroring AnnullaSpecificaTecnica.
  ''' </summary>
  Public Function RipristinaSpecificaTecnica(ByVal Codice As String) As Boolean

    Dim DBdata As New OdbcConnection
    Dim DBdataTran As OdbcTransaction = Nothing

    Try

      DBdata.ConnectionString = Login.DBAziendaString
      DBdata.Open()
      DBdataTran = DBdata.BeginTransaction

      If Not RipristinaSpecificaTecnica(DBdata, DBdataTran, Codice) Then
        Throw New Exception("er_RipristinaSpecificaTecnica")
      End If

      DBdataTran.Commit()
      DBdata.Close()

      Return True

    Catch ex As Exception
      ' RollBack Transazione
      If DBdataTran IsNot Nothing Then
        DBdataTran.Rollback()
      End If
      Utility.LogRecord(ex, Login.Utente)
      Return False
    Finally
      If DBdata.State <> ConnectionState.Closed Then
        DBdata.Close()
      End If
    End Try

  End Function
  ''' <summary>
  ''' Clears the cancellation mark by writing an empty STATO through Utility.SetFlag, within the
  ''' caller's transaction.
  ''' </summary>
  Public Function RipristinaSpecificaTecnica(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Codice As String) As Boolean

    Try
      ' Elimina il flag di annullamento
      Dim where As New System.Collections.Specialized.StringCollection
      where.Add("CODICE='" & Utility.ValidateString(If(Codice, ""), MatchType.Accurate) & "'")

      ' An empty string is the same STATO value the insert writes for a new row, so a restored
      ' specification looks like a freshly created one.
      If Utility.SetFlag(DBdata, DBdataTran, "an_spetec", "", "STATO", where) <> 1 Then
        Throw New Exception("er_RipristinaSpecificaTecnica")
      End If

      Return True

    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return False
    End Try

  End Function

#End Region

#Region "GruppoImballi"
  ''' <summary>
  ''' Builds a GruppoImballi from the row the enumerator currently points to. The caller must
  ''' already have called MoveNext. Columns are read by name and converted to the properties' types
  ''' by late binding.
  ''' </summary>
  Private Function RiempiStrutturaGruppoImballi(ByVal RigheDati As IEnumerator) As FunzioniAnagrafiche.GruppoImballi

    Try

      ' A missing column or a value that cannot be converted to its property type throws. The
      ' Catch logs it and returns Nothing in place of a partly filled object.
      Return New FunzioniAnagrafiche.GruppoImballi With {
                                      .Codice = RigheDati.Current("CODICE"),
                                      .Descrizione = RigheDati.Current("DESCRIZIONE"),
                                      .TipoGruppoImballi = RigheDati.Current("TIPOGRUPPOIMBALLI"),
                                      .Capacita = RigheDati.Current("CAPACITA"),
                                      .Nota = RigheDati.Current("NOTA"),
                                      .ScontoImballo = RigheDati.Current("SCONTOIMBALLO")
                                        }

    Catch ex As Exception

      Utility.LogRecord(ex, Login.Utente)
      Return Nothing

    End Try

  End Function

  ''' <summary>
  ''' Reads one packaging group on a connection of its own, without a transaction. It returns
  ''' Nothing on error.
  ''' </summary>
  Public Function RecuperaGruppoImballi(ByVal Codice As String) As FunzioniAnagrafiche.GruppoImballi

    Dim DBSicurezza As New Odbc.OdbcConnection

    Try

      ' Effettuo la connessione
      DBSicurezza.ConnectionString = Login.DBAziendaString
      DBSicurezza.Open()

      ' Nothing is passed as the transaction, so the reading overload builds its command without
      ' one.
      Dim Risposta As GruppoImballi = RecuperaGruppoImballi(DBSicurezza, Nothing, Codice)

      DBSicurezza.Close()

      Return Risposta

    Catch ex As Exception

      Utility.LogRecord(ex, Login.Utente)
      Return Nothing

    Finally

      If DBSicurezza.State <> ConnectionState.Closed Then
        DBSicurezza.Close()
      End If

    End Try

  End Function
  ''' <summary>
  ''' Convenience overload for a caller that already has an open connection but no transaction.
  ''' </summary>
  Public Function RecuperaGruppoImballi(ByRef DBdata As OdbcConnection, ByVal Codice As String) As FunzioniAnagrafiche.GruppoImballi

    Try

      Return RecuperaGruppoImballi(DBdata, Nothing, Codice)

    Catch ex As Exception

      Utility.LogRecord(ex, Login.Utente)
      Return Nothing

    End Try

  End Function
  ''' <summary>
  ''' Looks up a packaging group by code, allowing rows shared by all companies (empty DITTA) as
  ''' well as rows of the current company. A missing code gives an empty GruppoImballi, not Nothing,
  ''' and Nothing is reserved for errors.
  ''' </summary>
  Public Function RecuperaGruppoImballi(ByRef DBdata As OdbcConnection, ByRef DBTran As Odbc.OdbcTransaction, ByVal Codice As String) As FunzioniAnagrafiche.GruppoImballi

    Try

      Dim Risposta As New GruppoImballi

      ' DITTA='' takes in shared rows, so one code can match both a shared row and a company row.
      Dim SQLString As String = "SELECT * FROM an_imballi WHERE (DITTA='' OR DITTA=?)"
      SQLString += " AND CODICE=?"

      Dim DBCmd As Odbc.OdbcCommand = Nothing
      ' A transaction is attached only when one is given. An open transaction on the connection
      ' requires the command to carry it.
      If DBTran IsNot Nothing Then
        DBCmd = New Odbc.OdbcCommand(SQLString, DBdata, DBTran)
      Else
        DBCmd = New Odbc.OdbcCommand(SQLString, DBdata)
      End If
      DBCmd.Parameters.AddWithValue("?", ValoreTesto(Login.Azienda))
      DBCmd.Parameters.AddWithValue("?", ValoreTesto(Codice))

      Dim DB_Adap As New Odbc.OdbcDataAdapter(DBCmd)
      Dim DB_Data As New DataTable

      DB_Adap.Fill(DB_Data)
      ' The DataRowCollection enumerator is passed as a whole, so RiempiStrutturaGruppoImballi
      ' reads its current row.
      Dim TmpRowsDati As IEnumerator = DB_Data.Rows.GetEnumerator()

      ' Each row overwrites the previous result, so the last row returned wins. There is no ORDER
      ' BY, so with a shared and a company row, which one is kept depends on the order the
      ' database returns them.
      While TmpRowsDati.MoveNext()
        Risposta = RiempiStrutturaGruppoImballi(TmpRowsDati)
      End While

      ' If the loop never ran, this is the freshly constructed, empty GruppoImballi.
      Return Risposta

    Catch ex As Exception

      Utility.LogRecord(ex, Login.Utente)
      Return Nothing

    End Try
  End Function

  ''' <summary>
  ''' Creates a packaging group in its own transaction. It returns the code actually used, which may
  ''' be generated, or an empty string on failure.
  ''' </summary>
  Public Function InserisciGruppoImballi(ByVal Codice As String, ByVal Descrizione As String, ByVal TipoGruppoImballi As String, ByVal Capacita As Decimal, ByVal Nota As String, ByVal ScontoImballo As Decimal, Optional ByVal Codifica As String = "GI") As String

    Dim DBdata As New OdbcConnection
    Dim DBdataTran As OdbcTransaction = Nothing

    Try

      DBdata.ConnectionString = Login.DBAziendaString
      DBdata.Open()
      DBdataTran = DBdata.BeginTransaction

      ' Codice is replaced by the twin's result, so a blank input code comes back as the generated
      ' one.
      Codice = InserisciGruppoImballi(DBdata, DBdataTran, Codice, Descrizione, TipoGruppoImballi, Capacita, Nota, ScontoImballo, Codifica)
      ' An empty result is the twin's failure signal; it is rethrown here to trigger the rollback.
      If If(Codice, "").Trim() = "" Then
        Throw New Exception("er_InserisciGruppoImballi")
      End If

      DBdataTran.Commit()
      DBdata.Close()

      Return Codice

    Catch ex As Exception
      If DBdataTran IsNot Nothing Then
        ' RollBack Transazione
        DBdataTran.Rollback()
      End If
      Utility.LogRecord(ex, Login.Utente)
      Return ""
    Finally
      If DBdata.State <> ConnectionState.Closed Then
        DBdata.Close()
      End If
    End Try

  End Function

  ''' <summary>
  ''' Assigns a code when none is given, inserts the row in the caller's transaction and returns
  ''' that code, or an empty string on any failure.
  ''' </summary>
  Public Function InserisciGruppoImballi(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Codice As String, ByVal Descrizione As String, ByVal TipoGruppoImballi As String, ByVal Capacita As Decimal, ByVal Nota As String, ByVal ScontoImballo As Decimal, Optional ByVal Codifica As String = "GI") As String

    Try
      ' AUTOINCREMENTO CODICE
      If If(Codice, "").Trim() = "" Then
        ' Fallback code when the company has no codes yet, for example "GI000001" with the default
        ' prefix.
        Codice = Codifica & "000001"

        ' SUBSTRING from position 3 skips exactly two characters, so this reads the number
        ' correctly for two-character prefixes such as "GI". The maximum is taken over all of the
        ' company's codes whatever their prefix, and any code whose remainder is not numeric makes
        ' the CAST fail and the insert return an empty string.
        Dim SQLString As String = "SELECT MAX(CAST(SUBSTRING(CODICE,3,20) AS DECIMAL)) FROM an_imballi WHERE DITTA=?"

        Dim SQLCmd As New OdbcCommand(SQLString, DBdata, DBdataTran)
        SQLCmd.Parameters.AddWithValue("?", ValoreTesto(Login.Azienda))
        Dim newID As Object = SQLCmd.ExecuteScalar

        ' MAX returns NULL when the company has no rows, and then the fallback code is kept.
        If newID IsNot Nothing AndAlso newID IsNot DBNull.Value Then
          ' Example: a highest code of "GI000041" yields 41, so the new code is "GI000042".
          ' PadLeft only pads, so values past 999999 give seven or more digits.
          Codice = Codifica & (Integer.Parse(newID) + 1).ToString.PadLeft(6, "0")
        End If
      End If

      ' The data step returns the code it wrote or an empty string; the check below turns the
      ' empty string into an exception.
      Codice = InserisciGruppoImballi_Dati(DBdata, DBdataTran, Codice, Descrizione, TipoGruppoImballi, Capacita, Nota, ScontoImballo)
      If Codice.Trim() = "" Then
        Throw New Exception("er_InserisciGruppoImballi_Dati")
      End If

      Return Codice

    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return ""
    End Try

  End Function
  ''' <summary>
  ''' Inserts the packaging group row exactly as given, without generating anything, and returns
  ''' Codice on success or an empty string on failure.
  ''' </summary>
  Private Function InserisciGruppoImballi_Dati(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Codice As String, ByVal Descrizione As String, ByVal TipoGruppoImballi As String, ByVal Capacita As Decimal, ByVal Nota As String, ByVal ScontoImballo As Decimal) As String

    Try

      ' Same fixed literals as the specification insert: unlocked, with a server timestamp and an
      ' empty STATO.
      Dim SQLString As String = "INSERT INTO an_imballi (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,"
      SQLString += "CODICE,DESCRIZIONE,TIPOGRUPPOIMBALLI,CAPACITA,NOTA,SCONTOIMBALLO)"
      SQLString += " VALUES(0,'','',"
      SQLString += "CURRENT_TIMESTAMP,?,?,"
      SQLString += "?,''," ''Stato
      SQLString += "?,?,?,?,?,?)"

      Dim ExecCmd As OdbcCommand

      ExecCmd = New OdbcCommand(SQLString, DBdata, DBdataTran)
      ExecCmd.Parameters.AddWithValue("?", ValoreTesto(Login.Utente))
      ExecCmd.Parameters.AddWithValue("?", ValoreTesto(Login.ApplicazioneDelTab))
      ExecCmd.Parameters.AddWithValue("?", ValoreTesto(Login.Azienda))
      ExecCmd.Parameters.AddWithValue("?", ValoreTesto(Codice))
      ExecCmd.Parameters.AddWithValue("?", ValoreTesto(Descrizione))
      ExecCmd.Parameters.AddWithValue("?", ValoreTesto(TipoGruppoImballi))
      ' Capacity and discount are rounded to six decimals before binding, for example 2.12345678
      ' becomes 2.123457.
      ExecCmd.Parameters.AddWithValue("?", Math.Round(Capacita, 6))
      ExecCmd.Parameters.AddWithValue("?", ValoreTesto(Nota))
      ExecCmd.Parameters.AddWithValue("?", Math.Round(ScontoImballo, 6))

      ' Exactly one inserted row is required. A duplicate key or other database error throws
      ' earlier and reaches the same Catch.
      If ExecCmd.ExecuteNonQuery() <> 1 Then
        Throw New Exception("er_InserisciGruppoImballi_Dati")
      End If

      ' Returning the code, not True, lets the callers above both check success and learn the
      ' generated value.
      Return Codice

    Catch ex As Exception

      Utility.LogRecord(ex, Login.Utente)
      Return ""

    End Try

  End Function


#End Region


End Class
