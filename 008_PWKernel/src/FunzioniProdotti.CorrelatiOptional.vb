' Manages product-to-product links in the an_prod_coll and an_prod_opt tables, and reads
' per-company configuration rows for additional product parameters from pw_prod_confpagg. Most
' operations come in pairs. A public overload opens a connection from Login.DBAziendaString,
' starts a transaction, calls the overload that takes the connection and transaction, then commits
' or rolls back. The inner overload logs any exception and reports failure as False or Nothing.
' Because inner overloads accept an existing connection and transaction, they can be chained so
' that a multi-step change commits or rolls back as a whole, such as a comma-separated list of
' optionals or the rewrite of every product in a grid.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniProdotti

#Region "Prodotti Correlati"
    ''' <summary>
    ''' Elimina dalla tabella an_prod_coll i legami  da prodotto a prodotto
    ''' </summary>
    Public Function EliminaProdottoCorrelato(ByVal CodiceProdotto As String, ByVal CodiceProdottoCorrelato As String, ByVal RiallineaProdDaGriglia As Boolean) As Boolean
        ' The connection and transaction belong to this overload. A False from the inner call is
        ' turned into an exception so that the single catch rolls back everything done under the
        ' transaction, including any grid realignment.
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()

            If Not EliminaProdottoCorrelato(DBdata, DBdataTran, CodiceProdotto, CodiceProdottoCorrelato, RiallineaProdDaGriglia) Then
                Throw New Exception("er_EliminaProdottoCorrelato")
            End If
            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' DBdataTran stays Nothing when Open or BeginTransaction fails, so the rollback is
            ' skipped in that case and only the log entry is written.
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Return False
        Finally
            ' Closes the connection on the failure paths; on success it was already closed right
            ' after Commit.
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Elimina dalla tabella an_prod_coll i legami  da prodotto a prodotto
    ''' </summary>
    Public Function EliminaProdottoCorrelato(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceProdotto As String, ByVal CodiceProdottoCorrelato As String, ByVal RiallineaProdDaGriglia As Boolean) As Boolean
        Try
            Dim LegamiClass As New FunzioniLegami(Login)
            Dim CodiceLegamePadreF As String = CodiceProdotto
            Dim CodiceLegameFiglioF As String = CodiceProdottoCorrelato
            ' Only a return of -1 from EliminaLegame counts as failure, so any other value,
            ' including 0, lets the method go on. EliminaOptional is stricter and demands a
            ' positive result.
            If LegamiClass.EliminaLegame(DBdata, DBdataTran, "an_prod_coll", CodiceLegamePadreF, "PRODOTTO", FunzioniLegami.TipiLegami.Entrambi, CodiceLegameFiglioF, "PRODOTTO", FunzioniLegami.FiltroLegame.Uguaglianza, False) = -1 Then
                Throw New Exception("er_EliminaLegame")
            End If
            'Rendo coerente anche la relazione sul padre/figlio opposto (normalmente non servirebbe ma in passato sono andati di storto alcuni inserimenti)
            If RiallineaProdDaGriglia Then
                ' Runs inside the same transaction as the deletion above, so a failed realignment
                ' also undoes the deletion once the caller rolls back.
                If Not RiallineaProdCorrelatiProdDaGriglia(DBdata, DBdataTran, CodiceProdotto) Then
                    Throw New Exception("er_RiallineaProdCorrelatiProdDaGriglia")
                End If
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    'verifica coerenza del caso in cui prodotto A in griglia 1 seleziona un prodotto B in griglia 2 
    Public Function RiallineaProdCorrelatiProdDaGriglia(ByVal CodiceProdotto As String) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        ' Same wrapper pattern as the other public overloads: a private connection and transaction
        ' around the overload that does the work.
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()

            If Not RiallineaProdCorrelatiProdDaGriglia(DBdata, DBdataTran, CodiceProdotto) Then
                Throw New Exception("er_RiallineaProdCorrelatiProdDaGriglia")
            End If

            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    Public Function RiallineaProdCorrelatiProdDaGriglia(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceProdotto As String) As Boolean
        Try
            ' The product counts as not found when the returned code differs from the requested
            ' one. If PrelevaProdotto returns Nothing, the property access throws and the catch
            ' returns False.
            Dim _Prodotto As Prodotto = PrelevaProdotto(DBdata, DBdataTran, CodiceProdotto, False, False)

            If _Prodotto.Codice <> CodiceProdotto Then
                Throw New Exception("er_PrelevaProdotto")
            End If

            If (_Prodotto.CodiceGriglia Is Nothing OrElse _Prodotto.CodiceGriglia.Trim = "") Then 'se il prodotto non ha qui i suoi figli, nulla da fare
                Return True
            End If

            ' The products sharing CodiceParte1 and CodiceParte2 with this one form the grid whose
            ' correlated lists are rewritten. The next overload skips any entry whose code equals
            ' the product itself.
            Dim ListaProdottiDaGriglia As ArrayList = RecuperaListaProdottiDaCodiceParte(DBdata, DBdataTran, _Prodotto.CodiceParte1, _Prodotto.CodiceParte2)

            Dim Risultato As Boolean = RiallineaProdCorrelatiProdDaGriglia(DBdata, DBdataTran, CodiceProdotto, ListaProdottiDaGriglia)
            If Not Risultato Then
                Throw New Exception("er_RiallineaProdCorrelatiProdDaGriglia")
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Copies the current product's correlated codes onto every other product in the grid list,
    ''' replacing each sibling's list with the same comma-separated string. Example: the links for
    ''' P1 yield P1, A and B, so the string becomes "A,B," and is trimmed to "A,B". Siblings G1 and
    ''' G2 then each end up correlated to A and B only.
    ''' </summary>
    Public Function RiallineaProdCorrelatiProdDaGriglia(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceProdotto As String, ByVal ListaProdottiDaGriglia As ArrayList) As Boolean
        Try
            Dim LegamiClass As New FunzioniLegami(Login)
            'vedo se ho questo prodotto in griglia a sua volta con cod prodotto attuale
            'se non ce li ho, li azzero
            Dim Codici As New System.Collections.Specialized.StringCollection
            Codici.Add(CodiceProdotto)
            Dim CodiciProdottiCorrelatiInCurrentProdotto As System.Collections.Specialized.StringCollection
            Dim CodiciProdottiCorrelatiInCurrentProdottoStr As String = ""
            ' Reads the codes linked to CodiceProdotto in an_prod_coll. Any entry equal to the
            ' product's own code is filtered out in the loop below, so a product is never copied
            ' as correlated to itself.
            CodiciProdottiCorrelatiInCurrentProdotto = LegamiClass.RecuperaLegameCodice(DBdata, DBdataTran, "an_prod_coll", Codici, "PRODOTTO", FunzioniLegami.TipiLegami.Entrambi, FunzioniLegami.FiltroLegame.Uguaglianza, "", False)

            For Each CodiceCorrelato As String In CodiciProdottiCorrelatiInCurrentProdotto
                ' The comparison uses the trimmed code, but the code is appended exactly as
                ' returned.
                If Trim(CodiceCorrelato) <> CodiceProdotto Then
                    CodiciProdottiCorrelatiInCurrentProdottoStr &= CodiceCorrelato & ","
                End If
            Next

            'aggiorno i prodotti correlati in griglia
            For Each Griglia As Prodotto In ListaProdottiDaGriglia
                If Griglia.Codice <> CodiceProdotto Then
                    ' The sibling's current list is cleared before the new one is inserted, so
                    ' codes no longer linked to the current product disappear from the sibling as
                    ' well.
                    If Not EliminaListaProdottiCorrelati(DBdata, DBdataTran, Griglia.Codice, False) Then
                        Throw New Exception("er_EliminaListaProdottiCorrelati")
                    End If
                    Dim ListaCodiciCorrelati As String = CodiciProdottiCorrelatiInCurrentProdottoStr
                    ' Drops the trailing comma left by the build loop. When there are no
                    ' correlated codes, the string stays empty and is passed on as is.
                    If CodiciProdottiCorrelatiInCurrentProdottoStr.EndsWith(",") Then ListaCodiciCorrelati = ListaCodiciCorrelati.Remove(ListaCodiciCorrelati.Length - 1, 1)
                    ' Any failure throws, and the caller's rollback also undoes the siblings
                    ' already rewritten in earlier iterations.
                    If Not InserisciListaProdottiCorrelati(DBdata, DBdataTran, Griglia.Codice, ListaCodiciCorrelati, False) Then
                        Throw New Exception("er_InserisciListaProdottiCorrelati")
                    End If
                End If
            Next
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region

#Region "Prodotto Parent-Optional"

#Region "Inserimento"
    ''' <summary>
    '''  Inserisce nella tabella an_prod_opt il legame tra i codici passati
    ''' </summary>
    Public Function InserisciOptional(ByVal CodiceProdotto As String, ByVal CodiceOptional As String, ByVal RiallineaProdDaGriglia As Boolean) As Boolean
        ' The inner overload returns False without an exception when the optional code is absent
        ' from an_prod; here that becomes a thrown error and a rollback.
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()

            If Not InserisciOptional(DBdata, DBdataTran, CodiceProdotto, CodiceOptional, RiallineaProdDaGriglia) Then
                Throw New Exception("er_InserisciOptional")
            End If
            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    '''  Inserisce nella tabella an_prod_opt il legame tra i codici passati
    ''' </summary>
    Public Function InserisciOptional(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceProdotto As String, ByVal CodiceOptional As String, ByVal RiallineaProdDaGriglia As Boolean) As Boolean
        Try
            Dim LegamiClass As New FunzioniLegami(Login)
            'controllo che il prodotto optional esista
            Dim SQLString As String = "SELECT COUNT(*) FROM an_prod WHERE CODICE=?"
            Dim DBcommand As New OdbcCommand(SQLString, DBdata, DBdataTran)
            DBcommand.Parameters.AddWithValue("@CODICE", CodiceOptional & "")
            ' When the count is 0, the method returns False without logging, so callers cannot
            ' tell a missing optional from a failed insert.
            If DBcommand.ExecuteScalar > 0 Then
                'Inserimento del legame
                Dim CodiceLegameFiglioF As String = CodiceOptional
                ' The product is stored as the parent and the optional as the child, both typed
                ' PRODOTTO.
                Dim Risultato As Boolean = LegamiClass.InserisciLegame(DBdata, DBdataTran, "an_prod_opt", CodiceProdotto, CodiceLegameFiglioF, "PRODOTTO", "PRODOTTO", False)
                If Not Risultato Then
                    Throw New Exception("er_InserisciOptional")
                End If

                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    '''  Inserisce nella tabella an_prod_opt i legami tra il codice passato e l'elenco di optional
    ''' </summary>
    ''' <param name="ListaOptional">Lista di codici separati da ,</param>
    Public Function InserisciListaOptional(ByVal CodiceProdotto As String, ByVal ListaOptional As String, ByVal RiallineaProdDaGriglia As Boolean) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()

            ' The whole list is inserted under one transaction, so one bad code leaves an_prod_opt
            ' unchanged.
            If Not InserisciListaOptional(DBdata, DBdataTran, CodiceProdotto, ListaOptional, RiallineaProdDaGriglia) Then
                Throw New Exception("er_InserisciListaOptional")
            End If
            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    '''  Inserisce nella tabella an_prod_opt i legami tra il codice passato e l'elenco di optional
    ''' </summary>
    ''' <param name="ListaOptional">Lista di codici separati da ,</param>
    Public Function InserisciListaOptional(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceProdotto As String, ByVal ListaOptional As String, ByVal RiallineaProdDaGriglia As Boolean) As Boolean
        Try
            Dim LegamiClass As New FunzioniLegami(Login)
            ' Example: "A,,B " is trimmed to "A,,B" and split into "A", "" and "B". The empty
            ' entry is skipped, and A and B are inserted one at a time.
            Dim Optionals As String() = Trim(ListaOptional).Split(",")
            For Each [Optional] As String In Optionals
                If Trim([Optional]) <> "" Then
                    ' The entry is passed untrimmed, so "A, B" sends " B" to the existence check.
                    ' The first code that is missing or fails to insert stops the loop, and the
                    ' outer transaction rolls back the codes already inserted.
                    If Not InserisciOptional(DBdata, DBdataTran, CodiceProdotto, [Optional], False) Then
                        Throw New Exception("er_InserisciOptional")
                    End If
                End If
            Next
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
#End Region

#Region "Eliminazione"
    ''' <summary>
    ''' Elimina l'elenco di optional passato
    ''' </summary>
    Public Function EliminaListaOptional(ByVal CodiceProdotto As String, ByVal RiallineaProdDaGriglia As Boolean) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()

            ' Clears all optionals of the product inside its own transaction.
            If Not EliminaListaOptional(DBdata, DBdataTran, CodiceProdotto, RiallineaProdDaGriglia) Then
                Throw New Exception("er_EliminaListaOptional")
            End If

            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Elimina l'elenco di optional passato
    ''' </summary>
    Public Function EliminaListaOptional(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceProdotto As String, ByVal RiallineaProdDaGriglia As Boolean) As Boolean
        Try
            Dim LegamiClass As New FunzioniLegami(Login)
            Dim CodiceLegamePadreF As String = CodiceProdotto
            ' Only the parent code is given, with an empty child code and type and
            ' TipiLegami.Padre. Because -1 is the only failure, a product with no optionals still
            ' returns True.
            Dim Risultato As Integer = LegamiClass.EliminaLegame(DBdata, DBdataTran, "an_prod_opt", CodiceLegamePadreF, "PRODOTTO", FunzioniLegami.TipiLegami.Padre, "", "", FunzioniLegami.FiltroLegame.Uguaglianza, False)
            If Risultato = -1 Then
                Throw New Exception("er_EliminaLegame")
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    '''  Elimina nella tabella an_prod_opt il legame tra i codici passati
    ''' </summary>
    Public Function EliminaOptional(ByVal CodiceProdotto As String, ByVal CodiceOptional As String, ByVal RiallineaProdDaGriglia As Boolean) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()

            ' Fails, and so rolls back, whenever the inner overload finds no link to remove.
            If Not EliminaOptional(DBdata, DBdataTran, CodiceProdotto, CodiceOptional, RiallineaProdDaGriglia) Then
                Throw New Exception("er_EliminaOptional")
            End If
            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function


    ''' <summary>
    '''  Elimina nella tabella an_prod_opt il legame tra i codici passati
    ''' </summary>
    Public Function EliminaOptional(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceProdotto As String, ByVal CodiceOptional As String, ByVal RiallineaProdDaGriglia As Boolean) As Boolean
        Try
            Dim LegamiClass As New FunzioniLegami(Login)
            Dim CodiceLegamePadreF As String = CodiceProdotto
            Dim CodiceLegameFiglioF As String = CodiceOptional
            ' EliminaLegame must report more than 0, so asking to remove a link that is not
            ' present counts as an error. Within this file, this is the only delete that treats 0
            ' as a failure.
            Dim Risultato As Boolean = LegamiClass.EliminaLegame(DBdata, DBdataTran, "an_prod_opt", CodiceLegamePadreF, "PRODOTTO", FunzioniLegami.TipiLegami.Padre, CodiceLegameFiglioF, "PRODOTTO", FunzioniLegami.FiltroLegame.Uguaglianza, False) > 0
            If Not Risultato Then
                Throw New Exception("er_EliminaLegame")
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region

#End Region

#Region "Parametri Aggiuntivi Prodotti"

#Region "configurazione"

    ''' <summary>
    ''' Maps the row that the enumerator currently points at into a configuration entry. The caller
    ''' must already have advanced the enumerator with MoveNext.
    ''' </summary>
    Private Function RiempiStrutturaConfigurazioneParametroAggiuntivoProdotti(ByVal RigheDati As IEnumerator) As FunzioniProdotti.ConfigurazioneParametroAggiuntivoProdotti
        Try
            Dim RigaDatiCorrente As ConfigurazioneParametroAggiuntivoProdotti = Nothing

            ' Concatenating with "" turns DBNull column values into empty strings before they are
            ' assigned.
            RigaDatiCorrente.Campo = RigheDati.Current("CAMPO") & ""
            RigaDatiCorrente.TipologiaCampo = Utility.RecuperaTipologiaCampoDaCodice(RigheDati.Current("TIPO") & "")
            RigaDatiCorrente.Valore = RigheDati.Current("VALORE") & ""
            RigaDatiCorrente.DataBase = RigheDati.Current("DB") & ""
            RigaDatiCorrente.CampoCodice = RigheDati.Current("CAMPOCODICE") & ""
            RigaDatiCorrente.CampoDescrizione = RigheDati.Current("CAMPODESCRIZIONE") & ""
            RigaDatiCorrente.CondizioneRicerca = RigheDati.Current("CONDIZIONE") & ""
            RigaDatiCorrente.Obbligatorio = RigheDati.Current("OBBLIGATORIO") & ""
            RigaDatiCorrente.Ordine = RigheDati.Current("ORDINE") & ""
            ' The two flags are set only when the column holds non-blank text, otherwise they keep
            ' their initial value. Boolean.Parse accepts True or False in any letter case; any
            ' other text throws, the error is logged and Nothing is returned for the row.
            If (RigheDati.Current("USAFILTRO") & "").ToString.Trim <> "" Then RigaDatiCorrente.UtilizzaComeFiltro = Boolean.Parse(RigheDati.Current("USAFILTRO") & "")
            If (RigheDati.Current("VISUALIZZAINRICERCA") & "").ToString.Trim <> "" Then RigaDatiCorrente.VisualizzaInRicerca = Boolean.Parse(RigheDati.Current("VISUALIZZAINRICERCA") & "")

            Return RigaDatiCorrente
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads on a private connection without a transaction. Nothing signals an error, while an
    ''' empty list means the company has no configuration rows.
    ''' </summary>
    Public Function RecuperaConfigurazioneParametriAggiuntivi() As ArrayList
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim _Elementi As ArrayList = RecuperaConfigurazioneParametriAggiuntivi(DBdata, Nothing)

            DBdata.Close()
            Return _Elementi
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Uses a connection the caller has already opened and leaves it open for the caller to close.
    ''' </summary>
    Public Function RecuperaConfigurazioneParametriAggiuntivi(ByRef DBdata As OdbcConnection) As ArrayList
        Try
            Dim _Elementi As ArrayList = RecuperaConfigurazioneParametriAggiuntivi(DBdata, Nothing)
            Return _Elementi
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function RecuperaConfigurazioneParametriAggiuntivi(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction) As ArrayList
        Try
            Dim _Elementi As New ArrayList

            Dim SQLString As String = "SELECT * FROM pw_prod_confpagg WHERE DITTA=?"
            Dim DBCommand As OdbcCommand = Nothing
            ' The command is bound to the transaction only when one is supplied, so the same code
            ' serves both plain reads and reads inside a caller's transaction.
            If DBdataTran Is Nothing Then
                DBCommand = New OdbcCommand(SQLString, DBdata)
            Else
                DBCommand = New OdbcCommand(SQLString, DBdata, DBdataTran)
            End If
            ' Rows are limited to the current company in Login.Azienda.
            DBCommand.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            Dim DbDataAdapter As New OdbcDataAdapter(DBCommand)

            Dim dt As New DataTable
            DbDataAdapter.Fill(dt)

            Dim RigheDati As IEnumerator(Of DataRow) = dt.Rows.GetEnumerator
            While RigheDati.MoveNext
                ' Adds whatever the mapper returns, even after a conversion error, so the list
                ' always has one entry per row read.
                _Elementi.Add(RiempiStrutturaConfigurazioneParametroAggiuntivoProdotti(RigheDati))
            End While

            Return _Elementi
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function RecuperaConfigurazioneParametroAggiuntivo(ByVal Campo As String) As FunzioniProdotti.ConfigurazioneParametroAggiuntivoProdotti
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            ' Same pattern as the list reader, narrowed to the single field named by Campo.
            Dim _Elemento As ConfigurazioneParametroAggiuntivoProdotti = RecuperaConfigurazioneParametroAggiuntivo(DBdata, Nothing, Campo)

            DBdata.Close()
            Return _Elemento
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    Public Function RecuperaConfigurazioneParametroAggiuntivo(ByRef DBdata As OdbcConnection, ByVal Campo As String) As FunzioniProdotti.ConfigurazioneParametroAggiuntivoProdotti
        Try
            Dim _Elemento As ConfigurazioneParametroAggiuntivoProdotti = RecuperaConfigurazioneParametroAggiuntivo(DBdata, Nothing, Campo)
            Return _Elemento
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function RecuperaConfigurazioneParametroAggiuntivo(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Campo As String) As FunzioniProdotti.ConfigurazioneParametroAggiuntivoProdotti
        Try
            Dim RigaDati As ConfigurazioneParametroAggiuntivoProdotti = Nothing

            Dim SQLString As String = "SELECT * FROM pw_prod_confpagg WHERE DITTA=? AND CAMPO=?"
            Dim DBCommand As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                DBCommand = New OdbcCommand(SQLString, DBdata)
            Else
                DBCommand = New OdbcCommand(SQLString, DBdata, DBdataTran)
            End If
            DBCommand.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            DBCommand.Parameters.AddWithValue("@CAMPO", Campo & "")
            Dim DbDataAdapter As New OdbcDataAdapter(DBCommand)

            Dim dt As New DataTable
            DbDataAdapter.Fill(dt)

            Dim RigheDati As IEnumerator(Of DataRow) = dt.Rows.GetEnumerator
            ' Each matching row overwrites the previous one. If CAMPO matches several rows, the
            ' last row read wins; if it matches none, the initial Nothing is returned.
            While RigheDati.MoveNext
                RigaDati = RiempiStrutturaConfigurazioneParametroAggiuntivoProdotti(RigheDati)
            End While

            Return RigaDati
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#End Region

#Region "inserimento"

    ''' <summary>
    ''' inserisce i parametri aggiuntivi 
    ''' </summary>
    Public Function InserisciParametriAggiuntivi(ByVal CodiceProdotto As String, ByVal Campo As String, ByVal Valore As String) As Boolean
        ' Stores one value for one field of one product under its own transaction. On failure, the
        ' exception text carries the product, field and value, for example
        ' "er_InserisciParametriAggiuntivi_P1 COLORE:ROSSO", so the log identifies the rejected
        ' write.
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()

            If Not InserisciParametriAggiuntivi(DBdata, DBdataTran, CodiceProdotto, Campo, Valore) Then
                Throw New Exception("er_InserisciParametriAggiuntivi_" & CodiceProdotto & " " & Campo & ":" & Valore)
            End If

            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

#End Region

#End Region

End Class
