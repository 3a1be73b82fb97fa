' Reads, inserts, updates and checks payment header rows in the dt_scad_pagh table over ODBC. Each
' operation comes in up to three overloads. The one without a connection opens its own connection
' from Login.DBAziendaString, and for writes it also opens a transaction that it commits or rolls
' back. The one taking only a connection passes a Nothing transaction. The one taking a connection
' and a transaction builds and runs the SQL. Every overload catches its own errors, logs them with
' Utility.LogRecord and signals failure through its return value (Nothing, -1 or False) instead of
' throwing, so callers must test the result. Reads keep only rows whose DITTA is null, empty or
' equal to Login.Azienda.
Option Explicit On

Imports System
Imports System.Data
Imports System.Data.Odbc
Imports System.IO
Imports System.Xml.XPath
Imports System.Xml.Serialization
Imports System.Security.Cryptography
Imports System.Math
Imports TelnoVan.TelnoVan
Imports PWKernel.FunzioniPW
Imports PWKernel.FunzioniCondivise

Partial Public Class FunzioniScadenziari

#Region "Testata pagamento"

    ''' <summary>
    ''' Opens a private connection, delegates to the transaction-aware overload with no transaction
    ''' and closes the connection. A Nothing result can come from this catch or from the inner
    ''' overload's own catch, so the caller cannot tell which step failed.
    ''' </summary>
    Public Function RecuperaListaTestataPagamentoDaChiaveDistinta(ByVal ChiaveDistinta As Integer) As ArrayList
        Dim DBdata As New OdbcConnection

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            RecuperaListaTestataPagamentoDaChiaveDistinta = RecuperaListaTestataPagamentoDaChiaveDistinta(DBdata, CType(Nothing, OdbcTransaction), ChiaveDistinta)

            DBdata.Close()

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaListaTestataPagamentoDaChiaveDistinta = Nothing
        Finally
            ' Runs whether or not the Try succeeded, so a connection left open by an exception
            ' after Open is still released.
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Uses the caller's already open connection without a transaction and leaves opening and
    ''' closing to the caller.
    ''' </summary>
    Public Function RecuperaListaTestataPagamentoDaChiaveDistinta(ByRef DBdata As OdbcConnection, ByVal ChiaveDistinta As Integer) As ArrayList
        Try
            RecuperaListaTestataPagamentoDaChiaveDistinta = RecuperaListaTestataPagamentoDaChiaveDistinta(DBdata, CType(Nothing, OdbcTransaction), ChiaveDistinta)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaListaTestataPagamentoDaChiaveDistinta = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Returns one structure per matching header, converted by RiempiStrutturaTestataPagamento. No
    ''' match gives an empty ArrayList and an error gives Nothing, so callers can tell "none found"
    ''' from "failed".
    ''' </summary>
    Public Function RecuperaListaTestataPagamentoDaChiaveDistinta(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveDistinta As Integer) As ArrayList
        Try
            'Dichiarazione delle variabili
            Dim cmd As OdbcCommand
            Dim SqlString As String
            Dim dt_dati As DataTable
            Dim da_dati As OdbcDataAdapter
            Dim rec_dati As DataRow
            Dim ListaTestataPagamento As ArrayList

            'Inizializzazione delle variabili
            ListaTestataPagamento = New ArrayList

            ' The only ? placeholder is bound by position to the parameter added below, so the
            ' "@DITTA" name is just a label. ChiaveDistinta is written in as an integer literal,
            ' e.g. 42 gives "CHIAVEDISTINTA=42".
            SqlString = "SELECT * FROM dt_scad_pagh" _
                        & " WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?)" _
                        & " AND CHIAVEDISTINTA=" & ChiaveDistinta

            cmd = Nothing

            ' When the caller has a transaction, the command is enlisted in it, so the query runs
            ' inside that transaction and sees its uncommitted changes.
            If DBdataTran Is Nothing Then
                cmd = New OdbcCommand(SqlString, DBdata)
            Else
                cmd = New OdbcCommand(SqlString, DBdata, DBdataTran)
            End If
            ' Appending "" turns a Nothing company into an empty string, so the bound parameter is
            ' never null.
            cmd.Parameters.AddWithValue("@DITTA", Login.Azienda & "")

            da_dati = New OdbcDataAdapter(cmd)
            dt_dati = New DataTable
            da_dati.Fill(dt_dati)

            ' Ciclo di lettura delle righe di dati
            For Each rec_dati In dt_dati.Rows
                ListaTestataPagamento.Add(RiempiStrutturaTestataPagamento(rec_dati))
            Next

            RecuperaListaTestataPagamentoDaChiaveDistinta = ListaTestataPagamento

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaListaTestataPagamentoDaChiaveDistinta = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Same private-connection wrapper pattern as above, for the lookup by accounting registration
    ''' key.
    ''' </summary>
    Public Function PrelevaTestataPagamentoDaKRegContabile(ByVal KRegCont As Integer) As TestataPagamento
        Dim DBdata As New OdbcConnection

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            PrelevaTestataPagamentoDaKRegContabile = PrelevaTestataPagamentoDaKRegContabile(DBdata, CType(Nothing, OdbcTransaction), KRegCont)

            DBdata.Close()

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            PrelevaTestataPagamentoDaKRegContabile = Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Delegates on the caller's open connection with no transaction.
    ''' </summary>
    Public Function PrelevaTestataPagamentoDaKRegContabile(ByRef DBdata As OdbcConnection, ByVal KRegCont As Integer) As TestataPagamento
        Try
            PrelevaTestataPagamentoDaKRegContabile = PrelevaTestataPagamentoDaKRegContabile(DBdata, CType(Nothing, OdbcTransaction), KRegCont)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            PrelevaTestataPagamentoDaKRegContabile = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Returns the header linked to registration KRegCont. The loop overwrites the variable on each
    ''' row, so if several rows match, the last one read is returned. No match returns Nothing,
    ''' which is also the error result.
    ''' </summary>
    Public Function PrelevaTestataPagamentoDaKRegContabile(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal KRegCont As Integer) As TestataPagamento
        Try
            Dim TestataPagamentoDaRest As TestataPagamento
            ' Starting from Nothing is what makes an empty result set return Nothing rather than a
            ' blank structure.
            TestataPagamentoDaRest = Nothing

            Dim SqlString As String = "SELECT * FROM dt_scad_pagh" _
                        & " WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?)" _
                        & " AND KREGCONT=" & KRegCont

            Dim cmd As OdbcCommand = Nothing

            If DBdataTran Is Nothing Then
                cmd = New OdbcCommand(SqlString, DBdata)
            Else
                cmd = New OdbcCommand(SqlString, DBdata, DBdataTran)
            End If
            cmd.Parameters.AddWithValue("@DITTA", Login.Azienda & "")

            Dim da_dati As New OdbcDataAdapter(cmd)
            Dim dt_dati As New DataTable
            da_dati.Fill(dt_dati)

            ' Ciclo di lettura delle righe di dati
            Dim rec_dati As DataRow
            For Each rec_dati In dt_dati.Rows
                TestataPagamentoDaRest = RiempiStrutturaTestataPagamento(rec_dati)
            Next

            PrelevaTestataPagamentoDaKRegContabile = TestataPagamentoDaRest

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            PrelevaTestataPagamentoDaKRegContabile = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Private-connection wrapper for the lookup of payments by due-date key.
    ''' </summary>
    Public Function RecuperaListaTestataPagamentoDaChiaviScadenza(ByVal KScadenza As Integer) As ArrayList
        Dim DBdata As New OdbcConnection

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            RecuperaListaTestataPagamentoDaChiaviScadenza = RecuperaListaTestataPagamentoDaChiaviScadenza(DBdata, CType(Nothing, OdbcTransaction), KScadenza)

            DBdata.Close()

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaListaTestataPagamentoDaChiaviScadenza = Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Delegates on the caller's open connection with no transaction.
    ''' </summary>
    Public Function RecuperaListaTestataPagamentoDaChiaviScadenza(ByRef DBdata As OdbcConnection, ByVal KScadenza As Integer) As ArrayList
        Try
            RecuperaListaTestataPagamentoDaChiaviScadenza = RecuperaListaTestataPagamentoDaChiaviScadenza(DBdata, CType(Nothing, OdbcTransaction), KScadenza)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaListaTestataPagamentoDaChiaviScadenza = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Finds the headers of every payment that settled any amount on scadenza KScadenza. The
    ''' subquery collects the distinct CHIAVEPAGAMENTO values of dt_scad_pag lines for that scadenza
    ''' with a non-zero VALOREPAGATO, and the outer query returns the headers with those keys.
    ''' </summary>
    Public Function RecuperaListaTestataPagamentoDaChiaviScadenza(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal KScadenza As Integer) As ArrayList
        Try
            'Dichiarazione delle variabili
            Dim cmd As OdbcCommand
            Dim SqlString As String
            Dim dt_dati As DataTable
            Dim da_dati As OdbcDataAdapter
            Dim rec_dati As DataRow
            Dim ListaTestataPagamento As ArrayList

            'Inizializzazione delle variabili
            ListaTestataPagamento = New ArrayList

            SqlString = "SELECT * FROM dt_scad_pagh" _
                        & " WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?)" _
                        & " AND CHIAVE IN"
            ' The subquery repeats the company filter, so a payment line from another company
            ' cannot pull in a header even if the keys coincide.
            SqlString = SqlString _
                        & " (SELECT DISTINCT CHIAVEPAGAMENTO FROM dt_scad_pag WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?)" _
                        & " AND CHIAVESCADENZA=" & KScadenza & " AND VALOREPAGATO<>0" & ")"

            cmd = Nothing

            If DBdataTran Is Nothing Then
                cmd = New OdbcCommand(SqlString, DBdata)
            Else
                cmd = New OdbcCommand(SqlString, DBdata, DBdataTran)
            End If
            ' The SQL has two ? placeholders, the outer one first and the subquery one second.
            ' They are bound in the order the parameters are added, so both lines are needed even
            ' though they carry the same value.
            cmd.Parameters.AddWithValue("@DITTA1", Login.Azienda & "")
            cmd.Parameters.AddWithValue("@DITTA2", Login.Azienda & "")

            da_dati = New OdbcDataAdapter(cmd)
            dt_dati = New DataTable
            da_dati.Fill(dt_dati)

            ' Ciclo di lettura delle righe di dati
            For Each rec_dati In dt_dati.Rows
                ListaTestataPagamento.Add(RiempiStrutturaTestataPagamento(rec_dati))
            Next

            RecuperaListaTestataPagamentoDaChiaviScadenza = ListaTestataPagamento

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaListaTestataPagamentoDaChiaviScadenza = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Wraps the insert in its own connection and transaction. It returns the new header key, or -1
    ''' if anything fails, in which case nothing is committed.
    ''' </summary>
    Public Function InserisciTestataPagamento(ByVal DataRegistrazione As Integer, ByVal DataDoc As Integer, ByVal NumeroDoc As String, ByVal Cliente As String, ByVal Valuta As String, _
                                              ByVal Importo As Decimal, ByVal BancaAppoggio As String, ByVal Nota As String, ByVal DataEmissioneRiba As Integer, _
                                              ByVal PortafoglioRiba As String, ByVal AnticipoRiba As Boolean, ByVal ChiaveDistinta As Integer, ByVal TipoPagamento As String, _
                                              ByVal InviatoContabilita As StatoInvioContabilita, ByVal TipoScadenziario As TipoScadenziario, ByVal KSepa As Integer, ByVal Cambio As Decimal) As Integer

        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            DBDataTran = DBData.BeginTransaction

            InserisciTestataPagamento = InserisciTestataPagamento(DBData, DBDataTran, DataRegistrazione, DataDoc, NumeroDoc, Cliente, Valuta, _
                                                                  Importo, BancaAppoggio, Nota, DataEmissioneRiba, PortafoglioRiba, AnticipoRiba, _
                                                                  ChiaveDistinta, TipoPagamento, InviatoContabilita, TipoScadenziario, KSepa, Cambio)

            ' The inner overload reports failure as -1 instead of throwing, so this check is what
            ' routes a failed insert into the Catch and its rollback.
            If InserisciTestataPagamento <= 0 Then
                Throw New Exception("er_InserisciTestataPagamento")
            End If

            DBDataTran.Commit()

            DBData.Close()

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' DBDataTran is still Nothing if Open or BeginTransaction failed, and then there is
            ' nothing to roll back.
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            InserisciTestataPagamento = -1
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Computes the next key as MAX(CHIAVE)+1, inserts a row with literal values and returns that
    ''' key, or -1 on failure. It never commits or rolls back; that is left to the owner of
    ''' DBDataTran.
    ''' </summary>
    Public Function InserisciTestataPagamento(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal DataRegistrazione As Integer, ByVal DataDoc As Integer, _
                                              ByVal NumeroDoc As String, ByVal Cliente As String, ByVal Valuta As String, ByVal Importo As Decimal, ByVal BancaAppoggio As String, ByVal Nota As String, _
                                              ByVal DataEmissioneRiba As Integer, ByVal PortafoglioRiba As String, ByVal AnticipoRiba As Boolean, ByVal ChiaveDistinta As Integer, ByVal TipoPagamento As String, _
                                              ByVal InviatoContabilita As StatoInvioContabilita, ByVal TipoScadenziario As TipoScadenziario, ByVal KSepa As Integer, ByVal Cambio As Decimal) As Integer
        Try
            Dim SqlString As String
            Dim cmd As OdbcCommand
            Dim MaxChiave As Integer = 1
            Dim LastChiave As String

            'Predispongo la stringa
            SqlString = "SELECT MAX(CHIAVE) FROM dt_scad_pagh"
            cmd = Nothing

            If DBDataTran Is Nothing Then
                cmd = New OdbcCommand(SqlString, DBData)
            Else
                cmd = New OdbcCommand(SqlString, DBData, DBDataTran)
            End If

            ' When the table has no rows, MAX(CHIAVE) gives no value and the text stays empty, so
            ' MaxChiave keeps its starting value of 1. With an existing maximum of 57, the new key
            ' is 58.
            LastChiave = CStr(cmd.ExecuteScalar & "")
            If LastChiave <> "" Then MaxChiave = Integer.Parse(LastChiave) + 1

            SqlString = "INSERT INTO dt_scad_pagh (STATO,DITTA,INUSE,USERINUSE,PRGINUSE,PWUTENTE,PWPROGRAMMA,"
            SqlString += "CHIAVE,DATAREGISTRAZIONE,DATADOC,NUMERODOC,CLIENTE,VALUTA,IMPORTO,BANCAAPPOGGIO,NOTA,INVIATO," _
                       & "DATAEMISSIONERIBA,PORTAFOGLIORIBA,ANTICIPORIBA,CHIAVEDISTINTA,TIPOPAGAMENTO,TIPOSCADENZIARIO," _
                       & "KREGCONT,KSEPA,CAMBIO) VALUES"
            ' Fixed values fill the first columns: STATO empty, DITTA from the ? parameter, INUSE
            ' 0 and empty lock and user fields. KREGCONT is written as 0 further down, and a
            ' registration is linked later through LegaRegistrazioneAPagamento.
            SqlString += "('',?,0,'','','','',"
            SqlString += MaxChiave & ","
            SqlString += DataRegistrazione & ","
            SqlString += DataDoc & ","
            ' Text values are passed through Utility.ValidateString and placed between single
            ' quotes. Only DITTA goes through a bound parameter.
            SqlString += "'" & Utility.ValidateString(NumeroDoc, MatchType.AlphaNumeric) & "',"
            SqlString += "'" & Utility.ValidateString(Cliente, MatchType.AlphaNumeric) & "',"
            SqlString += "'" & Utility.ValidateString(Valuta, MatchType.AlphaNumeric) & "',"
            ' Math.Round on a Decimal uses banker's rounding by default, so 12.345 becomes 12.34.
            ' Replacing a comma with a dot keeps the literal valid SQL when the current culture
            ' writes decimals as "12,34".
            SqlString += Round(Importo, 2).ToString.Replace(",", ".") & ","
            SqlString += "'" & Utility.ValidateString(BancaAppoggio, MatchType.AlphaNumeric) & "',"
            SqlString += "'" & Utility.ValidateString(Nota, MatchType.AlphaNumeric) & "',"
            ' The two enum arguments are stored as their integer values.
            SqlString += CInt(InviatoContabilita) & ","
            SqlString += DataEmissioneRiba & ","
            SqlString += "'" & Utility.ValidateString(PortafoglioRiba, MatchType.AlphaNumeric) & "',"
            SqlString += Utility.Convert_BooleanToInt(AnticipoRiba) & ","
            SqlString += ChiaveDistinta & ","
            SqlString += "'" & Utility.ValidateString(TipoPagamento, MatchType.AlphaNumeric) & "',"
            SqlString += CInt(TipoScadenziario) & ",0, " & KSepa & ","
            ' The exchange rate keeps six decimals and gets the same decimal-separator fix as the
            ' amount.
            SqlString += Round(Cambio, 6).ToString.Replace(",", ".") & ")"

            If DBDataTran Is Nothing Then
                cmd = New OdbcCommand(SqlString, DBData)
            Else
                cmd = New OdbcCommand(SqlString, DBData, DBDataTran)
            End If
            cmd.Parameters.AddWithValue("@DITTA", Login.Azienda & "")

            ' If no row was affected, the throw sends control to the Catch, which returns -1.
            If cmd.ExecuteNonQuery <= 0 Then
                Throw New Exception("er_InserisciTestataPagamento")
            End If

            InserisciTestataPagamento = MaxChiave

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            InserisciTestataPagamento = -1
        End Try

    End Function

    ''' <summary>
    ''' Converts the string key with CType inside the Try. A non-numeric key therefore throws after
    ''' the transaction has begun and ends in a rollback with a False result.
    ''' </summary>
    Public Function ModificaTestataPagamento(ByVal Chiave As String, ByVal DataRegistrazione As Integer, ByVal DataDoc As Integer, ByVal NumeroDoc As String, ByVal Cliente As String, _
                                             ByVal Valuta As String, ByVal Importo As Decimal, ByVal BancaAppoggio As String, ByVal Nota As String, ByVal Inviato As StatoInvioContabilita, _
                                             ByVal DataEmissioneRiba As Integer, ByVal PortafoglioRiba As String, ByVal AnticipoRiba As Boolean, ByVal ChiaveDistinta As Integer, _
                                             ByVal TipoPagamento As String, ByVal Cambio As Decimal, ByVal AggRighePagamento As Boolean) As Boolean

        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            ' The inner overload returns False instead of throwing, so this test turns its failure
            ' into an exception that reaches the rollback.
            If ModificaTestataPagamento(DBData, DBDataTran, CType(Chiave, Integer), DataRegistrazione, DataDoc, NumeroDoc, Cliente, Valuta, Importo, BancaAppoggio, Nota, Inviato, DataEmissioneRiba, PortafoglioRiba, AnticipoRiba, ChiaveDistinta, TipoPagamento, Cambio, AggRighePagamento) = False Then
                Throw New Exception("er_ModificaTestataPagamento_" & Chiave)
            End If

            DBDataTran.Commit()
            DBData.Close()

            ModificaTestataPagamento = True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            ModificaTestataPagamento = False
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Rewrites every editable column of header Chiave, stamps PWDATA, PWUTENTE and PWPROGRAMMA,
    ''' and requires exactly one affected row. When AggRighePagamento is set, it copies DataDoc into
    ''' DATAPAGAMENTO on all the payment's lines and recomputes the payment state of each linked
    ''' invoice. Any failing step returns False, and the caller decides whether to roll back.
    ''' </summary>
    Public Function ModificaTestataPagamento(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer, ByVal DataRegistrazione As Integer, ByVal DataDoc As Integer, ByVal NumeroDoc As String, ByVal Cliente As String, _
                                             ByVal Valuta As String, ByVal Importo As Decimal, ByVal BancaAppoggio As String, ByVal Nota As String, ByVal Inviato As StatoInvioContabilita, ByVal DataEmissioneRiba As Integer, ByVal PortafoglioRiba As String, ByVal AnticipoRiba As Boolean, _
                                             ByVal ChiaveDistinta As Integer, ByVal TipoPagamento As String, ByVal Cambio As Decimal, ByVal AggRighePagamento As Boolean) As Boolean
        Try
            Dim SqlString As String
            Dim cmd As OdbcCommand

            'Predispongo la stringa
            SqlString = "UPDATE dt_scad_pagh SET"
            SqlString = SqlString & " PWDATA=CURRENT_TIMESTAMP,"
            ' The two ? placeholders are bound in order by the two AddWithValue calls after the
            ' command is created: user first, program second.
            SqlString = SqlString & " PWUTENTE=?,"
            SqlString = SqlString & " PWPROGRAMMA=?,"
            SqlString = SqlString & " DATAREGISTRAZIONE=" & DataRegistrazione & ","
            SqlString = SqlString & " DATADOC=" & DataDoc & ","
            SqlString = SqlString & " NUMERODOC='" & Utility.ValidateString(NumeroDoc, MatchType.AlphaNumeric) & "',"
            SqlString = SqlString & " CLIENTE='" & Utility.ValidateString(Cliente, MatchType.AlphaNumeric) & "',"
            SqlString = SqlString & " VALUTA='" & Utility.ValidateString(Valuta, MatchType.AlphaNumeric) & "',"
            SqlString = SqlString & " IMPORTO=" & Round(Importo, 2).ToString.Replace(",", ".") & ","
            SqlString = SqlString & " BANCAAPPOGGIO='" & Utility.ValidateString(BancaAppoggio, MatchType.AlphaNumeric) & "',"
            SqlString = SqlString & " NOTA='" & Utility.ValidateString(Nota, MatchType.AlphaNumeric) & "',"
            SqlString = SqlString & " INVIATO=" & CInt(Inviato) & ","
            SqlString = SqlString & " DATAEMISSIONERIBA=" & DataEmissioneRiba & ","
            SqlString = SqlString & " PORTAFOGLIORIBA='" & Utility.ValidateString(PortafoglioRiba, MatchType.AlphaNumeric) & "',"
            SqlString = SqlString & " ANTICIPORIBA=" & Utility.Convert_BooleanToInt(AnticipoRiba) & ","
            SqlString = SqlString & " CHIAVEDISTINTA=" & ChiaveDistinta & ","
            SqlString = SqlString & " TIPOPAGAMENTO='" & Utility.ValidateString(TipoPagamento, MatchType.AlphaNumeric) & "',"
            SqlString = SqlString & " CAMBIO=" & Round(Cambio, 6).ToString.Replace(",", ".")

            ' The update has no company filter and is matched on the key alone.
            SqlString = SqlString & " WHERE CHIAVE=" & Chiave

            cmd = Nothing

            If DBdataTran Is Nothing Then
                cmd = New OdbcCommand(SqlString, DBdata)
            Else
                cmd = New OdbcCommand(SqlString, DBdata, DBdataTran)
            End If
            cmd.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
            cmd.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")

            ' Zero affected rows means no header has that key. That case, and any count other than
            ' 1, is treated as failure.
            If cmd.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_ModificaTestataPagamento_" & Chiave)
            End If

            ' riaggiorno la tabella righe pagamento
            If AggRighePagamento Then
                SqlString = "UPDATE dt_scad_pag SET"
                SqlString = SqlString & " PWDATA=CURRENT_TIMESTAMP,"
                SqlString = SqlString & " PWUTENTE=?,"
                SqlString = SqlString & " PWPROGRAMMA=?,"
                SqlString = SqlString & " DATAPAGAMENTO=" & DataDoc
                SqlString = SqlString & " WHERE CHIAVEPAGAMENTO=" & Chiave

                ' Created with DBdataTran directly, so this update joins the same transaction as
                ' the header update above.
                cmd = New OdbcCommand(SqlString, DBdata, DBdataTran)
                cmd.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
                cmd.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")

                ' Only a negative count is an error. A header with no payment lines still
                ' succeeds, unlike the header update, which needs exactly one row.
                If cmd.ExecuteNonQuery < 0 Then
                    Throw New Exception("er_ModificaRighePagamento_Testata_" & Chiave)
                End If

                ' a questo punto aggiorno lo stato di pagamento delle fatture collegate
                Dim ListaScadenze As ArrayList = RecuperaListaScadenzeDaTestataPagamento(DBdata, DBdataTran, Chiave, TipoScadenziario.Nessuno)
                If ListaScadenze IsNot Nothing AndAlso ListaScadenze.Count > 0 Then
                    For Each objelem As Object In ListaScadenze
                        Dim ScadTemp As Scadenza = CType(objelem, Scadenza)
                        ' Each invoice is refreshed using the scadenza's own ChiaveFattura and
                        ' TipoScadenziario. The first refusal aborts the loop, and the method
                        ' returns False.
                        If AggiornaPagamentoFattura(DBdata, DBdataTran, CInt(ScadTemp.ChiaveFattura), True, ScadTemp.TipoScadenziario) = False Then
                            Throw New Exception("er_AggiornaPagamentoFattura")
                        End If
                    Next
                End If
            End If
            ModificaTestataPagamento = True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ModificaTestataPagamento = False
        End Try

    End Function

    ''' <summary>
    ''' Private-connection and transaction wrapper for linking a header to a registration. A
    ''' non-numeric Chiave fails inside the Try and is rolled back.
    ''' </summary>
    Public Function LegaRegistrazioneAPagamento(ByVal Chiave As String, ByVal KRegCont As Integer) As Boolean

        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            If LegaRegistrazioneAPagamento(DBData, DBDataTran, CType(Chiave, Integer), KRegCont) = False Then
                Throw New Exception("er_LegaRegistrazioneAPagamento_" & Chiave)
            End If

            DBDataTran.Commit()
            DBData.Close()

            LegaRegistrazioneAPagamento = True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            LegaRegistrazioneAPagamento = False
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Writes KRegCont into KREGCONT of header Chiave and stamps the audit columns. This is the
    ''' value PrelevaTestataPagamentoDaKRegContabile later searches on. Exactly one row must change,
    ''' otherwise the method returns False.
    ''' </summary>
    Public Function LegaRegistrazioneAPagamento(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer, ByVal KRegCont As Integer) As Boolean
        Try
            Dim SqlString As String
            Dim cmd As OdbcCommand

            'Predispongo la stringa
            SqlString = "UPDATE dt_scad_pagh SET"
            SqlString = SqlString & " PWDATA=CURRENT_TIMESTAMP,"
            SqlString = SqlString & " PWUTENTE=?,"
            SqlString = SqlString & " PWPROGRAMMA=?,"
            SqlString = SqlString & " KREGCONT=" & KRegCont

            SqlString = SqlString & " WHERE CHIAVE=" & Chiave
            cmd = Nothing

            If DBdataTran Is Nothing Then
                cmd = New OdbcCommand(SqlString, DBdata)
            Else
                cmd = New OdbcCommand(SqlString, DBdata, DBdataTran)
            End If
            cmd.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
            cmd.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")

            If cmd.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_LegaRegistrazioneAPagamento_" & Chiave)
            End If
            LegaRegistrazioneAPagamento = True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            LegaRegistrazioneAPagamento = False
        End Try

    End Function

    ''' <summary>
    ''' Private-connection wrapper for the deletability check. Because an error also returns False,
    ''' a failure reads the same as "cannot be deleted".
    ''' </summary>
    Public Function ControllaEliminabilitaTestataPagamento(ByVal Chiave As Integer) As Boolean
        Dim DBdata As New OdbcConnection

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            ControllaEliminabilitaTestataPagamento = ControllaEliminabilitaTestataPagamento(DBdata, CType(Nothing, OdbcTransaction), Chiave)

            DBdata.Close()

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ControllaEliminabilitaTestataPagamento = False
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Delegates on the caller's open connection with no transaction.
    ''' </summary>
    Public Function ControllaEliminabilitaTestataPagamento(ByRef DBData As OdbcConnection, ByVal Chiave As Integer) As Boolean
        Try
            ControllaEliminabilitaTestataPagamento = ControllaEliminabilitaTestataPagamento(DBData, CType(Nothing, OdbcTransaction), Chiave)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ControllaEliminabilitaTestataPagamento = False
        End Try

    End Function

    ''' <summary>
    ''' Counts the dt_scad rows reached by this payment through lines with an empty or null STATO
    ''' and a positive VALOREPAGATO, and that also have CAUSALECONT='AN' and PAGAMENTO='A'. Any such
    ''' row blocks deletion. For example, a count of 2 returns False and a count of 0 returns True.
    ''' </summary>
    Public Function ControllaEliminabilitaTestataPagamento(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Chiave As Integer) As Boolean
        Try
            Dim SqlString As String
            Dim cmd As OdbcCommand

            SqlString = " SELECT count(*) "
            SqlString += " FROM dt_scad "
            SqlString += " WHERE CHIAVE IN "
            ' Ottengo l'elenco delle fatture con pagamenti alleggati a prescindere se contabilizzate tutte oppure no
            SqlString = SqlString & " (SELECT DISTINCT CHIAVESCADENZA FROM dt_scad_pag WHERE (STATO IS NULL OR STATO='') AND (DITTA IS NULL OR DITTA='' OR DITTA=?) "
            ' Here only positive amounts count (VALOREPAGATO>0), whereas the lookup by scadenza
            ' accepts any non-zero value, so lines with a negative amount do not block deletion.
            SqlString = SqlString & " AND CHIAVEPAGAMENTO=" & Chiave & " AND VALOREPAGATO>0)"
            SqlString += " AND CAUSALECONT='AN'"
            SqlString += " AND PAGAMENTO='A'"

            cmd = Nothing

            ' The transaction is attached only when one is supplied, which is the same choice the
            ' other methods make with an If block.
            If DBDataTran IsNot Nothing Then cmd = New OdbcCommand(SqlString, DBData, DBDataTran) Else cmd = New OdbcCommand(SqlString, DBData)
            cmd.Parameters.AddWithValue("@DITTA", Login.Azienda & "")

            ' count(*) always yields a single number, even when no rows match, so the conversion
            ' gets 0 rather than a missing value.
            Dim Contatore As Integer = CInt(cmd.ExecuteScalar)
            If Contatore > 0 Then
                ControllaEliminabilitaTestataPagamento = False
            Else
                ControllaEliminabilitaTestataPagamento = True
            End If

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ControllaEliminabilitaTestataPagamento = False
        End Try

    End Function

#End Region

End Class
