' Reads warehouse records from the an_magazzini table over ODBC and maps each row into a Magazzino
' value. Most lookups come in three overloads. One opens its own connection from the login's
' company connection string, one takes an open connection, and one also takes an optional
' transaction. The first two forward down to the last, where the query actually runs. Results are
' filled into a DataTable and each row passes through RiempiStrutturaMagazzino. Errors are logged
' through Utility with the login's user and turned into a Nothing result instead of being thrown
' to the caller.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniMagazzino

    ''' <summary>
    ''' Login supplies the connection string, the company code used in DITTA filters, and the user
    ''' name recorded with every logged error.
    ''' </summary>
    Dim Login As StrutturaLogin
    ''' <summary>
    ''' Built from the same login; provides error logging plus the SQL helper and string-validation
    ''' calls used when building queries.
    ''' </summary>
    Dim Utility As TelnoVan.TelnoVan

    ''' <summary>
    ''' Both fields are set only here, so every method relies on an instance created through this
    ''' constructor.
    ''' </summary>
    Public Sub New(ByVal LoginValue As StrutturaLogin)
        Login = LoginValue
        Utility = New TelnoVan.TelnoVan(Login)
    End Sub

    ''' <summary>
    ''' Copies the enumerator's current DataTable row into a new Magazzino, column by column,
    ''' through late-bound access by column name. The caller must already have called MoveNext so
    ''' that Current is a valid row. A missing column or a failed conversion is logged and yields
    ''' Nothing, so one bad value discards the whole record.
    ''' </summary>
    Private Function RiempiStrutturaMagazzino(ByVal RigheDati As System.Collections.IEnumerator) As Magazzino

        Try
            Dim Risultato As Magazzino = Nothing

            Risultato.Codice = RigheDati.Current("CODICE")
            Risultato.Descrizione = RigheDati.Current("DESCRIZIONE")
            Risultato.TipoMagazzino = RigheDati.Current("TIPOMAGAZZINO")
            Risultato.CodiceGruppo = RigheDati.Current("CODICEGRUPPO")
            ' Appending an empty string and trimming lets a null or blank value fall through to
            ' False instead of reaching Boolean.Parse. Boolean.Parse accepts only true/false text
            ' in any letter case. "TRUE" gives True and "  " gives False, while "1" throws and the
            ' catch returns Nothing for the record.
            If (RigheDati.Current("MAGAZZINODEFAULT") & "").trim() <> "" Then
                Risultato.MagazzinoDiDefault = Boolean.Parse(RigheDati.Current("MAGAZZINODEFAULT"))
            Else
                Risultato.MagazzinoDiDefault = False
            End If

            Risultato.CodiceElementoAssociato = RigheDati.Current("CODICEELEMENTOASSOCIATO")
            Risultato.TipoElementoAssociato = RigheDati.Current("TIPOELEMENTOASSOCIATO")
            Risultato.FaseDiProduzioneAssociata = RigheDati.Current("FASEPRODUZIONEASSOCIATA")
            Risultato.ConsideraInCalcoloMRP = RigheDati.Current("CONSIDERAINCALCOLOMRP")

            ' Set to False first so an empty column leaves it False; a non-empty value goes
            ' through the same Boolean.Parse rule as MAGAZZINODEFAULT.
            Risultato.MovimentazioneConBuoni = False
            If (RigheDati.Current("MOVIMENTAZIONECONBUONI") & "").trim() <> "" Then
                Risultato.MovimentazioneConBuoni = Boolean.Parse(RigheDati.Current("MOVIMENTAZIONECONBUONI"))
            End If
            Risultato.NonMovimentabile = RigheDati.Current("NONMOVIMENTABILE")
            Risultato.Ubicazioni = RigheDati.Current("UBICAZIONI")
            Risultato.UbicazioneDefaultRicezione = RigheDati.Current("UBICAZIONEDEFAULTRICEZIONE")
            Risultato.UbicazioneDefaultSpedizione = RigheDati.Current("UBICAZIONEDEFAULTSPEDIZIONE")
            Risultato.UbicazioneDefaultProduzione = RigheDati.Current("UBICAZIONEDEFAULTPRODUZIONE")
            Risultato.UbicazioneDefaultTrasporto = RigheDati.Current("UBICAZIONEDEFAULTTRASPORTO")
            Risultato.ConsideraGiacExtraMRP = RigheDati.Current("CONSIDERAGIACEXTRAMRP")
            Risultato.CentroDiCosto = RigheDati.Current("CENTRODICOSTO")
            Risultato.Fiscale = RigheDati.Current("FISCALE")
            Risultato.Lettore = RigheDati.Current("LETTORE")

            Risultato.MagazzinoLE = RigheDati.Current("MAGALE")

            Risultato.ConsideraGiacTranMRP = RigheDati.Current("CONSIDERAGIACTRANMRP")

            Risultato.GestioneEsclusiva = RigheDati.Current("GESTIONEESCLUSIVA")
            Risultato.magazzinoCollaudo = RigheDati.Current("MAGACOLLAUDO")
            Risultato.MagazzinoArrivoMerce = RigheDati.Current("MAGAARRIVOMERCE")
            Risultato.MagazzinoAccettazione = RigheDati.Current("MAGAACCETTAZIONE")
            Risultato.AliasMagazzino = RigheDati.Current("ALIAS")

            Risultato.Cespiti = RigheDati.Current("CESPITI")


            Risultato.DPI = RigheDati.Current("DPI")

            Risultato.MagazziniOrigineImpegno = RigheDati.Current("MAGAZZINIORIIMPEGNO")

            Risultato.MagazzinoTransito = RigheDati.Current("MAGATRANSITO")
            Risultato.GiorniConfermaTransito = RigheDati.Current("GIORNICONFERMATRANSITO")

            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Opens a dedicated connection, delegates to the connection overload and closes the connection
    ''' once the lookup returns.
    ''' </summary>
    Public Function RecuperaInformazioniMazzino(ByVal Codice As String) As Magazzino
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim risultato As Magazzino
            risultato = Me.RecuperaInformazioniMazzino(DBdata, Codice)

            DBdata.Close()
            Return risultato

        Catch ex As System.Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing

        End Try
    End Function

    ''' <summary>
    ''' Runs the single-record lookup on the caller's open connection, outside any transaction.
    ''' </summary>
    Public Function RecuperaInformazioniMazzino(ByRef DBdata As OdbcConnection, ByVal Codice As String) As Magazzino
        Try
            Return RecuperaInformazioniMazzino(DBdata, Nothing, Codice)
        Catch ex As System.Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Fetches the warehouse whose CODICE equals Codice. When a transaction is passed, the command
    ''' is enlisted in it, so the read runs inside that transaction on the same connection.
    ''' </summary>
    Public Function RecuperaInformazioniMazzino(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Codice As String) As Magazzino

        Try
            Dim Risultato As Magazzino = Nothing
            Dim pQuery As String = "SELECT * FROM an_magazzini WHERE CODICE=?"
            Dim pComm As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                pComm = New OdbcCommand(pQuery, DBdata)
            Else
                pComm = New OdbcCommand(pQuery, DBdata, DBdataTran)
            End If
            ' ODBC binds ? placeholders by position, so the parameter name does not matter here.
            ' Appending an empty string turns a Nothing code into "", which then matches only rows
            ' with an empty CODICE.
            pComm.Parameters.AddWithValue("@CODICE", Codice & "")
            Dim pDataAdapter As New OdbcDataAdapter(pComm)
            Dim pDataTable As New DataTable
            pDataAdapter.Fill(pDataTable)

            Dim RigheDati As System.Collections.IEnumerator = pDataTable.Rows.GetEnumerator

            ' Every matching row is mapped, but each one overwrites the previous result. Duplicate
            ' codes therefore return the last row read, and no match returns Nothing.
            While (RigheDati.MoveNext())
                Risultato = RiempiStrutturaMagazzino(RigheDati)
            End While

            Return Risultato

        Catch ex As System.Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing

        End Try

    End Function

    ''' <summary>
    ''' Opens its own connection for the description search; a failure to open or search is logged
    ''' and gives Nothing.
    ''' </summary>
    Public Function RecuperaListaMagazziniDaDescrizione(ByVal Descrizione As String) As System.Collections.ArrayList
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim risultato As Collections.ArrayList
            risultato = RecuperaListaMagazziniDaDescrizione(DBdata, Descrizione)
            DBdata.Close()
            Return risultato

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return Nothing

        End Try

    End Function
    Public Function RecuperaListaMagazziniDaDescrizione(ByRef DBdata As OdbcConnection, ByVal Descrizione As String) As System.Collections.ArrayList
        Try
            Return RecuperaListaMagazziniDaDescrizione(DBdata, Nothing, Descrizione)
        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return Nothing

        End Try
    End Function
    ''' <summary>
    ''' Finds warehouses whose DESCRIZIONE equals Descrizione exactly, then reloads each one by its
    ''' code through the single-record lookup instead of mapping the row directly. Two rows sharing
    ''' a code both yield the last row read for that code.
    ''' </summary>
    Public Function RecuperaListaMagazziniDaDescrizione(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Descrizione As String) As System.Collections.ArrayList
        Try
            Dim Risultato As New Collections.ArrayList


            Dim pQuery As String = "SELECT * FROM an_magazzini WHERE DESCRIZIONE=?"
            Dim pComm As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                pComm = New OdbcCommand(pQuery, DBdata)
            Else
                pComm = New OdbcCommand(pQuery, DBdata, DBdataTran)
            End If
            pComm.Parameters.AddWithValue("@DESCRIZIONE", Descrizione & "")
            Dim pDataAdapter As New OdbcDataAdapter(pComm)
            Dim pDataTable As New DataTable
            pDataAdapter.Fill(pDataTable)

            ' Fill has already buffered all rows, so the connection is free for the per-row
            ' lookups that follow on the same connection and transaction.
            Dim RigheDati As System.Collections.IEnumerator = pDataTable.Rows.GetEnumerator
            While (RigheDati.MoveNext())
                ' A lookup that fails adds Nothing to the list instead of stopping the loop.
                Risultato.Add(RecuperaInformazioniMazzino(DBdata, DBdataTran, RigheDati.Current("CODICE")))
            End While

            Return Risultato

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return Nothing

        End Try
    End Function

    ''' <summary>
    ''' The Finally block closes the connection when an exception leaves it open. On success it is
    ''' already closed, and the state check skips the second Close.
    ''' </summary>
    Public Function RecuperaInformazioniMazzinoDefault() As Magazzino
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim risultato As Magazzino
            risultato = RecuperaInformazioniMazzinoDefault(DBdata, Nothing)

            DBdata.Close()
            Return risultato

        Catch ex As System.Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> Data.ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Default-warehouse lookup on the caller's connection with no transaction.
    ''' </summary>
    Public Function RecuperaInformazioniMazzinoDefault(ByRef DBdata As OdbcConnection) As Magazzino
        Try
            Return RecuperaInformazioniMazzinoDefault(DBdata, Nothing)
        Catch ex As System.Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the default warehouse of the login's company: rows whose DITTA equals Login.Azienda
    ''' and whose MAGAZZINODEFAULT compares equal to the literal 'true'. If several rows are
    ''' flagged, the last one read wins; if none are, the result is Nothing.
    ''' </summary>
    Public Function RecuperaInformazioniMazzinoDefault(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction) As Magazzino

        Try
            Dim Risultato As Magazzino
            Risultato = Nothing
            Dim pQuery As String = "SELECT * FROM an_magazzini WHERE DITTA=? AND MAGAZZINODEFAULT='true'"
            Dim pComm As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                pComm = New OdbcCommand(pQuery, DBdata)
            Else
                pComm = New OdbcCommand(pQuery, DBdata, DBdataTran)
            End If
            pComm.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            Dim pDataAdapter As New OdbcDataAdapter(pComm)
            Dim pDataTable As New DataTable
            pDataAdapter.Fill(pDataTable)

            Dim RigheDati As System.Collections.IEnumerator = pDataTable.Rows.GetEnumerator

            While (RigheDati.MoveNext())
                Risultato = RiempiStrutturaMagazzino(RigheDati)
            End While

            Return Risultato

        Catch ex As System.Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing

        End Try

    End Function

    ''' <summary>
    ''' Connection-owning form of the associated-element lookup; the optional arguments are passed
    ''' through unchanged.
    ''' </summary>
    Public Function RecuperaMazzinoDaElementoAssociato(ByVal TipoElementoAssociato As String, ByVal CodiceElementoAssociato As String, ByVal MagazzinoImpegnoOrigine As String, Optional ByVal IncludiMagazziniTransito As Boolean = False, Optional ByVal MagazzinoTransitoOrigine As String = Nothing) As Magazzino
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim risultato As Magazzino
            risultato = RecuperaMazzinoDaElementoAssociato(DBdata, TipoElementoAssociato, CodiceElementoAssociato, MagazzinoImpegnoOrigine, IncludiMagazziniTransito, MagazzinoTransitoOrigine)

            DBdata.Close()
            Return risultato

        Catch ex As System.Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing

        End Try
    End Function

    Public Function RecuperaMazzinoDaElementoAssociato(ByRef DBdata As OdbcConnection, ByVal TipoElementoAssociato As String, ByVal CodiceElementoAssociato As String, ByVal MagazzinoImpegnoOrigine As String, Optional ByVal IncludiMagazziniTransito As Boolean = False, Optional ByVal MagazzinoTransitoOrigine As String = Nothing) As Magazzino
        Try
            Return RecuperaMazzinoDaElementoAssociato(DBdata, Nothing, TipoElementoAssociato, CodiceElementoAssociato, MagazzinoImpegnoOrigine, IncludiMagazziniTransito, MagazzinoTransitoOrigine)

        Catch ex As System.Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing

        End Try
    End Function

    ''' <summary>
    ''' Picks one warehouse tied to an associated element (type and code) that may be used for the
    ''' given origin warehouse. Values go into the SQL text after Utility.ValidateString with the
    ''' SoloNumeriTestoNoApici match type rather than as parameters. For that reason this command
    ''' has no ? placeholders and adds no parameters.
    ''' </summary>
    Public Function RecuperaMazzinoDaElementoAssociato(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal TipoElementoAssociato As String, ByVal CodiceElementoAssociato As String, ByVal MagazzinoImpegnoOrigine As String, Optional ByVal IncludiMagazziniTransito As Boolean = False, Optional ByVal MagazzinoTransitoOrigine As String = Nothing) As Magazzino

        Try
            Dim Risultato As Magazzino = Nothing
            Dim pQuery As String = "SELECT * FROM an_magazzini WHERE " & Utility.SQL_DittaStato(True, True, "DITTA", "")
            pQuery &= " AND TIPOELEMENTOASSOCIATO='" & Utility.ValidateString(If(TipoElementoAssociato, ""), TelnoVan.TelnoVan.MatchType.SoloNumeriTestoNoApici) & "'"
            pQuery &= " AND CODICEELEMENTOASSOCIATO='" & Utility.ValidateString(If(CodiceElementoAssociato, ""), TelnoVan.TelnoVan.MatchType.SoloNumeriTestoNoApici) & "'"
            ' Wrapping the stored list in commas makes each code match as a whole entry. With
            ' MAGAZZINIORIIMPEGNO 'M01,M05', the text ',M01,M05,' matches '%,M05,%' but not
            ' '%,M0,%'. An empty list accepts any origin warehouse.
            pQuery &= " AND (MAGAZZINIORIIMPEGNO = '' OR CONCAT(',', MAGAZZINIORIIMPEGNO, ',') LIKE '%," & Utility.ValidateString(If(MagazzinoImpegnoOrigine, ""), TelnoVan.TelnoVan.MatchType.SoloNumeriTestoNoApici) & ",%')"

            ' Unless transit warehouses are requested, this excludes any code that appears as the
            ' MAGATRANSITO of some row the company/status filter selects.
            If Not IncludiMagazziniTransito Then
                pQuery &= " AND CODICE NOT IN (SELECT MAGATRANSITO FROM an_magazzini WHERE " & Utility.SQL_DittaStato(True, True, "DITTA", "") & ")"
            End If
            ' Only Nothing skips this filter. An empty string still adds it and matches rows with
            ' an empty MAGATRANSITO.
            If MagazzinoTransitoOrigine IsNot Nothing Then
                pQuery &= " AND MAGATRANSITO = '" & Utility.ValidateString(If(MagazzinoTransitoOrigine, ""), TelnoVan.TelnoVan.MatchType.SoloNumeriTestoNoApici) & "'"
            End If
            ' Descending order puts warehouses with an explicit origin list ahead of those with an
            ' empty one, so a specific match beats a generic one. The paging clause is appended
            ' after ORDER BY so it applies to the sorted rows.
            pQuery &= " ORDER BY MAGAZZINIORIIMPEGNO DESC"
            pQuery &= Utility.SQL_Paginate(0, 1)
            Dim pComm As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                pComm = New OdbcCommand(pQuery, DBdata)
            Else
                pComm = New OdbcCommand(pQuery, DBdata, DBdataTran)
            End If
            Dim pDataAdapter As New OdbcDataAdapter(pComm)
            Dim pDataTable As New DataTable
            pDataAdapter.Fill(pDataTable)

            Dim RigheDati As System.Collections.IEnumerator = pDataTable.Rows.GetEnumerator

            While (RigheDati.MoveNext())
                Risultato = RiempiStrutturaMagazzino(RigheDati)
            End While

            Return Risultato

        Catch ex As System.Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing

        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection for the group listing and closes it after the list is built.
    ''' </summary>
    Public Function RecuperaListaMagazziniDaGruppoMagazzino(ByVal CodiceGruppoMagazzino As String) As System.Collections.ArrayList
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim risultato As Collections.ArrayList
            risultato = RecuperaListaMagazziniDaGruppoMagazzino(DBdata, CodiceGruppoMagazzino)

            DBdata.Close()
            Return risultato

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function
    Public Function RecuperaListaMagazziniDaGruppoMagazzino(ByRef DBdata As OdbcConnection, ByVal CodiceGruppoMagazzino As String) As System.Collections.ArrayList
        Try
            Return RecuperaListaMagazziniDaGruppoMagazzino(DBdata, Nothing, CodiceGruppoMagazzino)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Lists every warehouse in a group, mapping each row directly. It accepts rows with no company
    ''' or with the login's company, and only rows whose STATO is null or empty.
    ''' </summary>
    Public Function RecuperaListaMagazziniDaGruppoMagazzino(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceGruppoMagazzino As String) As System.Collections.ArrayList
        Try
            Dim Risultato As New Collections.ArrayList
            Dim pQuery As String = "SELECT * FROM an_magazzini WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='')"
            ' The group code is validated and concatenated into the text, leaving the DITTA
            ' placeholder as the only ? to bind.
            pQuery &= " AND CODICEGRUPPO='" & Utility.ValidateString(If(CodiceGruppoMagazzino, ""), TelnoVan.TelnoVan.MatchType.SoloNumeriTestoNoApici) & "'"
            Dim pComm As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                pComm = New OdbcCommand(pQuery, DBdata)
            Else
                pComm = New OdbcCommand(pQuery, DBdata, DBdataTran)
            End If
            ' The single positional parameter fills the DITTA=? placeholder with the company code,
            ' using "" when Azienda is Nothing.
            pComm.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            Dim pDataAdapter As New OdbcDataAdapter(pComm)
            Dim pDataTable As New DataTable
            pDataAdapter.Fill(pDataTable)

            Dim RigheDati As System.Collections.IEnumerator = pDataTable.Rows.GetEnumerator

            While (RigheDati.MoveNext())
                ' A row that fails to map is still added, as a Nothing entry.
                Risultato.Add(RiempiStrutturaMagazzino(RigheDati))
            End While

            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Passes Nothing as the transaction to the four-argument overload. The Finally block closes
    ''' the connection if an exception left it open.
    ''' </summary>
    Public Function RecuperaListaMagazzini(ByVal FiltroUbicazioni As BooleanFilter, ByVal FiltroTipoMaga As tipoMagazzino) As System.Collections.ArrayList
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim risultato As Collections.ArrayList = RecuperaListaMagazzini(DBdata, Nothing, FiltroUbicazioni, FiltroTipoMaga)
            DBdata.Close()
            Return risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> Data.ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try

    End Function
    ''' <summary>
    ''' Runs the filtered list on the caller's open connection without a transaction.
    ''' </summary>
    Public Function RecuperaListaMagazzini(ByRef DBdata As OdbcConnection, ByVal FiltroUbicazioni As BooleanFilter, ByVal FiltroTipoMaga As tipoMagazzino) As System.Collections.ArrayList
        Try
            Return RecuperaListaMagazzini(DBdata, Nothing, FiltroUbicazioni, FiltroTipoMaga)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function
End Class
