' Reads, inserts, edits and deletes notes attached to an element, all stored in the table
' an_enti_note, and leaves the row-level SQL to FunzioniCommenti. Most operations come in three
' overloads: one opens its own connection from Login.DBAziendaString, one reuses an open
' connection, and one takes both a connection and a transaction and does the work. The writing
' wrappers begin a transaction, commit when the inner call reports success, and otherwise roll
' back. Every method logs errors through Utility.LogRecord and returns Nothing, -1 or False
' instead of throwing, so callers must check the return value. A multilingual note is one row per
' language sharing a CODICECOMMENTO, while a single note is addressed by its CHIAVE.
Imports System.Collections.Specialized
Imports System.Data.Odbc

Partial Public Class FunzioniElementi

#Region "Note"

    ''' <summary>
    ''' Opens a private connection, calls the transaction overload with a Nothing transaction
    ''' because it only reads, then closes it. Any failure, including a failed Open, returns
    ''' Nothing.
    ''' </summary>
    Public Function RecuperaNote(ByVal CodiceElemento As String, ByVal NoteDaRecuperare As FunzioniCommenti.NoteDaRecuperare, Optional ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.TextBox, Optional ByVal CondizioniAggiuntive As StringCollection = Nothing) As ArrayList
        Dim DBdata As New OdbcConnection
        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim DBdataTran As OdbcTransaction = Nothing
            Dim ArrNote As ArrayList

            ArrNote = RecuperaNote(DBdata, DBdataTran, CodiceElemento, NoteDaRecuperare, ModalitaRestituzione, CondizioniAggiuntive)

            DBdata.Close()

            Return ArrNote

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            ' Closes the connection when Open or the delegate threw; after the normal Close on the
            ' success path the connection is already closed, so nothing happens here.
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try

    End Function

    ''' <summary>
    ''' Uses the caller's connection without a transaction and neither opens nor closes it, so the
    ''' caller must pass it already open.
    ''' </summary>
    Public Function RecuperaNote(ByRef DBdata As OdbcConnection, ByVal CodiceElemento As String, ByVal NoteDaRecuperare As FunzioniCommenti.NoteDaRecuperare, Optional ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.TextBox, Optional ByVal CondizioniAggiuntive As StringCollection = Nothing) As ArrayList
        Dim DBdataTran As OdbcTransaction = Nothing
        Try

            Return RecuperaNote(DBdata, DBdataTran, CodiceElemento, NoteDaRecuperare, ModalitaRestituzione, CondizioniAggiuntive)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Builds the filter list for PrelevaNote in this order: the element code, then the caller's
    ''' extra conditions, then the note-type filter. For example, CodiceElemento "A1" with Normali
    ''' produces CODICEELEMENTO='A1' followed by TIPONOTA&lt;&gt; the numeric value of Commerciale.
    ''' Any NoteDaRecuperare value other than Normali or Commerciali adds no type filter.
    ''' </summary>
    Public Function RecuperaNote(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceElemento As String, ByVal NoteDaRecuperare As FunzioniCommenti.NoteDaRecuperare, Optional ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.TextBox, Optional ByVal CondizioniAggiuntive As StringCollection = Nothing) As ArrayList
        Try
            Dim FunzioniN As New FunzioniCommenti(Login)
            Dim Condizioni As New StringCollection
            ' Appending "" turns a Nothing code into an empty string before ValidateString escapes
            ' it, and the result is placed between single quotes.
            Condizioni.Add("CODICEELEMENTO='" & Utility.ValidateString(CodiceElemento & "", TelnoVan.TelnoVan.MatchType.EsattaConApiciSingoli) & "'")
            ' Extra conditions are added exactly as given, after the element condition.
            If Not CondizioniAggiuntive Is Nothing Then
                If CondizioniAggiuntive.Count > 0 Then
                    Dim ElementiC As StringEnumerator = CondizioniAggiuntive.GetEnumerator
                    While ElementiC.MoveNext
                        Condizioni.Add(ElementiC.Current)
                    End While
                End If
            End If


            Select Case NoteDaRecuperare
                Case FunzioniCommenti.NoteDaRecuperare.Normali
                    ' Concatenating the enum writes its numeric value into the condition, which is
                    ' compared unquoted against TIPONOTA.
                    Condizioni.Add("TIPONOTA<>" & FunzioniCommenti.TipoNota.Commerciale)
                Case FunzioniCommenti.NoteDaRecuperare.Commerciali
                    Condizioni.Add("TIPONOTA=" & FunzioniCommenti.TipoNota.Commerciale)
            End Select

            ' Columns handed to PrelevaNote to exclude. CODICEELEMENTO is not in this list, unlike
            ' in RecuperaNota.
            Dim ColonneDaEscludere As New StringCollection
            ColonneDaEscludere.Add("LINGUA")
            ColonneDaEscludere.Add("CODICECOMMENTO")
            ColonneDaEscludere.Add("TIPIDOCUMENTO")
            ColonneDaEscludere.Add("ARGOMENTONOTA")
            ColonneDaEscludere.Add("DATACREAZIONE")
            ColonneDaEscludere.Add("UTENTECREAZIONE")
            ColonneDaEscludere.Add("DATASCADENZA")
            ColonneDaEscludere.Add("TIPONOTA")

            Return FunzioniN.PrelevaNote(DBdata, DBdataTran, "an_enti_note", ModalitaRestituzione, Condizioni, ColonneDaEscludere, True, "", "")

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Reads one note, or one language group of notes, on a private connection that is always
    ''' closed. Failure returns Nothing.
    ''' </summary>
    Public Function RecuperaNota(ByVal ChiaveNota As Integer, ByVal MultiLingua As Boolean) As ArrayList
        Dim DBdata As New OdbcConnection
        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim DBdataTran As OdbcTransaction = Nothing
            Dim ArrNote As ArrayList

            ArrNote = RecuperaNota(DBdata, DBdataTran, ChiaveNota, MultiLingua)

            DBdata.Close()

            Return ArrNote

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try

    End Function

    ''' <summary>
    ''' Reuses the caller's open connection without a transaction and leaves it open.
    ''' </summary>
    Public Function RecuperaNota(ByRef DBdata As OdbcConnection, ByVal ChiaveNota As Integer, ByVal MultiLingua As Boolean) As ArrayList
        Dim DBdataTran As OdbcTransaction = Nothing
        Try

            Return RecuperaNota(DBdata, DBdataTran, ChiaveNota, MultiLingua)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' ChiaveNota is read as a group code when MultiLingua is True and as a row key otherwise. For
    ''' example, 15 with MultiLingua False filters CHIAVE=15 and matches at most one row. With True,
    ''' CODICECOMMENTO=15 matches every language row of that group. The result always uses TextBox
    ''' mode.
    ''' </summary>
    Public Function RecuperaNota(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveNota As Integer, ByVal MultiLingua As Boolean) As ArrayList
        Try
            Dim FunzioniN As New FunzioniCommenti(Login)
            Dim Condizioni As New StringCollection

            If MultiLingua = True Then
                Condizioni.Add("CODICECOMMENTO=" & ChiaveNota)
            Else
                Condizioni.Add("CHIAVE=" & ChiaveNota)
            End If

            Dim ColonneDaEscludere As New StringCollection
            ColonneDaEscludere.Add("LINGUA")
            ColonneDaEscludere.Add("CODICECOMMENTO")
            ColonneDaEscludere.Add("TIPIDOCUMENTO")
            ColonneDaEscludere.Add("ARGOMENTONOTA")
            ColonneDaEscludere.Add("DATACREAZIONE")
            ColonneDaEscludere.Add("UTENTECREAZIONE")
            ColonneDaEscludere.Add("DATASCADENZA")
            ' This read also excludes CODICEELEMENTO, which RecuperaNote keeps.
            ColonneDaEscludere.Add("CODICEELEMENTO")
            ColonneDaEscludere.Add("TIPONOTA")

            Return FunzioniN.PrelevaNote(DBdata, DBdataTran, "an_enti_note", FunzioniCommenti.ModalitaRestituzioneNota.TextBox, Condizioni, ColonneDaEscludere, True, "", "")

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Wraps the insert in a transaction. A result of 0 or less is turned into an exception so the
    ''' rollback runs, and the caller gets -1.
    ''' </summary>
    Public Function InserisciNota(ByVal CodiceElemento As String, ByVal Nota As String, ByVal TipiDocSuCuiRiportare As String, ByVal MultiLingua As Boolean, ByVal ArgomentoNota As String, ByVal DataScadenza As Integer, ByVal NoteInLingua As ArrayList, ByVal TipoNota As FunzioniCommenti.TipoNota) As Integer
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            ' The transaction covers the MAX(CHIAVE) read and every language insert, so if any
            ' language fails, none of the rows remain.
            DBdataTran = DBdata.BeginTransaction

            Dim cTmp As Integer
            cTmp = InserisciNota(DBdata, DBdataTran, CodiceElemento, Nota, TipiDocSuCuiRiportare, MultiLingua, ArgomentoNota, DataScadenza, NoteInLingua, TipoNota)
            If cTmp <= 0 Then Throw New Exception("er_InserisciNota")

            DBdataTran.Commit()

            DBdata.Close()
            Return cTmp

        Catch ex As Exception
            ' DBdataTran is still Nothing when Open itself failed, so the rollback runs only when
            ' a transaction was actually begun.
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Computes the next key as MAX(CHIAVE)+1, or 1 when the table is empty. For example, a maximum
    ''' of 41 gives 42. In multilingual mode that number becomes the CODICECOMMENTO shared by every
    ''' inserted language row. In single mode it is only returned as the computed value and is not
    ''' read back from the insert.
    ''' </summary>
    Public Function InserisciNota(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceElemento As String, ByVal Nota As String, ByVal TipiDocSuCuiRiportare As String, ByVal MultiLingua As Boolean, ByVal ArgomentoNota As String, ByVal DataScadenza As Integer, ByVal NoteInLingua As ArrayList, ByVal TipoNota As FunzioniCommenti.TipoNota) As Integer
        Try
            Dim FunzioniN As New FunzioniCommenti(Login)

            'Determino il codice commento
            Dim ChiaveMax As Integer = 1
            Dim cmdstring As String
            Dim DBCaso As OdbcCommand
            Dim Ricorrenze As String

            cmdstring = "SELECT MAX(CHIAVE) FROM an_enti_note"
            DBCaso = New Odbc.OdbcCommand(cmdstring, DBdata, DBdataTran)
            ' On an empty table MAX returns DBNull, and appending "" turns it into "", so
            ' ChiaveMax keeps its default of 1.
            Ricorrenze = DBCaso.ExecuteScalar() & ""

            If Ricorrenze <> "" Then
                ChiaveMax = Integer.Parse(Ricorrenze) + 1
            End If

            'Aggiungo nuova nota
            If MultiLingua = True Then

                ' For Each casts every item to StrutturaLingua, and a wrong item type is caught
                ' and returns -1. An empty NoteInLingua inserts nothing but still returns
                ' ChiaveMax.
                For Each LinguaItem As FunzioniLingue.StrutturaLingua In NoteInLingua
                    Dim CampiValore As New Hashtable
                    CampiValore.Add("CODICEELEMENTO", CodiceElemento)
                    CampiValore.Add("LINGUA", LinguaItem.Lingua)
                    CampiValore.Add("CODICECOMMENTO", ChiaveMax)
                    CampiValore.Add("TIPIDOCUMENTO", TipiDocSuCuiRiportare)
                    CampiValore.Add("ARGOMENTONOTA", ArgomentoNota)
                    CampiValore.Add("UTENTECREAZIONE", Login.Utente)
                    CampiValore.Add("DATASCADENZA", DataScadenza)
                    ' The creation time is stored as an invariant-culture text in a fixed format,
                    ' so the server's regional settings do not change it.
                    CampiValore.Add("DATACREAZIONE", Date.Now.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture))
                    ' The enum is converted and parsed so that the column receives the type's
                    ' numeric value.
                    CampiValore.Add("TIPONOTA", Integer.Parse(TipoNota))

                    ' Valore & "" stores empty text for a Nothing value. The first insert
                    ' returning 0 or less stops the loop with an exception, so the rows already
                    ' inserted are undone only if the caller rolls back.
                    If FunzioniN.InserisciNuovoCommento(DBdata, DBdataTran, "an_enti_note", CampiValore, LinguaItem.Valore & "", True, "", False, "", False) <= 0 Then Throw New Exception("er_InserisciNuovoCommento")

                Next
            Else


                Dim CampiValore As New Hashtable
                CampiValore.Add("CODICEELEMENTO", CodiceElemento)
                CampiValore.Add("LINGUA", "")
                ' With CODICECOMMENTO 0 and an empty LINGUA the row belongs to no language group,
                ' so it is found and deleted by CHIAVE.
                CampiValore.Add("CODICECOMMENTO", 0)
                CampiValore.Add("TIPIDOCUMENTO", TipiDocSuCuiRiportare)
                CampiValore.Add("ARGOMENTONOTA", ArgomentoNota)
                CampiValore.Add("UTENTECREAZIONE", Login.Utente)
                CampiValore.Add("DATASCADENZA", DataScadenza)
                CampiValore.Add("DATACREAZIONE", Date.Now.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture))
                CampiValore.Add("TIPONOTA", Integer.Parse(TipoNota))

                If FunzioniN.InserisciNuovoCommento(DBdata, DBdataTran, "an_enti_note", CampiValore, Nota, True, "", False, "", False) <= 0 Then Throw New Exception("er_InserisciNuovoCommento")

            End If


            Return ChiaveMax

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Same transaction wrapper as InserisciNota: the commit happens only for a positive result,
    ''' and otherwise the caller gets -1.
    ''' </summary>
    Public Function InserisciNota_Singola(ByVal CodiceElemento As String, ByVal Nota As String, ByVal TipiDocSuCuiRiportare As String, ByVal ArgomentoNota As String, ByVal DataScadenza As Integer, ByVal Lingua As String, ByVal CodiceCommento As Integer, ByVal TipoNota As FunzioniCommenti.TipoNota) As Integer
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            DBdataTran = DBdata.BeginTransaction

            Dim cTmp As Integer
            cTmp = InserisciNota_Singola(DBdata, DBdataTran, CodiceElemento, Nota, TipiDocSuCuiRiportare, ArgomentoNota, DataScadenza, Lingua, CodiceCommento, TipoNota)
            If cTmp <= 0 Then Throw New Exception("er_InserisciNota_Singola")

            DBdataTran.Commit()

            DBdata.Close()
            Return cTmp

        Catch ex As Exception
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Inserts exactly one row whose LINGUA and CODICECOMMENTO come from the caller, so the row can
    ''' be placed in any existing group code. ChiaveMax is computed as in InserisciNota but is only
    ''' returned; it does not set CODICECOMMENTO.
    ''' </summary>
    Public Function InserisciNota_Singola(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceElemento As String, ByVal Nota As String, ByVal TipiDocSuCuiRiportare As String, ByVal ArgomentoNota As String, ByVal DataScadenza As Integer, ByVal Lingua As String, ByVal CodiceCommento As Integer, ByVal TipoNota As FunzioniCommenti.TipoNota) As Integer
        Try
            Dim FunzioniN As New FunzioniCommenti(Login)

            'Determino il codice commento
            Dim ChiaveMax As Integer = 1
            Dim cmdstring As String
            Dim DBCaso As OdbcCommand
            Dim Ricorrenze As String

            cmdstring = "SELECT MAX(CHIAVE) FROM an_enti_note"
            DBCaso = New Odbc.OdbcCommand(cmdstring, DBdata, DBdataTran)
            ' As in InserisciNota, an empty table gives "" and leaves ChiaveMax at 1.
            Ricorrenze = DBCaso.ExecuteScalar() & ""

            If Ricorrenze <> "" Then
                ChiaveMax = Integer.Parse(Ricorrenze) + 1
            End If

            'Aggiungo nuova nota

            Dim CampiValore As New Hashtable
            CampiValore.Add("CODICEELEMENTO", CodiceElemento)
            CampiValore.Add("LINGUA", Lingua)
            CampiValore.Add("CODICECOMMENTO", CodiceCommento)
            CampiValore.Add("TIPIDOCUMENTO", TipiDocSuCuiRiportare)
            CampiValore.Add("ARGOMENTONOTA", ArgomentoNota)
            CampiValore.Add("UTENTECREAZIONE", Login.Utente)
            CampiValore.Add("DATASCADENZA", DataScadenza)
            CampiValore.Add("DATACREAZIONE", Date.Now.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture))
            CampiValore.Add("TIPONOTA", Integer.Parse(TipoNota))

            If FunzioniN.InserisciNuovoCommento(DBdata, DBdataTran, "an_enti_note", CampiValore, Nota, True, "", False, "", False) <= 0 Then Throw New Exception("er_InserisciNuovoCommento")

            Return ChiaveMax

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Commits only when the inner overload returns True. A False result is thrown so that the
    ''' rollback runs and the caller receives False.
    ''' </summary>
    Public Function ModificaNota(ByVal Chiave As Integer, ByVal Nota As String, ByVal TipiDocSuCuiRiportare As String, ByVal MultiLingua As Boolean, ByVal ArgomentoNota As String, ByVal DataScadenza As Integer, ByVal NoteInLingua As ArrayList) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            DBdataTran = DBdata.BeginTransaction
            Dim Esito As Boolean

            Esito = ModificaNota(DBdata, DBdataTran, Chiave, Nota, TipiDocSuCuiRiportare, MultiLingua, ArgomentoNota, DataScadenza, NoteInLingua)
            If Esito = False Then Throw New Exception("er_ModificaNota")

            DBdataTran.Commit()

            DBdata.Close()
            Return True

        Catch ex As Exception
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Both modes rewrite TIPIDOCUMENTO, ARGOMENTONOTA and DATASCADENZA. In multilingual mode, each
    ''' language in NoteInLingua is updated if a row with its CODICECOMMENTO and LINGUA exists, and
    ''' is inserted otherwise. In single mode, only the row identified by Chiave is updated and
    ''' NoteInLingua is not used.
    ''' </summary>
    Public Function ModificaNota(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer, ByVal Nota As String, ByVal TipiDocSuCuiRiportare As String, ByVal MultiLingua As Boolean, ByVal ArgomentoNota As String, ByVal DataScadenza As Integer, ByVal NoteInLingua As ArrayList) As Boolean
        Try

            Dim funzioniN As New FunzioniCommenti(Login)

            'Determino la nota origine
            If MultiLingua = True Then
                'Effettuo update delle lingue
                Dim NotaOrigine As FunzioniCommenti.Nota = CType(RecuperaNota(DBdata, DBdataTran, Chiave, False).Item(0), FunzioniCommenti.Nota)
                ' If RecuperaNota returns Nothing or an empty list, Item(0) throws before this
                ' check. That case and a key of 0 or less all end in False.
                If NotaOrigine.Chiave <= 0 Then Throw New Exception("er_NotaOrigine")
                Dim ListaCampi As New StringCollection
                ' Text values are escaped and quoted, while the integer DATASCADENZA goes in
                ' unquoted. The same list is applied to every language row.
                ListaCampi.Add("TIPIDOCUMENTO='" & Utility.ValidateString(TipiDocSuCuiRiportare & "", TelnoVan.TelnoVan.MatchType.EsattaConApiciSingoli) & "'")
                ListaCampi.Add("ARGOMENTONOTA='" & Utility.ValidateString(ArgomentoNota & "", TelnoVan.TelnoVan.MatchType.EsattaConApiciSingoli) & "'")
                ListaCampi.Add("DATASCADENZA=" & DataScadenza)
                For Each LinguaItem As FunzioniLingue.StrutturaLingua In NoteInLingua

                    Dim chTmp As Integer = 0

                    ' Determino se la nota è stata inserita nella tabella delle note
                    Dim cmdstring As String
                    Dim DBCaso As OdbcCommand
                    Dim Ricorrenze As Object

                    ' ODBC binds the ? markers by position, so the AddWithValue calls must stay in
                    ' this order; the parameter names are not used for matching.
                    cmdstring = "SELECT CHIAVE FROM an_enti_note WHERE CODICECOMMENTO=? AND LINGUA=?"
                    DBCaso = New Odbc.OdbcCommand(cmdstring, DBdata, DBdataTran)
                    ' The group code is taken from each language item rather than from
                    ' NotaOrigine, so every item must carry the group it belongs to.
                    DBCaso.Parameters.AddWithValue("@CODICECOMMENTO", LinguaItem.Codice & "")
                    DBCaso.Parameters.AddWithValue("@LINGUA", LinguaItem.Lingua & "")
                    Ricorrenze = DBCaso.ExecuteScalar()

                    ' ExecuteScalar gives Nothing when no row matches and DBNull when the value is
                    ' null. Both leave chTmp at 0, which leads to the insert branch.
                    If Not Ricorrenze Is Nothing AndAlso Ricorrenze IsNot DBNull.Value Then
                        chTmp = Integer.Parse(Ricorrenze)
                    End If

                    If chTmp > 0 Then
                        If funzioniN.ModificaCommento(DBdata, DBdataTran, "an_enti_note", chTmp, LinguaItem.Valore, ListaCampi, False, True) = False Then Throw New Exception("er_ModificaCommento")
                    Else
                        Dim CampiValore As New Hashtable
                        CampiValore.Add("CODICEELEMENTO", NotaOrigine.CampiCodice("CODICEELEMENTO"))
                        CampiValore.Add("LINGUA", LinguaItem.Lingua)
                        CampiValore.Add("CODICECOMMENTO", LinguaItem.Codice)
                        CampiValore.Add("TIPIDOCUMENTO", TipiDocSuCuiRiportare)
                        CampiValore.Add("ARGOMENTONOTA", ArgomentoNota)
                        CampiValore.Add("UTENTECREAZIONE", Login.Utente)
                        CampiValore.Add("DATASCADENZA", DataScadenza)
                        CampiValore.Add("DATACREAZIONE", Date.Now.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture))
                        ' New language rows take CODICEELEMENTO and TIPONOTA from the origin row,
                        ' so they match the existing languages of the note.
                        CampiValore.Add("TIPONOTA", NotaOrigine.CampiCodice("TIPONOTA"))

                        If funzioniN.InserisciNuovoCommento(DBdata, DBdataTran, "an_enti_note", CampiValore, LinguaItem.Valore, True, "", False, "", False) <= 0 Then Throw New Exception("er_InserisciNuovoCommento")
                    End If

                Next
            Else

                Dim ListaCampi As New StringCollection
                ListaCampi.Add("TIPIDOCUMENTO='" & Utility.ValidateString(TipiDocSuCuiRiportare & "", TelnoVan.TelnoVan.MatchType.EsattaConApiciSingoli) & "'")
                ListaCampi.Add("ARGOMENTONOTA='" & Utility.ValidateString(ArgomentoNota & "", TelnoVan.TelnoVan.MatchType.EsattaConApiciSingoli) & "'")
                ListaCampi.Add("DATASCADENZA=" & DataScadenza)
                ' Here Chiave is used directly as the row key.
                If funzioniN.ModificaCommento(DBdata, DBdataTran, "an_enti_note", Chiave, Nota, ListaCampi, False, True) = False Then Throw New Exception("er_ModificaCommento")

            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes inside a transaction and commits only when the inner overload returns True;
    ''' otherwise it rolls back and returns False.
    ''' </summary>
    Public Function EliminaNota(ByVal ChiaveNota As Integer, ByVal MultiLingua As Boolean) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            DBdataTran = DBdata.BeginTransaction

            'Elimino tutte le note
            Dim Esito As Boolean
            Esito = EliminaNota(DBdata, DBdataTran, ChiaveNota, MultiLingua)
            If Esito = False Then Throw New Exception("er_EliminaNota")

            DBdataTran.Commit()

            DBdata.Close()
            Return True

        Catch ex As Exception
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' With MultiLingua True every row sharing the group code is deleted, which removes all
    ''' languages. For example, 42 gives CODICECOMMENTO=42. With False only the row CHIAVE=42 is
    ''' deleted. The integer key is written into the condition unquoted.
    ''' </summary>
    Public Function EliminaNota(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveNota As Integer, ByVal MultiLingua As Boolean) As Boolean
        Try

            Dim funzioniN As New FunzioniCommenti(Login)

            Dim Condizioni As New StringCollection
            If MultiLingua = True Then
                Condizioni.Add("CODICECOMMENTO=" & ChiaveNota)
            Else
                Condizioni.Add("CHIAVE=" & ChiaveNota)
            End If

            ' A False result from EliminaCommento is thrown, so this method returns False and the
            ' outer overload rolls back.
            If funzioniN.EliminaCommento(DBdata, DBdataTran, "an_enti_note", Condizioni) = False Then Throw New Exception("er_EliminaCommento")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function


#End Region


End Class
