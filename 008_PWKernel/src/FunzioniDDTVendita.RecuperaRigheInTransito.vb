' Reads sales delivery-note rows from the in-transit table dt_ddtven_tran and turns each into a
' RigaDDTInTransito object. Rows can be selected by holder, causale, warehouse group and currency,
' by a list of row keys, or by a single key. Overloads without a connection open and close their
' own from Login.DBAziendaString. Overloads without a transaction pass Nothing to the full
' overload, which holds the query logic. Every path maps rows through
' RiempiStrutturaRigaDDTVenditaInTransito and optionally attaches notes from
' PrelevaNoteRigaInTransito. Errors are logged with Utility.LogRecord and end as a Nothing result.
Option Strict Off
Option Explicit On

Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Collections.Generic
Imports TelnoVan

Partial Public Class FunzioniDDTVendita

    ''' <summary>
    ''' Convenience overload for callers without a transaction. Magazzino defaults to "", which
    ''' drops the warehouse filter. Valuta also defaults to "", but the currency condition is still
    ''' applied, so with the default only rows whose VALUTA is empty match.
    ''' </summary>
    Public Function RecuperaRigheDDTVenditaInTransito _
                (ByRef DBdata As Odbc.OdbcConnection,
                 ByVal Intestatario As String,
                 ByVal Causale As String,
                 Optional ByVal Magazzino As String = "",
                 Optional ByVal Valuta As String = "",
                 Optional ByVal RecuperaNote As Boolean = False,
                 Optional ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html,
                 Optional ByVal FiltroTipoRiga As String = "") As ArrayList

        Try
            ' Passing Nothing as the transaction makes the full overload build its command on the
            ' connection alone.
            Return RecuperaRigheDDTVenditaInTransito(DBdata, Nothing, Intestatario, Causale, Magazzino, Valuta, RecuperaNote, ModalitaRecuperaNote, FiltroTipoRiga)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ' RECUPERA RIGHE IN TRANSITO
    Public Function RecuperaRigheDDTVenditaInTransito _
                (ByRef DBdata As Odbc.OdbcConnection,
                  ByRef DBdataTran As Odbc.OdbcTransaction,
                 ByVal Intestatario As String,
                 ByVal Causale As String,
                 ByVal CodiceMagazzino As String,
                 ByVal Valuta As String,
                 ByVal RecuperaNote As Boolean,
                 ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota,
                 Optional ByVal FiltroTipoRiga As String = "") As ArrayList


        Try
            Dim arrayRighe As New ArrayList
            Dim StringaComando As String
            Dim Parametri As New List(Of Odbc.OdbcParameter)

            ' Only rows of the logged-in company whose STATO is exactly empty are returned. Rows
            ' with a NULL STATO are not matched here, unlike the key-based query.
            StringaComando = "SELECT * FROM dt_ddtven_tran " _
             & "WHERE DITTA='" & Login.Azienda & "'" _
             & " AND STATO=''"
            If FiltroTipoRiga <> "" Then
                ' FiltroTipoRiga is a comma-separated list of row types. For example, "1,3"
                ' becomes "TIPORIGA IN (?,?)", with two VarChar parameters "1" and "3" appended to
                ' Parametri.
                StringaComando = StringaComando & " AND TIPORIGA IN (" & SegnapostiLista(FiltroTipoRiga, Parametri, False) & ")"
            End If
            StringaComando = StringaComando _
                            & " AND ELEMENTO='" & Utility.ValidateString(If(Intestatario, ""), TelnoVan.TelnoVan.MatchType.Sql) & "'"
            StringaComando = StringaComando _
                            & " AND CAUSALE='" & Utility.ValidateString(If(Causale, ""), TelnoVan.TelnoVan.MatchType.Sql) & "'"

            ' magazzino
            If CodiceMagazzino <> "" Then
                ' si verifica se ci sono altri magazzini appartenenti allo stesso gruppo di quello richiesto
                Dim fMagazzino As New FunzioniMagazzino(Me.Login)
                ' The requested warehouse is widened to every warehouse of its group, so rows
                ' stored in sibling warehouses are also returned.
                Dim CodiciMagazziniStessoGruppo As String = fMagazzino.RecuperaCodiciMagazziniDelloStessoGruppo(DBdata, DBdataTran, CodiceMagazzino)
                ' The comma-separated group list is wrapped in quotes. For example, "M1,M2" yields
                ' "MAGAZZINO IN('M1','M2')".
                StringaComando = StringaComando & " AND MAGAZZINO IN('" & CodiciMagazziniStessoGruppo.Replace(",", "','") & "')"
            End If

            ' valuta
            StringaComando = StringaComando & " AND VALUTA='" & Utility.ValidateString(If(Valuta, ""), TelnoVan.TelnoVan.MatchType.Sql) & "'"

            ' Rows with a higher PROMOZIONE value come first, then, within equal values, higher
            ' DISTINTABASE values.
            StringaComando = StringaComando & " ORDER BY PROMOZIONE DESC,DISTINTABASE DESC"

            Dim Comando As Odbc.OdbcCommand = Nothing
            ' A command issued on a connection that has an open transaction must carry that
            ' transaction, so the transaction is attached whenever one is supplied.
            If DBdataTran Is Nothing Then
                Comando = New Odbc.OdbcCommand(StringaComando, DBdata)
            Else
                Comando = New Odbc.OdbcCommand(StringaComando, DBdata, DBdataTran)
            End If
            ' The parameters are positional "?" markers, so they must be added in the same order
            ' their placeholders appear in StringaComando.
            For Each Parametro As Odbc.OdbcParameter In Parametri
                Comando.Parameters.Add(Parametro)
            Next

            Dim DAp As New Odbc.OdbcDataAdapter(Comando)
            Dim Tabella As New DataTable
            ' The whole result is loaded into a DataTable before the rows are walked. The per-row
            ' note queries below can then reuse the same connection.
            DAp.Fill(Tabella)
            Dim RigheDati As IEnumerator = Tabella.Rows.GetEnumerator()
            While RigheDati.MoveNext
                Dim ArrayNote As ArrayList = Nothing
                If RecuperaNote Then
                    ' Notes are fetched with one extra query per row, and only when RecuperaNote
                    ' is True. Otherwise ArrayNote stays Nothing and the row gets no note list.
                    Dim chiaveRiga As Integer = CInt(RigheDati.Current("CHIAVE"))
                    ArrayNote = PrelevaNoteRigaInTransito(DBdata, DBdataTran, chiaveRiga, ModalitaRecuperaNote)
                End If

                ' If mapping a row fails, it yields Nothing, and that Nothing is still added to
                ' the list.
                arrayRighe.Add(RiempiStrutturaRigaDDTVenditaInTransito(RigheDati, ArrayNote))
            End While
            Return arrayRighe
        Catch Error_ As Exception
            Utility.LogRecord(Error_, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Opens its own connection, runs the key-based query without a transaction, and closes the
    ''' connection again.
    ''' </summary>
    Public Function RecuperaRigheDDTVenditaInTransitoDaChiaviRighe(ByVal ListaChiavi As String, ByVal RecuperaNote As Boolean, ByVal ModalitaRestituzioneNote As FunzioniCommenti.ModalitaRestituzioneNota, Optional ByVal FiltroTipoRiga As String = "") As ArrayList
        ' recupera le note solo se richiesto

        Dim DBdata As New Odbc.OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim DBdataTran As Odbc.OdbcTransaction = Nothing
            Dim lista As ArrayList = RecuperaRigheDDTVenditaInTransitoDaChiaviRighe(DBdata, DBdataTran, ListaChiavi, RecuperaNote, ModalitaRestituzioneNote, FiltroTipoRiga)
            DBdata.Close()
            Return lista
        Catch Error_ As Exception
            Utility.LogRecord(Error_, Login.Utente)
            Return Nothing
        Finally
            ' State 0 is ConnectionState.Closed. The Finally block closes the connection if an
            ' exception left it open; after a normal run it is already closed.
            If DBdata.State <> 0 Then
                DBdata.Close()
            End If
        End Try


    End Function

    Public Function RecuperaRigheDDTVenditaInTransitoDaChiaviRighe(ByRef DBdata As Odbc.OdbcConnection, ByVal ListaChiavi As String, ByVal RecuperaNote As Boolean, ByVal ModalitaRestituzioneNote As FunzioniCommenti.ModalitaRestituzioneNota, Optional ByVal FiltroTipoRiga As String = "") As ArrayList
        Try
            ' Delegates with a Nothing transaction, so the query runs on DBdata alone.
            Return RecuperaRigheDDTVenditaInTransitoDaChiaviRighe(DBdata, Nothing, ListaChiavi, RecuperaNote, ModalitaRestituzioneNote, FiltroTipoRiga)
        Catch Error_ As Exception
            Utility.LogRecord(Error_, Login.Utente)
            Return Nothing
        End Try

    End Function

    Public Function RecuperaRigheDDTVenditaInTransitoDaChiaviRighe(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ListaChiavi As String, ByVal RecuperaNote As Boolean, ByVal ModalitaRestituzioneNote As FunzioniCommenti.ModalitaRestituzioneNota, Optional ByVal FiltroTipoRiga As String = "") As ArrayList
        Try
            ' recupera le righe in transito mediante le chiavi
            Dim arrayRighe As New ArrayList
            Dim StringaComando As String
            Dim Parametri As New List(Of Odbc.OdbcParameter)

            ' This query is looser than the holder-based one. It accepts a STATO that is empty or
            ' NULL, and a DITTA that is NULL, empty or the current company.
            StringaComando = "SELECT * FROM dt_ddtven_tran " _
                            & "WHERE (STATO='' OR STATO IS NULL) AND (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')"
            If FiltroTipoRiga <> "" Then
                ' The row-type placeholders are generated before the key placeholders, matching
                ' their left-to-right order in the query.
                StringaComando = StringaComando & " AND TIPORIGA IN (" & SegnapostiLista(FiltroTipoRiga, Parametri, False) & ")"
            End If
            ' ListaChiavi must contain only integers, such as "12, 15". Integer.Parse throws on
            ' anything else, including an empty list, and the method then logs the error and
            ' returns Nothing. Results are ordered by CHIAVE ascending, not by the order the keys
            ' were given in.
            StringaComando = StringaComando & " AND CHIAVE IN (" & SegnapostiLista(ListaChiavi, Parametri, True) & ") ORDER BY CHIAVE"

            Dim Comando As Odbc.OdbcCommand = Nothing
            If DBdataTran IsNot Nothing Then
                Comando = New Odbc.OdbcCommand(StringaComando, DBdata, DBdataTran)
            Else
                Comando = New Odbc.OdbcCommand(StringaComando, DBdata)
            End If
            For Each Parametro As Odbc.OdbcParameter In Parametri
                Comando.Parameters.Add(Parametro)
            Next

            Dim DAp As New Odbc.OdbcDataAdapter(Comando)
            Dim Tabella As New DataTable
            DAp.Fill(Tabella)
            Dim RigheDati As IEnumerator = Tabella.Rows.GetEnumerator()
            While RigheDati.MoveNext
                Dim ArrayNote As ArrayList = Nothing
                If RecuperaNote Then
                    ArrayNote = PrelevaNoteRigaInTransito(DBdata, DBdataTran, CInt(RigheDati.Current("CHIAVE")), ModalitaRestituzioneNote)
                End If

                arrayRighe.Add(RiempiStrutturaRigaDDTVenditaInTransito(RigheDati, ArrayNote))
            End While
            Return arrayRighe
        Catch Error_ As Exception
            Utility.LogRecord(Error_, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Builds one "?" placeholder per comma-separated element and appends the matching ODBC
    ''' parameter to Parametri. For example, "'A', 'B'" gives "?,?" with VarChar values A and B.
    ''' Surrounding spaces and single quotes are stripped from each element. With ValoriInteri set
    ''' to True, each element is parsed as an Int parameter instead.
    ''' </summary>
    Private Function SegnapostiLista(ByVal Lista As String, ByVal Parametri As List(Of Odbc.OdbcParameter), ByVal ValoriInteri As Boolean) As String
        Dim Segnaposti As New List(Of String)
        For Each Elemento As String In Lista.Split(","c)
            ' Trimming spaces, then quotes, then spaces again accepts both "A, B" and "'A','B'"
            ' forms of the same list.
            Dim Valore As String = Elemento.Trim().Trim("'"c).Trim()
            Dim Parametro As Odbc.OdbcParameter
            If ValoriInteri Then
                Parametro = New Odbc.OdbcParameter("?", Odbc.OdbcType.Int)
                Parametro.Value = Integer.Parse(Valore)
            Else
                Parametro = New Odbc.OdbcParameter("?", Odbc.OdbcType.VarChar)
                Parametro.Value = Valore
            End If
            Parametri.Add(Parametro)
            Segnaposti.Add("?")
        Next
        Return String.Join(",", Segnaposti)
    End Function

    ''' <summary>
    ''' Copies the current DataRow of the enumerator into a new RigaDDTInTransito. With Option
    ''' Strict Off, each column value is converted late-bound to the property's type. A failed
    ''' conversion, such as DBNull into a non-nullable property, is logged and returns Nothing.
    ''' </summary>
    Private Function RiempiStrutturaRigaDDTVenditaInTransito(ByVal RigheDati As IEnumerator, ByVal ArrayNote As ArrayList) As RigaDDTInTransito
        Try
            Dim RigaRitorno As New RigaDDTInTransito

            ' Inserisce i dati riga
            RigaRitorno.Chiave = RigheDati.Current("CHIAVE")
            RigaRitorno.TipoProdotto = RigheDati.Current("TIPOPRODOTTO")
            RigaRitorno.CodiceIntestatario = RigheDati.Current("ELEMENTO")

            RigaRitorno.IndirizzoAlternativo = RigheDati.Current("INDIRIZZOALTERNATIVO")
            RigaRitorno.ClienteFatturazione = RigheDati.Current("CLIENTEFATTURAZIONE")
            RigaRitorno.Valuta = RigheDati.Current("VALUTA")
            RigaRitorno.CausaleVendita = RigheDati.Current("CAUSALE")

            ' TIPORIGA codes 1 to 5 map to the TipoRigaCicloAttivo values. Any other code leaves
            ' TipoRiga at its default value.
            Select Case RigheDati.Current("TIPORIGA")
                Case "1" : RigaRitorno.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Attiva
                Case "2" : RigaRitorno.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Descrittiva
                Case "3" : RigaRitorno.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Commento
                Case "4" : RigaRitorno.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Sconto
                Case "5" : RigaRitorno.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Riferimento
            End Select

            RigaRitorno.Commessa = RigheDati.Current("COMMESSA")
            RigaRitorno.Magazzino = RigheDati.Current("MAGAZZINO")

            RigaRitorno.Prodotto = RigheDati.Current("CODICEARTICOLO")
            RigaRitorno.DescrizioneProdotto = RigheDati.Current("DESCRIZIONEARTICOLO")

            RigaRitorno.UnitaMisura = RigheDati.Current("UM")

            RigaRitorno.Quantita = RigheDati.Current("QUANTITA")
            RigaRitorno.Prezzo = RigheDati.Current("PREZZO")
            RigaRitorno.Sconto1 = RigheDati.Current("SCONTO1")
            RigaRitorno.Sconto2 = RigheDati.Current("SCONTO2")
            RigaRitorno.Sconto3 = RigheDati.Current("SCONTO3")
            RigaRitorno.Sconto4 = RigheDati.Current("SCONTO4")
            RigaRitorno.Sconto5 = RigheDati.Current("SCONTO5")
            RigaRitorno.Sconto6 = RigheDati.Current("SCONTO6")
            RigaRitorno.Sconto7 = RigheDati.Current("SCONTO7")
            RigaRitorno.Sconto8 = RigheDati.Current("SCONTO8")
            RigaRitorno.Sconto9 = RigheDati.Current("SCONTO9")
            RigaRitorno.ScontoNC = RigheDati.Current("SCONTONC")

            RigaRitorno.Riferimenti = RigheDati.Current("RIFERIMENTICLIENTE")
            RigaRitorno.DataRiferimenti = RigheDati.Current("DATARIFERIMENTICLIENTE")

            RigaRitorno.ChiaveOrdine = RigheDati.Current("CHIAVEORDINE")
            RigaRitorno.ChiaveRigaOrdine = RigheDati.Current("CHIAVERIGAORDINE")
            RigaRitorno.ChiaveAllestimento = RigheDati.Current("CHIAVEALLESTIMENTO")
            RigaRitorno.ChiaveRigaAllestimento = RigheDati.Current("CHIAVERIGAALLESTIMENTO")
            RigaRitorno.DataConsegnaRichiesta = RigheDati.Current("DATACONSEGNARICHIESTA")
            RigaRitorno.DataCreazione = RigheDati.Current("DATACREAZIONERIGA")

            RigaRitorno.CodiceIva = RigheDati.Current("CODICEIVA")

            ' PESO is converted to text and parsed with Decimal.Parse, which uses the current
            ' culture's decimal separator.
            RigaRitorno.Peso = Decimal.Parse(CStr(RigheDati.Current("PESO")))
            RigaRitorno.Colli = RigheDati.Current("COLLI")

            RigaRitorno.Capozona = RigheDati.Current("CAPOZONA")
            RigaRitorno.ProvvigioneCapozona = RigheDati.Current("PROVVIGIONECAPOZONA")

            RigaRitorno.Agente = RigheDati.Current("AGENTE")
            RigaRitorno.ProvvigioneAgente = RigheDati.Current("PROVVIGIONEAGENTE")

            RigaRitorno.Negozio = RigheDati.Current("NEGOZIO")
            RigaRitorno.ProvvigioneNegozio = RigheDati.Current("PROVVIGIONENEGOZIO")

            RigaRitorno.Promozione = RigheDati.Current("PROMOZIONE")
            ' solo ddt vendita
            RigaRitorno.DistintaBase = RigheDati.Current("DISTINTABASE")
            RigaRitorno.Coupon = RigheDati.Current("COUPON")

            ' CBool turns a numeric OMAGGIO into True for any non-zero value and False for zero.
            RigaRitorno.Omaggio = CBool(RigheDati.Current("OMAGGIO"))

            ' solo ddt vendita
            RigaRitorno.UMVendita = RigheDati.Current("UMVEN")
            RigaRitorno.QuantitaVendita = RigheDati.Current("QTAVEN")
            RigaRitorno.PrezzoVendita = RigheDati.Current("PRZVEN")

            ' se utilizza array note, gliele passa
            If ArrayNote Is Nothing = False Then
                ' The note list is given to the row as a shallow copy. Adding or removing items
                ' later on either list does not affect the other, but the note objects themselves
                ' are shared.
                RigaRitorno.ListaNote = CType(ArrayNote.Clone, ArrayList)
            End If

            Return RigaRitorno

        Catch Error_ As Exception
            Utility.LogRecord(Error_, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Opens its own connection for a single-key lookup and closes it in both the normal and the
    ''' error path.
    ''' </summary>
    Public Function RecuperaRigaDDTVendita_InTransito(ByVal Chiave As Integer, ByVal RecuperaNote As Boolean, ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota) As RigaDDTInTransito
        Dim DBdata As New Odbc.OdbcConnection

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim DBDataTran As Odbc.OdbcTransaction = Nothing

            ' prepara i dati
            Dim RigaRitorno As RigaDDTInTransito = RecuperaRigaDDTVendita_InTransito(DBdata, DBDataTran, Chiave, RecuperaNote, ModalitaRecuperaNote)

            DBdata.Close()

            Return RigaRitorno
        Catch Error_ As Exception
            Utility.LogRecord(Error_, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> 0 Then
                DBdata.Close()
            End If
        End Try
    End Function

    Public Function RecuperaRigaDDTVendita_InTransito(ByRef DBdata As Odbc.OdbcConnection, ByVal Chiave As Integer, ByVal RecuperaNote As Boolean, ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota) As RigaDDTInTransito
        Try
            ' Delegates with a Nothing transaction so the lookup runs on the given connection
            ' only.
            Return RecuperaRigaDDTVendita_InTransito(DBdata, Nothing, Chiave, RecuperaNote, ModalitaRecuperaNote)

        Catch Error_ As Exception
            Utility.LogRecord(Error_, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns a new, empty RigaDDTInTransito when no row matches, rather than Nothing. Nothing is
    ''' returned only when an error is caught.
    ''' </summary>
    Public Function RecuperaRigaDDTVendita_InTransito(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Chiave As Integer, ByVal RecuperaNote As Boolean, ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota) As RigaDDTInTransito
        Try
            Dim RigaRitorno As New RigaDDTInTransito

            ' recupera riga in transito mediante chiave
            Dim StringaComando As String = "SELECT * FROM dt_ddtven_tran " _
                            & "WHERE DITTA='" & Login.Azienda & "'" _
                            & " AND CHIAVE=" & Chiave

            Dim Comando As Odbc.OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                Comando = New Odbc.OdbcCommand(StringaComando, DBdata)
            Else
                Comando = New Odbc.OdbcCommand(StringaComando, DBdata, DBdataTran)
            End If

            Dim DAp As New Odbc.OdbcDataAdapter(Comando)
            Dim Tabella As New DataTable
            DAp.Fill(Tabella)
            Dim RigheDati As IEnumerator = Tabella.Rows.GetEnumerator()
            While RigheDati.MoveNext

                Dim ArrayNote As ArrayList = Nothing
                If RecuperaNote Then
                    ArrayNote = PrelevaNoteRigaInTransito(DBdata, DBdataTran, CInt(RigheDati.Current("CHIAVE")), ModalitaRecuperaNote)
                End If

                ' If several rows matched, each pass overwrites RigaRitorno, so the last row read
                ' is the one returned.
                RigaRitorno = RiempiStrutturaRigaDDTVenditaInTransito(RigheDati, ArrayNote)
            End While

            Return RigaRitorno
        Catch Error_ As Exception
            Utility.LogRecord(Error_, Login.Utente)
            Return Nothing
        End Try
    End Function

#Region "DDT IN TRANSITO"

    ''' <summary>
    ''' Finds the smallest ROTTA among the preparation headers in dt_allven_head that in-transit
    ''' rows point to through CHIAVEALLESTIMENTO. The in-transit rows are filtered by company, empty
    ''' STATO, holder, causale, warehouse group and currency, as in
    ''' RecuperaRigheDDTVenditaInTransito, but without a row-type filter. It returns "" when no
    ''' header matches and Nothing when an error is caught.
    ''' </summary>
    Public Function RecuperaRottaMinoreRigheInTransito _
      (ByRef DBdata As Odbc.OdbcConnection,
       ByRef DBdataTran As Odbc.OdbcTransaction,
       ByVal Intestatario As String,
       ByVal Causale As String,
       ByVal CodiceMagazzino As String,
       ByVal Valuta As String) As String

        Try
            ' recupera rotta meno recente relativa a ordini con righe in transito appartenenti all'intestatario/causale (e relativo magazzino) passati per parametro

            Dim RottaMinore As String = ""
            Dim StringaComando As String

            'recupera rotta più piccola

            StringaComando = "SELECT COALESCE(MIN(ROTTA),'') FROM dt_allven_head WHERE CHIAVE IN "
            ' The subquery collects the distinct preparation keys of the matching in-transit rows.
            ' The outer MIN is taken only over headers whose CHIAVE is in that set.
            StringaComando = StringaComando _
                              & "(SELECT DISTINCT(CHIAVEALLESTIMENTO) FROM dt_ddtven_tran WHERE DITTA='" & Login.Azienda & "'" _
                              & " AND STATO=''"
            StringaComando = StringaComando _
                              & " AND ELEMENTO='" & Utility.ValidateString(If(Intestatario, ""), TelnoVan.TelnoVan.MatchType.Sql) & "'"
            StringaComando = StringaComando _
                              & " AND CAUSALE='" & Utility.ValidateString(If(Causale, ""), TelnoVan.TelnoVan.MatchType.Sql) & "'"

            ' magazzino
            If CodiceMagazzino <> "" Then
                ' si verifica se ci sono altri magazzini appartenenti allo stesso gruppo di quello richiesto
                Dim fMagazzino As New FunzioniMagazzino(Me.Login)
                ' As in the row query, the requested warehouse is expanded to its whole group
                ' before filtering.
                Dim CodiciMagazziniStessoGruppo As String = fMagazzino.RecuperaCodiciMagazziniDelloStessoGruppo(DBdata, DBdataTran, CodiceMagazzino)
                StringaComando = StringaComando & " AND MAGAZZINO IN('" & CodiciMagazziniStessoGruppo.Replace(",", "','") & "')"
            End If


            StringaComando = StringaComando _
                              & " AND VALUTA='" & Utility.ValidateString(If(Valuta, ""), TelnoVan.TelnoVan.MatchType.Sql) & "'"


            ' Closes the parenthesis opened for the subquery in the IN clause; every filter above
            ' is inside the subquery.
            StringaComando = StringaComando & ")"

            Dim Comando As Odbc.OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                Comando = New Odbc.OdbcCommand(StringaComando, DBdata)
            Else
                Comando = New Odbc.OdbcCommand(StringaComando, DBdata, DBdataTran)
            End If


            ' COALESCE makes the query return '' rather than NULL when no header matches.
            ' Appending "" gives a String to trim even when ExecuteScalar returns Nothing.
            RottaMinore = (Comando.ExecuteScalar() & "").trim()

            Return RottaMinore

        Catch Error_ As Exception
            Utility.LogRecord(Error_, Login.Utente)
            Return Nothing
        End Try

    End Function
#End Region

End Class
