' Manages press/mould/compound combinations in the database. It rewrites a combination parameter
' using its technical specification, and it turns the moulding quantities of the production orders
' that use a mould into a count of moulding cycles. It also updates a combination's alert
' settings, reads and writes its notes through FunzioniCommenti on dt_stamppresmesc_note, and
' loads a combination from a data row. Most operations come as overloads. One opens its own
' connection from Login.DBAziendaString (and a transaction when it writes), one takes an open
' connection, and one takes a connection and transaction and does the work, leaving commit or
' rollback to whoever owns the transaction. Errors are logged through Utility.LogRecord and
' returned as False, 0 or Nothing instead of being rethrown, so every caller has to check the
' result.
Imports System.Data.Odbc

Partial Public Class FunzioniOrdiniProduzione

#Region "Funzioni parametri di presse/stampi/mescole"
    ''' <summary>
    ''' Updates the dt_stamppresmesc_para row whose CHIAVE is ChiaveParametro. The description,
    ''' type, comparison type, unit and decimal count come from the technical specification looked
    ''' up by CodiceParametro, not from the caller. The caller supplies only the text value, the two
    ''' numbers, the tolerance type and the tolerance. The result is True only when exactly one row
    ''' changed. This overload neither commits nor rolls back, so the owner of DBdataTran decides
    ''' what happens to the change.
    ''' </summary>
    Public Function ModificaCombinazionePresseStampiMescole_Parametri(ByRef DBdata As OdbcConnection,
                                                                      ByRef DBdataTran As OdbcTransaction,
                                                                      ByVal ChiaveParametro As Integer,
                                                                      ByVal CodiceParametro As String,
                                                                      ByVal ValoreTestuale As String,
                                                                 ByVal ValoreNumerico1 As Decimal,
                                                                 ByVal ValoreNumerico2 As Decimal,
                                                                 ByVal TipoTolleranza As TipoTolleranza,
                                                                 ByVal Tolleranza As Decimal) As Boolean
        Try
            ' The specification is read on the same connection and transaction as the update, so
            ' it reflects anything the caller's transaction has already written.
            Dim FunzioniAnagrafiche As New FunzioniAnagrafiche(Me.Login)
            Dim SpecificaTecnica As FunzioniAnagrafiche.SpecificaTecnica

            ' *************************************************************************
            ' Prelevo le caratteristiche del parametro , viene usata come default se 
            ' la tolleranza non e esplicitata diversamente rispetto a quella che già è
            ' ammessa nella specifica tecnica
            ' *************************************************************************
            SpecificaTecnica = FunzioniAnagrafiche.RecuperaSpecificaTecnica(DBdata,
                                                                            DBdataTran,
                                                                            CodiceParametro)

            ' *************************************************************************
            ' Modifico il parametro
            ' *************************************************************************
            Dim Comando As String

            Comando = "UPDATE dt_stamppresmesc_para SET "
            ' Text values go through Utility.ValidateString with MatchType.Eq before they are
            ' placed between quotes. The numeric specification fields (Tipo, TipoConfronto,
            ' Decimali) are concatenated directly without quotes.
            Comando = Comando & " CODICEPARAMETRO='" & Utility.ValidateString(CodiceParametro, TelnoVan.TelnoVan.MatchType.Eq) & "',"
            Comando = Comando & " DESCRIZIONEPARAMETRO='" & Utility.ValidateString(SpecificaTecnica.Descrizione, TelnoVan.TelnoVan.MatchType.Eq) & "',"
            Comando = Comando & " TIPOPARAMETRO=" & SpecificaTecnica.Tipo & ","
            Comando = Comando & " TIPOCONFRONTOPARAMETRO=" & SpecificaTecnica.TipoConfronto & ","
            Comando = Comando & " UM='" & Utility.ValidateString(SpecificaTecnica.Um, TelnoVan.TelnoVan.MatchType.Eq) & "',"
            Comando = Comando & " DECIMALI=" & SpecificaTecnica.Decimali & ","
            Comando = Comando & " VALORETESTUALE='" & Utility.ValidateString(ValoreTestuale, TelnoVan.TelnoVan.MatchType.Eq) & "',"
            ' Each number is rounded to the specification's Decimali, converted with the current
            ' culture, and has its comma replaced by a dot so the SQL literal always uses a dot.
            ' Example: 12.345 with Decimali = 2 rounds to 12.34 (Math.Round on Decimal rounds
            ' midpoints to even), an Italian culture prints "12,34", and the command receives
            ' 12.34.
            Comando = Comando & " VALORENUMERICO1=" & Math.Round(ValoreNumerico1, SpecificaTecnica.Decimali).ToString.Replace(",", ".") & ","

            ' Rounded and formatted exactly like VALORENUMERICO1, with the same Decimali.
            Comando = Comando & " VALORENUMERICO2=" & Math.Round(ValoreNumerico2, SpecificaTecnica.Decimali).ToString.Replace(",", ".") & ","

            Comando = Comando & " TIPOTOLLERANZA=" & TipoTolleranza & ","
            ' The tolerance uses the specification's decimal count too, so a tolerance of 0.005
            ' with Decimali = 2 is stored as 0 (the midpoint rounds to even).
            Comando = Comando & " TOLLERANZA=" & Math.Round(Tolleranza, SpecificaTecnica.Decimali).ToString.Replace(",", ".") & " "
            ' The key is the only filter, so a valid key touches exactly one row.
            Comando = Comando & " WHERE CHIAVE=" & ChiaveParametro

            ' *************************************************************************
            ' Eseguo le modifiche
            ' *************************************************************************
            Dim objOrdCmd As New OdbcCommand(Comando, DBdata, DBdataTran)
            ' Both zero rows (an unknown key) and more than one row count as failure. The
            ' exception is caught just below, logged, and turned into False.
            If objOrdCmd.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_ModificaCombinazionePresseStampiMescole")
            End If

            ModificaCombinazionePresseStampiMescole_Parametri = True
        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            ModificaCombinazionePresseStampiMescole_Parametri = False
        End Try
    End Function
#End Region

#Region "Funzioni stampate eseguibili"

    ''' <summary>
    ''' Self-contained overload: it opens a private connection without a transaction and delegates
    ''' to the worker overload. Any error gives 0, which callers cannot tell apart from a mould that
    ''' has not been used yet.
    ''' </summary>
    Public Function CalcolaTotStampateEffettuate(ByVal CodiceStampo As String) As Decimal
        Dim DBdata As New OdbcConnection

        Try
            DBdata.ConnectionString = Me.Login.DBAziendaString
            DBdata.Open()

            Dim DBdataTran As OdbcTransaction = Nothing

            CalcolaTotStampateEffettuate = CalcolaTotStampateEffettuate(DBdata, DBdataTran, CodiceStampo)

            ' If an exception skips this Close, the Finally block closes the connection instead.
            DBdata.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            CalcolaTotStampateEffettuate = 0
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try

    End Function
    ''' <summary>
    ''' Uses the caller's already open connection and passes no transaction. The connection is
    ''' neither opened nor closed here.
    ''' </summary>
    Public Function CalcolaTotStampateEffettuate(ByRef DBdata As OdbcConnection, ByVal CodiceStampo As String) As Decimal
        Try
            Dim DBdataTran As OdbcTransaction = Nothing

            CalcolaTotStampateEffettuate = CalcolaTotStampateEffettuate(DBdata, DBdataTran, CodiceStampo)
        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            CalcolaTotStampateEffettuate = 0
        End Try
    End Function
    ''' <summary>
    ''' Adds up the QuantitaProdotta of every phase coded "STAMPAGGIO" across all production orders
    ''' that list the mould in dt_ordprz_prstme, then divides that total by the mould's
    ''' NumeroPosizioni to get cycles. Example: phases totalling 1200 pieces on a 4-position mould
    ''' give 300 cycles. A 3-position mould with 1000 pieces gives 333.33…, because the result is a
    ''' Decimal. Any error is logged and gives 0.
    ''' </summary>
    Public Function CalcolaTotStampateEffettuate(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceStampo As String) As Decimal
        Try
            Dim TotStampateEffettuate As Decimal = 0
            Dim TotQuantitaStampateNel As Decimal = 0
            Dim SQLStr As String
            Dim SQLCmd As OdbcCommand
            Dim SQLTable As DataTable
            Dim SQLAdapter As OdbcDataAdapter
            Dim objDataRow As DataRow

            ' *************************************************************************
            ' Prelevo le chiavi di tutti gli ordini di produzione su cui e' presente
            ' nello stampaggio lo stampo
            ' *************************************************************************
            SQLStr = "SELECT DISTINCT CHIAVEORDINE FROM dt_ordprz_prstme WHERE STAMPO=?"
            SQLCmd = Nothing
            ' The command is bound to the transaction only when there is one, so the query joins
            ' the caller's transaction instead of running outside it on a connection that has a
            ' transaction open.
            If DBdataTran Is Nothing Then
                SQLCmd = New OdbcCommand(SQLStr, DBdata)
            Else
                SQLCmd = New OdbcCommand(SQLStr, DBdata, DBdataTran)
            End If
            ' ODBC binds "?" placeholders by position, so the parameter name does not matter. A
            ' Nothing mould code is sent as an empty string, not as a null.
            SQLCmd.Parameters.AddWithValue("@STAMPO", If(CodiceStampo, String.Empty))

            SQLAdapter = New OdbcDataAdapter(SQLCmd)
            SQLTable = New DataTable
            ' DISTINCT loads each order once even when the mould appears on several of its rows,
            ' so each order's phases are added only once.
            SQLAdapter.Fill(SQLTable)

            For Each objDataRow In SQLTable.Rows
                ' *************************************************************************
                ' Per ogni ordine di produzione prelevo tutte le fasi di produzione
                ' *************************************************************************
                Dim FasidiProduzione As List(Of FasediProduzione)

                ' The phases are loaded per order on the same connection and transaction that ran
                ' the key query.
                FasidiProduzione = RecuperaFasidiProduzioneDaChiaveOrdine(DBdata,
                                                                          DBdataTran,
                                                                          objDataRow.Item("CHIAVEORDINE"))

                For Each objFase As FasediProduzione In FasidiProduzione
                    ' Every phase of the order with exactly this code adds its quantity. This loop
                    ' does not check the phase against the mould.
                    If objFase.CodiceFase = "STAMPAGGIO" Then
                        TotQuantitaStampateNel = TotQuantitaStampateNel + objFase.QuantitaProdotta
                    End If
                Next
            Next

            ' *************************************************************************
            ' Prelevo il numero dei pezzi che si ottengono per ogni stampata e,
            ' tramite questo, trasformo le totali quantita stampate in
            ' totali stampate
            ' *************************************************************************
            If TotQuantitaStampateNel > 0 Then
                ' *************************************************************************
                ' Conoscendo il codice prodotto dello stampo prelevo il numero di
                ' posizioni (= n° pezzi per stampata)
                ' *************************************************************************
                Dim Prodotti As New FunzioniProdotti(Me.Login)
                Dim DettStampi As List(Of FunzioniProdotti.DettStampo)

                DettStampi = Prodotti.RecuperaDettagliStampo_DaCodiceProdotto(DBdata, DBdataTran, CodiceStampo)
                ' A division happens only when the product code returns exactly one mould detail.
                ' No details or several details leave the result at 0 and log nothing.
                If DettStampi.Count = 1 Then
                    Dim DettStampo As FunzioniProdotti.DettStampo

                    DettStampo = DettStampi.First

                    ' A Chiave of zero or less is treated as a failed lookup. The exception is
                    ' logged by the Catch below and the method returns 0.
                    If DettStampo.Chiave <= 0 Then
                        Throw New Exception("RecuperaDettagliStampo_DaCodiceProdotto " & CodiceStampo)
                    Else
                        ' The quantity is converted into cycles using the number of parts made per
                        ' cycle.
                        TotStampateEffettuate = TotQuantitaStampateNel / DettStampo.NumeroPosizioni
                    End If
                End If
            End If

            ' When no moulding quantity was found, the mould details are never read and the result
            ' is 0.
            CalcolaTotStampateEffettuate = TotStampateEffettuate
        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            CalcolaTotStampateEffettuate = 0
        End Try

    End Function

#End Region

#Region "Funzioni segnalazioni combinazioni presse/stampi/mescole"

    ''' <summary>
    ''' Self-contained overload. It opens a connection, starts a transaction, and commits only if
    ''' the worker overload returns True. A False result is turned into an exception so that the
    ''' Catch block rolls back.
    ''' </summary>
    Public Function ModificaLivelloSegnalazioniCombinazionePresseStampiMescole(ByVal ChiaveCombinazione As Integer,
                                                                               ByVal AttivaSegnalazione As Boolean,
                                                                               ByVal NumeroEsitiNegativi As Integer) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBtrans As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Me.Login.DBAziendaString
            DBdata.Open()

            ' Istanzio e inizio una transazione
            DBtrans = DBdata.BeginTransaction()

            ' The worker writes the update inside DBtrans, so nothing becomes visible until the
            ' Commit below.
            If ModificaLivelloSegnalazioniCombinazionePresseStampiMescole(DBdata,
                                                                          DBtrans,
                                                                          ChiaveCombinazione,
                                                                          AttivaSegnalazione,
                                                                          NumeroEsitiNegativi) = False Then
                Throw New Exception("er_ModificaLivelloSegnalazioniCombinazionePresseStampiMescole")
            Else
                DBtrans.Commit()
            End If

            DBdata.Close()

            Return True
        Catch ex As Exception
            ' DBtrans is still Nothing when Open or BeginTransaction failed. Rollback is attempted
            ' only after a transaction has actually started.
            If Not DBtrans Is Nothing Then
                DBtrans.Rollback()
            End If
            Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Sets the flag and the negative-result count on the dt_stamppresmesc row whose CHIAVE is
    ''' ChiaveCombinazione. It also stamps PWDATA with the database's CURRENT_TIMESTAMP and records
    ''' the logged-in user and application. It succeeds only when exactly one row changes, and it
    ''' leaves commit to the transaction owner.
    ''' </summary>
    Public Function ModificaLivelloSegnalazioniCombinazionePresseStampiMescole(ByRef DBData As OdbcConnection,
                                                                               ByRef DBDataTran As OdbcTransaction,
                                                                               ByVal ChiaveCombinazione As Integer,
                                                                               ByVal AttivaSegnalazione As Boolean,
                                                                               ByVal NumeroEsitiNegativi As Integer) As Boolean
        Dim Comando As String

        Try
            Dim NumAttivazione As Integer

            NumAttivazione = 0
            ' The Boolean is stored as 1 or 0.
            ' RiempiStrutturaCombinazionePresseStampiMescoleSuOrdine recognises exactly these two
            ' values when it reads the column back.
            If AttivaSegnalazione = True Then NumAttivazione = 1

            Comando = "UPDATE dt_stamppresmesc"
            Comando = Comando & " SET PWDATA=CURRENT_TIMESTAMP,"
            ' The two "?" placeholders are filled by position in the order the parameters are
            ' added below, so PWUTENTE must stay first and PWPROGRAMMA second.
            Comando = Comando & " PWUTENTE=?,"
            Comando = Comando & " PWPROGRAMMA=?,"
            Comando = Comando & " ATTIVASEGNALAZIONE=" & NumAttivazione & ","
            ' NumeroEsitiNegativi and ChiaveCombinazione are integers, so they are written into
            ' the command as plain digits.
            Comando = Comando & " NUMEROESITINEGATIVI=" & NumeroEsitiNegativi
            Comando = Comando & " WHERE CHIAVE=" & ChiaveCombinazione

            Dim objOrdCmd As New OdbcCommand(Comando, DBData, DBDataTran)
            ' A missing user or application name is stored as an empty string, not as NULL.
            objOrdCmd.Parameters.AddWithValue("@PWUTENTE", If(Me.Login.Utente, String.Empty))
            objOrdCmd.Parameters.AddWithValue("@PWPROGRAMMA", If(Me.Login.ApplicazioneDelTab, String.Empty))
            ' Any row count other than one raises an exception, which the Catch turns into False.
            ' The self-contained overload then rolls back.
            If objOrdCmd.ExecuteNonQuery = 1 Then
                Return True
            Else
                Throw New Exception("er_ModificaLivelloSegnalazioniCombinazionePresseStampiMescole")
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        End Try
    End Function

#End Region

#Region "Funzioni note combinazioni presse/stampi/mescole"

    ''' <summary>
    ''' Read-only overload: it opens a private connection without a transaction and returns Nothing
    ''' if anything fails.
    ''' </summary>
    Public Function RecuperaNoteCombinazionePresseStampiMescole(ByVal ChiaveCombinazione As Integer,
                                                                ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota) As ArrayList
        Dim DBdata As New OdbcConnection

        Try
            DBdata.ConnectionString = Me.Login.DBAziendaString
            DBdata.Open()

            Dim DBdataTran As OdbcTransaction = Nothing

            RecuperaNoteCombinazionePresseStampiMescole = RecuperaNoteCombinazionePresseStampiMescole(DBdata,
                                                                                                      DBdataTran,
                                                                                                      ChiaveCombinazione,
                                                                                                      ModalitaRestituzione)

            DBdata.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Uses the caller's open connection with no transaction. The connection's lifetime stays with
    ''' the caller.
    ''' </summary>
    Public Function RecuperaNoteCombinazionePresseStampiMescole(ByRef DBdata As OdbcConnection,
                                                                ByVal ChiaveCombinazione As Integer,
                                                                ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota) As ArrayList
        Try
            Dim DBdataTran As OdbcTransaction = Nothing

            RecuperaNoteCombinazionePresseStampiMescole = RecuperaNoteCombinazionePresseStampiMescole(DBdata,
                                                                                                      DBdataTran,
                                                                                                      ChiaveCombinazione,
                                                                                                      ModalitaRestituzione)
        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Delegates to FunzioniCommenti.PrelevaNote on dt_stamppresmesc_note, filtered by the
    ''' combination key. It also requests the creator and modifier user and date columns for each
    ''' note. ModalitaRestituzione, which this method only passes on, controls the format of the
    ''' returned list.
    ''' </summary>
    Public Function RecuperaNoteCombinazionePresseStampiMescole(ByRef DBdata As OdbcConnection,
                                                                ByRef DBdataTran As OdbcTransaction,
                                                                ByVal ChiaveCombinazione As Integer,
                                                                ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota) As ArrayList
        Try
            Dim FunzioniCommenti As New FunzioniCommenti(Me.Login)
            Dim SelectWhere As New Specialized.StringCollection
            Dim SelectCampi As New Specialized.StringCollection

            ' Each filter entry is a complete SQL condition. The key is an Integer, so it always
            ' becomes plain digits.
            SelectWhere.Add("CHIAVECOMBINAZIONE=" & ChiaveCombinazione)

            SelectCampi.Add("UTENTECREAZIONE")
            SelectCampi.Add("DATACREAZIONE")
            SelectCampi.Add("UTENTEMODIFICA")
            SelectCampi.Add("DATAMODIFICA")
            RecuperaNoteCombinazionePresseStampiMescole = FunzioniCommenti.PrelevaNote(DBdata,
                                                                                       DBdataTran,
                                                                                       "dt_stamppresmesc_note",
                                                                                       ModalitaRestituzione,
                                                                                       SelectWhere,
                                                                                       SelectCampi,
                                                                                       True,
                                                                                       "",
                                                                                       "")


        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Reads a single note by its own key, in HTML by default. It opens a private connection and
    ''' returns Nothing on failure.
    ''' </summary>
    Public Function RecuperaNotaCombinazionePresseStampiMescole(ByVal ChiaveNota As Integer,
                                                                Optional ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html) As FunzioniCommenti.Nota
        Dim DBdata As New OdbcConnection

        Try
            DBdata.ConnectionString = Me.Login.DBAziendaString
            DBdata.Open()

            Dim DBdataTran As OdbcTransaction = Nothing

            RecuperaNotaCombinazionePresseStampiMescole = RecuperaNotaCombinazionePresseStampiMescole(DBdata, DBdataTran, ChiaveNota, ModalitaRestituzione)

            DBdata.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Same lookup on the caller's open connection, without a transaction.
    ''' </summary>
    Public Function RecuperaNotaCombinazionePresseStampiMescole(ByRef DBdata As OdbcConnection,
                                                                ByVal ChiaveNota As Integer,
                                                                Optional ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html) As FunzioniCommenti.Nota
        Try
            Dim DBdataTran As OdbcTransaction = Nothing

            RecuperaNotaCombinazionePresseStampiMescole = RecuperaNotaCombinazionePresseStampiMescole(DBdata, DBdataTran, ChiaveNota, ModalitaRestituzione)
        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Delegates to FunzioniCommenti.PrelevaNota on dt_stamppresmesc_note, selecting the note whose
    ''' CHIAVE equals ChiaveNota.
    ''' </summary>
    Public Function RecuperaNotaCombinazionePresseStampiMescole(ByRef DBdata As OdbcConnection,
                                                                ByRef DBdataTran As OdbcTransaction,
                                                                ByVal ChiaveNota As Integer,
                                                                Optional ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html) As FunzioniCommenti.Nota
        Try
            Dim FunzioniCommenti As New FunzioniCommenti(Me.Login)
            Dim NotaWhere As New Specialized.StringCollection

            ' CHIAVE here is the note's own key, not the combination key that the list query
            ' filters on.
            NotaWhere.Add("CHIAVE=" & ChiaveNota)

            RecuperaNotaCombinazionePresseStampiMescole = FunzioniCommenti.PrelevaNota(DBdata,
                                                                                       DBdataTran,
                                                                                       "dt_stamppresmesc_note",
                                                                                       ModalitaRestituzione,
                                                                                       NotaWhere,
                                                                                       Nothing,
                                                                                       True,
                                                                                       Nothing)
        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Self-contained insert. It opens a connection and a transaction and commits only if the
    ''' worker overload reports success. On failure it rolls back and returns False.
    ''' </summary>
    Public Function InserisciNotaCombinazionePresseStampiMescole(ByVal ChiaveCombinazione As Integer,
                                                                 ByVal Nota As String,
                                                                 ByVal UtenteCreazione As String,
                                                                 ByVal DataCreazione As Date,
                                                                 ByVal UtenteModifica As String,
                                                                 ByVal DataModifica As Date) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBtrans As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Me.Login.DBAziendaString
            DBdata.Open()

            ' Istanzio e inizio una transazione
            DBtrans = DBdata.BeginTransaction()

            If InserisciNotaCombinazionePresseStampiMescole(DBdata,
                                                            DBtrans,
                                                            ChiaveCombinazione,
                                                            Nota,
                                                            UtenteCreazione,
                                                            DataCreazione,
                                                            UtenteModifica,
                                                            DataModifica) = False Then
                Throw New Exception("er_InserisciNotaCombinazionePresseStampiMescole")
            Else
                DBtrans.Commit()
            End If

            DBdata.Close()

            Return True
        Catch ex As Exception
            ' Equivalent to IsNot Nothing: rollback is attempted only after BeginTransaction has
            ' succeeded.
            If DBtrans Is Nothing = False Then
                DBtrans.Rollback()
            End If
            Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Builds a column-to-value Hashtable linking the new note to its combination and its creation
    ''' and modification details. The note text itself is passed separately to
    ''' FunzioniCommenti.InserisciNuovoCommento on dt_stamppresmesc_note. A result above zero counts
    ''' as success; zero or below is logged and gives False.
    ''' </summary>
    Public Function InserisciNotaCombinazionePresseStampiMescole(ByRef DBdata As OdbcConnection,
                                                                 ByRef DBdataTran As OdbcTransaction,
                                                                 ByVal ChiaveCombinazione As Integer,
                                                                 ByVal Nota As String,
                                                                 ByVal UtenteCreazione As String,
                                                                 ByVal DataCreazione As Date,
                                                                 ByVal UtenteModifica As String,
                                                                 ByVal DataModifica As Date) As Boolean
        Try
            Dim FunzioniCommenti As New FunzioniCommenti(Me.Login)
            Dim NuovoCommentoCampi As New Hashtable

            NuovoCommentoCampi.Add("CHIAVECOMBINAZIONE", ChiaveCombinazione)
            NuovoCommentoCampi.Add("UTENTECREAZIONE", UtenteCreazione)
            ' Dates are formatted with the invariant culture as "yyyy-MM-dd HH:mm:ss", on a
            ' 24-hour clock, so the stored text does not depend on the machine's regional
            ' settings.
            NuovoCommentoCampi.Add("DATACREAZIONE", DataCreazione.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture))
            NuovoCommentoCampi.Add("UTENTEMODIFICA", UtenteModifica)
            NuovoCommentoCampi.Add("DATAMODIFICA", DataModifica.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture))

            If FunzioniCommenti.InserisciNuovoCommento(DBdata,
                                                       DBdataTran,
                                                       "dt_stamppresmesc_note",
                                                       NuovoCommentoCampi,
                                                       Nota,
                                                       True,
                                                       "",
                                                       False,
                                                       "",
                                                       False) <= 0 Then
                Throw New Exception("er_InserisciNuovoCommento")
            Else
                Return True
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Self-contained update of a note's text and modification details, inside its own transaction
    ''' that commits only on success.
    ''' </summary>
    Public Function ModificaNotaCombinazionePresseStampiMescole(ByVal ChiaveNota As Integer,
                                                                ByVal Nota As String,
                                                                ByVal UtenteModifica As String,
                                                                ByVal DataModifica As Date) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBtrans As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Me.Login.DBAziendaString
            DBdata.Open()

            ' Istanzio e inizio una transazione
            DBtrans = DBdata.BeginTransaction()

            If ModificaNotaCombinazionePresseStampiMescole(DBdata,
                                                           DBtrans,
                                                           ChiaveNota,
                                                           Nota,
                                                           UtenteModifica,
                                                           DataModifica) = False Then
                Throw New Exception("er_ModificaNotaCombinazionePresseStampiMescole")
            Else
                DBtrans.Commit()
            End If

            DBdata.Close()

            Return True
        Catch ex As Exception
            If DBtrans Is Nothing = False Then
                DBtrans.Rollback()
            End If
            Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Passes the new text and two ready-made SET assignments to FunzioniCommenti.ModificaCommento
    ''' for the note with key ChiaveNota. A False result is logged and returned as False, leaving
    ''' rollback to the transaction owner.
    ''' </summary>
    Public Function ModificaNotaCombinazionePresseStampiMescole(ByRef DBdata As OdbcConnection,
                                                                ByRef DBdataTran As OdbcTransaction,
                                                                ByVal ChiaveNota As Integer,
                                                                ByVal Nota As String,
                                                                ByVal UtenteModifica As String,
                                                                ByVal DataModifica As Date) As Boolean
        Try
            Dim FunzioniCommenti As New FunzioniCommenti(Me.Login)
            Dim CampiUltModifica As New Specialized.StringCollection

            ' Single quotes in the user name are doubled so the value stays inside its SQL
            ' literal: ab'c becomes 'ab''c'.
            CampiUltModifica.Add("UTENTEMODIFICA='" & Replace(UtenteModifica, "'", "''") & "'")
            ' The modification date uses the same invariant "yyyy-MM-dd HH:mm:ss" text as at
            ' insert time, wrapped in quotes by hand.
            CampiUltModifica.Add("DATAMODIFICA='" & DataModifica.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "'")

            If FunzioniCommenti.ModificaCommento(DBdata,
                                                 DBdataTran,
                                                 "dt_stamppresmesc_note",
                                                 ChiaveNota,
                                                 Nota,
                                                 CampiUltModifica,
                                                 False,
                                                 True) = False Then
                Throw New Exception("er_ModificaCommento")
            Else
                Return True
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Self-contained delete of one note, inside its own transaction that commits only when the
    ''' worker overload succeeds.
    ''' </summary>
    Public Function EliminaNotaCombinazionePresseStampiMescole(ByVal ChiaveNota As Integer) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBtrans As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Me.Login.DBAziendaString
            DBdata.Open()

            ' Istanzio e inizio una transazione
            DBtrans = DBdata.BeginTransaction()

            If EliminaNotaCombinazionePresseStampiMescole(DBdata, DBtrans, ChiaveNota) = False Then
                Throw New Exception("er_EliminaNotaCombinazionePresseStampiMescole")
            Else
                DBtrans.Commit()
            End If

            DBdata.Close()

            Return True
        Catch ex As Exception
            If DBtrans Is Nothing = False Then
                DBtrans.Rollback()
            End If
            Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Removes the dt_stamppresmesc_note row whose CHIAVE equals ChiaveNota through
    ''' FunzioniCommenti.EliminaCommento. A False result from that call is logged and returned as
    ''' False.
    ''' </summary>
    Public Function EliminaNotaCombinazionePresseStampiMescole(ByRef DBdata As OdbcConnection,
                                                               ByRef DBdataTran As OdbcTransaction,
                                                               ByVal ChiaveNota As Integer) As Boolean
        Try
            Dim FunzioniCommenti As New FunzioniCommenti(Me.Login)
            Dim NotaWhere As New Specialized.StringCollection

            NotaWhere.Add("CHIAVE=" & ChiaveNota)

            If FunzioniCommenti.EliminaCommento(DBdata,
                                                DBdataTran,
                                                "dt_stamppresmesc_note", NotaWhere) = False Then
                Throw New Exception("er_EliminaCommento")
            Else
                Return True
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        End Try
    End Function

#End Region

#Region "Funzioni combinazioni di presse/stampi/mescole"

    ''' <summary>
    ''' Copies the row at the enumerator's current position into a new structure, so the caller must
    ''' already have moved the enumerator onto a row. Any failure, such as a missing column or an
    ''' invalid conversion, is logged and makes the whole result Nothing instead of a partly filled
    ''' structure.
    ''' </summary>
    Private Function RiempiStrutturaCombinazionePresseStampiMescoleSuOrdine(ByVal RigheDati As System.Collections.Generic.IEnumerator(Of System.Data.DataRow)) As CombinazionePresseStampiMescoleSuOrdine
        Try
            Dim objCombinazionePresseStampiMescoleSuOrdine As New CombinazionePresseStampiMescoleSuOrdine
            Dim Appoggio As Object

            objCombinazionePresseStampiMescoleSuOrdine.Chiave = RigheDati.Current.Item("CHIAVE")
            objCombinazionePresseStampiMescoleSuOrdine.ChiaveOrdineProduzione = RigheDati.Current.Item("CHIAVEORDINE")
            objCombinazionePresseStampiMescoleSuOrdine.NumeroOrdineProduzione = RigheDati.Current.Item("NUMEROORDINE")
            objCombinazionePresseStampiMescoleSuOrdine.DataOrdineProduzione = RigheDati.Current.Item("DATAORDINE")
            objCombinazionePresseStampiMescoleSuOrdine.Pressa = RigheDati.Current.Item("PRESSA")
            objCombinazionePresseStampiMescoleSuOrdine.Stampo = RigheDati.Current.Item("STAMPO")
            objCombinazionePresseStampiMescoleSuOrdine.Mescola = RigheDati.Current.Item("MESCOLA")
            objCombinazionePresseStampiMescoleSuOrdine.Prodotto = RigheDati.Current.Item("PRODOTTO")
            objCombinazionePresseStampiMescoleSuOrdine.ChiaveDettaglioStampo = RigheDati.Current.Item("CHIAVEDETTAGLIOSTAMPO")

            objCombinazionePresseStampiMescoleSuOrdine.Domanda1 = False
            ' A DBNull or blank value concatenated with "" becomes an empty string and leaves the
            ' flag False. Any text other than true or false (in any letter case) makes
            ' Boolean.Parse throw, so the whole row yields Nothing.
            If (RigheDati.Current.Item("DOMANDA1") & "").Trim <> "" Then
                objCombinazionePresseStampiMescoleSuOrdine.Domanda1 = Boolean.Parse(RigheDati.Current.Item("DOMANDA1"))
            End If
            objCombinazionePresseStampiMescoleSuOrdine.Domanda2 = False
            If (RigheDati.Current.Item("DOMANDA2") & "").Trim <> "" Then
                objCombinazionePresseStampiMescoleSuOrdine.Domanda2 = Boolean.Parse(RigheDati.Current.Item("DOMANDA2"))
            End If
            objCombinazionePresseStampiMescoleSuOrdine.Domanda3 = False
            If (RigheDati.Current.Item("DOMANDA3") & "").Trim <> "" Then
                objCombinazionePresseStampiMescoleSuOrdine.Domanda3 = Boolean.Parse(RigheDati.Current.Item("DOMANDA3"))
            End If

            ' Follows the same blank-means-False rule as the three question flags.
            objCombinazionePresseStampiMescoleSuOrdine.InizioConfermato = False
            If (RigheDati.Current.Item("INIZIOCONFERMATO") & "").Trim <> "" Then
                objCombinazionePresseStampiMescoleSuOrdine.InizioConfermato = Boolean.Parse(RigheDati.Current.Item("INIZIOCONFERMATO"))
            End If
            objCombinazionePresseStampiMescoleSuOrdine.DataInizioConfermato = RigheDati.Current.Item("DATAINIZIOCONFERMATO")
            objCombinazionePresseStampiMescoleSuOrdine.UtenteInizioConfermato = RigheDati.Current.Item("UTENTEINIZIOCONFERMATO")

            objCombinazionePresseStampiMescoleSuOrdine.DipendenteBenestareAvvio = RigheDati.Current.Item("DIPENDENTEBENESTAREAVVIO")

            ' Only this date is checked for DBNull. A null leaves DataOraBenestareAvvio at the
            ' value the new structure starts with.
            If RigheDati.Current.Item("DATAORABENESTAREAVVIO") Is DBNull.Value = False Then
                objCombinazionePresseStampiMescoleSuOrdine.DataOraBenestareAvvio = RigheDati.Current.Item("DATAORABENESTAREAVVIO")
            End If

            ' The value is compared as an Object: 0 maps to False and 1 maps to True, matching
            ' what ModificaLivelloSegnalazioniCombinazionePresseStampiMescole writes. Any other
            ' number, such as 2, matches neither case and leaves AttivaSegnalazione at its initial
            ' value.
            Appoggio = RigheDati.Current.Item("ATTIVASEGNALAZIONE")
            Select Case Appoggio
                Case 0
                    objCombinazionePresseStampiMescoleSuOrdine.AttivaSegnalazione = False

                Case 1
                    objCombinazionePresseStampiMescoleSuOrdine.AttivaSegnalazione = True

            End Select
            objCombinazionePresseStampiMescoleSuOrdine.NumeroEsitiNegativi = RigheDati.Current.Item("NUMEROESITINEGATIVI")

            RiempiStrutturaCombinazionePresseStampiMescoleSuOrdine = objCombinazionePresseStampiMescoleSuOrdine
        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function
#End Region

End Class
