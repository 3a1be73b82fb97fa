' Works out which warehouse stands for a reference group by following the LE links between
' warehouses. It also gathers the warehouses used for test ("collaudo") transfers, and reads and
' inserts warehouse address records in an_maga_indi. Most operations come as three overloads. One
' opens and closes its own connection from Login.DBAziendaString, one reuses an open connection,
' and one also takes an optional transaction and does the real work. Queries keep rows whose DITTA
' equals Login.Azienda or is empty, and for an_maga_indi also NULL. Failures are logged through
' Utility.LogRecord and turned into ERRORE, Nothing or -1 instead of being thrown.
Imports TelnoVan.TelnoVan
Imports System.Data.Odbc
Imports Microsoft.VisualBasic.FileIO

Partial Public Class FunzioniMagazzino

#Region "Dichiarazioni"

#End Region

    ''' <summary>
    ''' Follows the MagazzinoLE chain until it reaches a warehouse whose CodiceGruppo equals
    ''' CodiceGruppoRiferimento, and writes that warehouse's Codice into RisultatoMagazzino. For
    ''' example, with A(group G2, LE B) and B(group G1), asking for A with reference G1 recurses
    ''' into B and returns OK with RisultatoMagazzino = "B". If a warehouse neither matches nor has
    ''' an LE link, no result is assigned: the caller gets the return type's default value and
    ''' RisultatoMagazzino is left as it was.
    ''' </summary>
    Public Function ControlloMagazzinoLE(ByRef DBData As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ByVal CodiceMagazzinoAnalizzato As String, ByVal CodiceGruppoRiferimento As String, ByRef RisultatoMagazzino As String, ByRef HashMagazzini As System.Collections.Generic.Dictionary(Of String, Magazzino)) As TelnoVan.TelnoVan.stResult
        Try
            Dim Magazzino As New Magazzino

            ' HashMagazzini is a cache owned by the caller. Any warehouse already loaded, in this
            ' call or in earlier calls sharing the dictionary, is not read from the database
            ' again.
            If HashMagazzini.ContainsKey(CodiceMagazzinoAnalizzato) Then
                Magazzino = HashMagazzini.Item(CodiceMagazzinoAnalizzato)
            Else
                Magazzino = RecuperaInformazioniMazzino(DBData, DBdataTran, CodiceMagazzinoAnalizzato)
                ' An empty Codice means the lookup found nothing. Throwing before the Add keeps
                ' failed lookups out of the cache, and the Catch turns the throw into ERRORE.
                If If(Magazzino.Codice, "").Trim = "" Then Throw New Exception("er_RecuperaInformazioniMazzino_" & CodiceMagazzinoAnalizzato)
                HashMagazzini.Add(CodiceMagazzinoAnalizzato, Magazzino)
            End If

            ' controlla se il magazzino ha un gruppo
            If Magazzino.CodiceGruppo = CodiceGruppoRiferimento Then
                RisultatoMagazzino = Magazzino.Codice
                ControlloMagazzinoLE = TelnoVan.TelnoVan.stResult.OK
            Else
                ' magazzino non di riferimento per il gruppo e controlla se è assegnato al gruppo per mezzo di una LE
                If If(Magazzino.MagazzinoLE, "").Trim <> "" Then
                    ' The same cache and ByRef result are passed down, so the deepest matching
                    ' warehouse's code reaches the original caller.
                    ControlloMagazzinoLE = ControlloMagazzinoLE(DBData, DBdataTran, Magazzino.MagazzinoLE, CodiceGruppoRiferimento, RisultatoMagazzino, HashMagazzini)
                End If
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return TelnoVan.TelnoVan.stResult.ERRORE
        End Try
    End Function


    ''' <summary>
    ''' funzione di controllo sul magazzino LE
    ''' </summary>
    ''' <param name="CodiceMagazzinoAnalizzato"></param>
    ''' <param name="CodiceGruppoRiferimento"></param>
    ''' <param name="RisultatoMagazzino"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ControlloMagazzinoDaLE(ByVal CodiceMagazzinoAnalizzato As String, ByVal CodiceGruppoRiferimento As String, ByRef RisultatoMagazzino As String) As TelnoVan.TelnoVan.stResult
        ' A dedicated connection is opened for this one check. The Finally closes it even when the
        ' inner call throws, since a State other than 0 means it is not Closed.
        Dim DBData As New System.Data.Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            ' Passing Nothing as the transaction picks the five-argument overload, which runs its
            ' commands without a transaction.
            ControlloMagazzinoDaLE = ControlloMagazzinoDaLE(DBData, Nothing, CodiceMagazzinoAnalizzato, CodiceGruppoRiferimento, RisultatoMagazzino)

            DBData.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ControlloMagazzinoDaLE = TelnoVan.TelnoVan.stResult.ERRORE
        Finally
            If DBData.State <> 0 Then DBData.Close()
        End Try

    End Function

    ''' <summary>
    ''' funzione di controllo sul magazzino LE
    ''' </summary>
    ''' <param name="CodiceMagazzinoAnalizzato"></param>
    ''' <param name="CodiceGruppoRiferimento"></param>
    ''' <param name="RisultatoMagazzino"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ControlloMagazzinoDaLE(ByRef DBData As System.Data.Odbc.OdbcConnection, ByVal CodiceMagazzinoAnalizzato As String, ByVal CodiceGruppoRiferimento As String, ByRef RisultatoMagazzino As String) As TelnoVan.TelnoVan.stResult
        ' Reuses the caller's open connection without a transaction and leaves opening and closing
        ' it to the caller.
        Try
            Return ControlloMagazzinoDaLE(DBData, Nothing, CodiceMagazzinoAnalizzato, CodiceGruppoRiferimento, RisultatoMagazzino)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return TelnoVan.TelnoVan.stResult.ERRORE
        End Try
    End Function

    ''' <summary>
    ''' funzione di controllo sul magazzino LE
    ''' </summary>
    ''' <param name="CodiceMagazzinoAnalizzato"></param>
    ''' <param name="CodiceGruppoRiferimento"></param>
    ''' <param name="RisultatoMagazzino"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ControlloMagazzinoDaLE(ByRef DBData As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ByVal CodiceMagazzinoAnalizzato As String, ByVal CodiceGruppoRiferimento As String, ByRef RisultatoMagazzino As String) As TelnoVan.TelnoVan.stResult
        ' Walks the chain by asking RecuperaMagazzinoDaMagazzinoLE for the warehouse linked to the
        ' analysed code, then recursing on that warehouse's Codice. It stops with OK as soon as a
        ' returned warehouse belongs to CodiceGruppoRiferimento. When an empty Codice comes back,
        ' no result is assigned and RisultatoMagazzino is unchanged.
        Try
            Dim Magazzino As Magazzino
            Magazzino = RecuperaMagazzinoDaMagazzinoLE(DBData, DBdataTran, CodiceMagazzinoAnalizzato)

            ' controlla se il magazzino ha un gruppo
            If If(Magazzino.CodiceGruppo, "").Trim = CodiceGruppoRiferimento Then
                RisultatoMagazzino = Magazzino.Codice
                ControlloMagazzinoDaLE = TelnoVan.TelnoVan.stResult.OK
            Else
                ' magazzino non di riferimento per il gruppo e controlla se è assegnato al gruppo per mezzo di una LE
                If If(Magazzino.Codice, "").Trim <> "" Then
                    ControlloMagazzinoDaLE = ControlloMagazzinoDaLE(DBData, DBdataTran, Magazzino.Codice, CodiceGruppoRiferimento, RisultatoMagazzino)
                End If
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return TelnoVan.TelnoVan.stResult.ERRORE
        End Try
    End Function

    ''' <summary>
    ''' funzione che restituisce dizionario con anagrafica magazzini per controllo trasferimenti di collaudo
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RecuperaMagazziniCollaudo() As System.Collections.Generic.Dictionary(Of String, Magazzino)
        ' Opens its own connection and returns the dictionary built by the transactional overload.
        ' Nothing is returned when the connection or the query fails.
        Dim DBData As New System.Data.Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            RecuperaMagazziniCollaudo = RecuperaMagazziniCollaudo(DBData, Nothing)

            DBData.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaMagazziniCollaudo = Nothing
        Finally
            If DBData.State <> 0 Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' funzione che restituisce dizionario con anagrafica magazzini per controllo trasferimenti di collaudo
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RecuperaMagazziniCollaudo(ByRef DBData As System.Data.Odbc.OdbcConnection) As System.Collections.Generic.Dictionary(Of String, Magazzino)
        Try
            ' Reuses an open connection with no transaction, so the caller keeps ownership of the
            ' connection.
            Return RecuperaMagazziniCollaudo(DBData, Nothing)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' funzione che restituisce dizionario con anagrafica magazzini per controllo trasferimenti di collaudo
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RecuperaMagazziniCollaudo(ByRef DBData As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction) As System.Collections.Generic.Dictionary(Of String, Magazzino)
        ' Builds a dictionary keyed by every distinct non-empty MAGACOLLAUDO value of active
        ' warehouses (STATO NULL or empty) for the company. Each key maps to the full warehouse
        ' record read by RecuperaInformazioniMazzino. Any error discards the partial dictionary
        ' and returns Nothing.
        Try
            RecuperaMagazziniCollaudo = New System.Collections.Generic.Dictionary(Of String, Magazzino)

            Dim Sql As String = "SELECT DISTINCT MAGACOLLAUDO FROM an_magazzini WHERE (DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='')"
            Sql &= "  AND MAGACOLLAUDO <> ''"

            Dim Cmd As OdbcCommand = Nothing
            ' When the connection has a pending transaction, ADO.NET requires every command on it
            ' to carry that transaction. The command is therefore built with it only when one is
            ' supplied.
            If DBdataTran Is Nothing Then
                Cmd = New OdbcCommand(Sql, DBData)
            Else
                Cmd = New OdbcCommand(Sql, DBData, DBdataTran)
            End If
            ' ODBC binds "?" placeholders by position, so the name is only a label. Appending ""
            ' turns a Nothing company into an empty string, so the parameter is never null.
            Cmd.Parameters.AddWithValue("DITTA", Login.Azienda & "")
            Dim DatAd As New OdbcDataAdapter(Cmd)
            Dim DT As New DataTable
            DatAd.Fill(DT)
            For Each Riga As DataRow In DT.Rows
                ' DISTINCT in the query keeps duplicate MAGACOLLAUDO values from reaching Add,
                ' which would throw on a repeated key.
                RecuperaMagazziniCollaudo.Add(Riga("MAGACOLLAUDO"), RecuperaInformazioniMazzino(DBData, DBdataTran, Riga("MAGACOLLAUDO")))
            Next
            '' tiene conto anche della configurazione da parametri aziendali
            If Login.ParametriAziendali.ContainsKey("MAGAZZINOCOLLAUDO") AndAlso (Login.ParametriAziendali.Item("MAGAZZINOCOLLAUDO") & "").trim <> "" AndAlso Not RecuperaMagazziniCollaudo.ContainsKey(CStr(Login.ParametriAziendali.Item("MAGAZZINOCOLLAUDO"))) Then
                RecuperaMagazziniCollaudo.Add(Login.ParametriAziendali.Item("MAGAZZINOCOLLAUDO"), RecuperaInformazioniMazzino(DBData, DBdataTran, Login.ParametriAziendali.Item("MAGAZZINOCOLLAUDO")))
            End If

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaMagazziniCollaudo = Nothing
        End Try
    End Function


#Region "Gestione Indirizzi"
    ''' <summary>
    ''' procedura interna di riempimento della struttura Indirizzi
    ''' </summary>
    ''' <param name="RigheDati"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function RiempiStrutturaAnagraficaIndirizzo(ByVal RigheDati As IEnumerator) As AnagraficaIndirizzo
        ' Copies the columns of the row the enumerator currently points at into an
        ' AnagraficaIndirizzo. The caller must already have called MoveNext. If any column cannot
        ' be converted, the error is logged and Nothing is returned, and callers pass that Nothing
        ' on as it is.
        Try
            With RiempiStrutturaAnagraficaIndirizzo
                .Inuse = RigheDati.Current("INUSE")
                .UserInuse = RigheDati.Current("USERINUSE")
                .PrgInuse = RigheDati.Current("PRGINUSE")
                .PWData = RigheDati.Current("PWDATA")
                .PWUtente = RigheDati.Current("PWUTENTE")
                .PWProgramma = RigheDati.Current("PWPROGRAMMA")
                .Stato = RigheDati.Current("STATO")

                .Codice = RigheDati.Current("CODICE")
                .Descrizione = RigheDati.Current("DESCRIZIONE")
                .CodiceMagazzino = RigheDati.Current("CODICEMAGAZZINO")
                .CAP = RigheDati.Current("CAP")
                .Civico = RigheDati.Current("CIVICO")
                .Fax = RigheDati.Current("FAX")
                .Cellulare = RigheDati.Current("CELLULARE")
                .Localita = RigheDati.Current("LOCALITA")
                ' Concatenating with "" makes a DBNull or blank NAZIONE read as empty, and such
                ' rows get 0 instead of the column value. For example, NULL or "  " gives 0, while
                ' "IT" stays "IT".
                .Nazione = If((RigheDati.Current("NAZIONE") & "").trim <> "", RigheDati.Current("NAZIONE"), 0)
                .Predefinito = RigheDati.Current("PREDEFINITO")
                .Provincia = RigheDati.Current("PROVINCIA")
                .SitoWeb = RigheDati.Current("WEB")
                .Telefono = RigheDati.Current("TELEFONO")
                .EMail = RigheDati.Current("EMAIL")
                .Via = RigheDati.Current("INDIRIZZO")
                .Nota = RigheDati.Current("NOTA")

                .CodAS400 = RigheDati.Current("CODAS400")
                .CodiceGLN = RigheDati.Current("CODICEGLN")
            End With
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RiempiStrutturaAnagraficaIndirizzo = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Preleva il numero di indirizzi per il magazzino passato
    ''' </summary>
    ''' <param name="CodiceMagazzino"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function PrelevaNumeroIndirizzi(ByVal CodiceMagazzino As String) As String
        ' Opens its own connection for the count. Nothing is returned on failure, so callers must
        ' tell Nothing apart from a count of "0".
        Dim DBData As New System.Data.Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            PrelevaNumeroIndirizzi = PrelevaNumeroIndirizzi(DBData, Nothing, CodiceMagazzino)

            DBData.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> 0 Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Preleva il numero di indirizzi per il magazzino passato
    ''' </summary>
    ''' <param name="CodiceMagazzino"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function PrelevaNumeroIndirizzi(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByVal CodiceMagazzino As String) As String
        ' Runs the count on the caller's open connection without a transaction.
        Try
            Return PrelevaNumeroIndirizzi(DBdata, Nothing, CodiceMagazzino)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Preleva il numero di indirizzi per il magazzino passato
    ''' </summary>
    ''' <param name="CodiceMagazzino"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function PrelevaNumeroIndirizzi(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ByVal CodiceMagazzino As String) As String
        Try
            Dim ultimoUpdate As String = ""
            Dim Sql As String = "SELECT COUNT(*) FROM an_maga_indi WHERE (DITTA='' OR DITTA IS NULL OR DITTA=?) AND CODICEMAGAZZINO=?"
            ' The command is first built without a transaction and rebuilt with one only when it
            ' is supplied. Both versions share the same SQL and parameters.
            Dim Cmd As New OdbcCommand(Sql, DBdata)
            If DBdataTran IsNot Nothing Then
                Cmd = New OdbcCommand(Sql, DBdata, DBdataTran)
            End If
            ' Parameters are added in the order of the placeholders, company first and warehouse
            ' second, because ODBC binds by position.
            Cmd.Parameters.AddWithValue("DITTA", Login.Azienda & "")
            Cmd.Parameters.AddWithValue("CODICEMAGAZZINO", CodiceMagazzino & "")
            ' COUNT(*) always yields exactly one row, so a warehouse with no addresses gives 0
            ' rather than Nothing. The scalar is converted to the String return type, so 3
            ' addresses return "3".
            Return Cmd.ExecuteScalar
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Preleva la anagrafica degli indirizzi per il magazzino passato
    ''' </summary>
    ''' <param name="CodiceMagazzino"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function PrelevaAnagraficaIndirizzi(ByVal CodiceMagazzino As String) As ArrayList
        ' Opens its own connection and returns the address list built by the transactional
        ' overload. Nothing is returned on failure.
        Dim DBData As New System.Data.Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            PrelevaAnagraficaIndirizzi = PrelevaAnagraficaIndirizzi(DBData, Nothing, CodiceMagazzino)

            DBData.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> 0 Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Preleva la anagrafica degli indirizzi per il magazzino passato
    ''' </summary>
    ''' <param name="CodiceMagazzino"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function PrelevaAnagraficaIndirizzi(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByVal CodiceMagazzino As String) As ArrayList
        ' Runs the address query on the caller's open connection without a transaction.
        Try
            Return PrelevaAnagraficaIndirizzi(DBdata, Nothing, CodiceMagazzino)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Preleva la anagrafica degli indirizzi per il magazzino passato
    ''' </summary>
    ''' <param name="CodiceMagazzino"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function PrelevaAnagraficaIndirizzi(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ByVal CodiceMagazzino As String) As ArrayList
        ' Returns an empty list when the warehouse has no addresses and Nothing when the query
        ' fails. Rows are ordered with the highest PREDEFINITO value first, then by STATO
        ' ascending, so callers can take the first element as the preferred address.
        Try
            PrelevaAnagraficaIndirizzi = New ArrayList

            Dim Sql As String = "SELECT * FROM an_maga_indi WHERE " &
                                "  (DITTA='' OR DITTA IS NULL OR DITTA=?) AND " &
                                "CODICEMAGAZZINO=? ORDER BY PREDEFINITO DESC,STATO ASC"
            Dim Cmd As New OdbcCommand(Sql, DBdata)
            If DBdataTran IsNot Nothing Then
                Cmd = New OdbcCommand(Sql, DBdata, DBdataTran)
            End If
            Cmd.Parameters.AddWithValue("DITTA", Login.Azienda & "")
            Cmd.Parameters.AddWithValue("CODICEMAGAZZINO", CodiceMagazzino & "")
            Dim DatAd As New OdbcDataAdapter(Cmd)
            Dim DT As New DataTable
            DatAd.Fill(DT)
            ' The enumerator itself is handed to RiempiStrutturaAnagraficaIndirizzo, which reads
            ' its Current row after each MoveNext here.
            Dim RigheDati As IEnumerator = DT.Rows.GetEnumerator
            While RigheDati.MoveNext
                PrelevaAnagraficaIndirizzi.Add(RiempiStrutturaAnagraficaIndirizzo(RigheDati))
            End While
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Preleva una anagrafica degli indirizzi
    ''' </summary>
    ''' <param name="Codice"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function PrelevaAnagraficaIndirizzo(ByVal Codice As Integer) As AnagraficaIndirizzo
        ' Opens its own connection to read a single address by its numeric code. Nothing is
        ' returned on failure.
        Dim DBData As New System.Data.Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            PrelevaAnagraficaIndirizzo = PrelevaAnagraficaIndirizzo(DBData, Nothing, Codice)

            DBData.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> 0 Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Preleva una anagrafica degli indirizzi
    ''' </summary>
    ''' <param name="Codice"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function PrelevaAnagraficaIndirizzo(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByVal Codice As Integer) As AnagraficaIndirizzo
        ' Reads the single address on the caller's open connection without a transaction.
        Try
            Return PrelevaAnagraficaIndirizzo(DBdata, Nothing, Codice)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Preleva una anagrafica degli indirizzi
    ''' </summary>
    ''' <param name="Codice"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function PrelevaAnagraficaIndirizzo(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ByVal Codice As Integer) As AnagraficaIndirizzo
        ' The result starts as a new empty AnagraficaIndirizzo, so a code with no matching row
        ' returns that empty record rather than Nothing.
        Try
            PrelevaAnagraficaIndirizzo = New AnagraficaIndirizzo

            Dim Sql As String = "SELECT * FROM an_maga_indi WHERE (DITTA=? OR DITTA='' OR DITTA IS NULL)"
            ' Codice is an Integer, so the text appended to the SQL is only its digits, with a
            ' leading minus for negative values. The company is still passed as the one positional
            ' parameter.
            Sql &= "  AND CODICE=" & Codice
            Dim Cmd As New OdbcCommand(Sql, DBdata)
            If DBdataTran IsNot Nothing Then
                Cmd = New OdbcCommand(Sql, DBdata, DBdataTran)
            End If
            Cmd.Parameters.AddWithValue("DITTA", Login.Azienda & "")
            Dim DatAd As New OdbcDataAdapter(Cmd)
            Dim DT As New DataTable
            DatAd.Fill(DT)
            Dim RigheDati As IEnumerator = DT.Rows.GetEnumerator
            ' Every matching row overwrites the result, so if more than one row matched, the last
            ' row read would be returned.
            While RigheDati.MoveNext
                PrelevaAnagraficaIndirizzo = RiempiStrutturaAnagraficaIndirizzo(RigheDati)
            End While
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Inesrice una anagrafica indirizzo passata
    ''' </summary>
    ''' <param name="CodiceMagazzino"></param>
    ''' <param name="Descrizione"></param>
    ''' <param name="Indirizzo"></param>
    ''' <param name="Civico"></param>
    ''' <param name="Localita"></param>
    ''' <param name="Provincia"></param>
    ''' <param name="Cap"></param>
    ''' <param name="Nazione"></param>
    ''' <param name="Telefono"></param>
    ''' <param name="Fax"></param>
    ''' <param name="Cellulare"></param>
    ''' <param name="Web"></param>
    ''' <param name="Predefinito"></param>
    ''' <param name="Email"></param>
    ''' <param name="Nota"></param>
    ''' <param name="CodAS400"></param>
    ''' <param name="CodiceGLN"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function InserisciIndirizzo(ByVal CodiceMagazzino As String,
                                       ByVal Descrizione As String,
                                       ByVal Indirizzo As String,
                                       ByVal Civico As String,
                                       ByVal Localita As String,
                                       ByVal Provincia As String,
                                       ByVal Cap As String,
                                       ByVal Nazione As String,
                                       ByVal Telefono As String,
                                       ByVal Fax As String,
                                       ByVal Cellulare As String,
                                       ByVal Web As String,
                                       ByVal Predefinito As String,
                                       ByVal Email As String,
                                       ByVal Nota As String,
                                       ByVal CodAS400 As String,
                                       ByVal CodiceGLN As String) As Integer
        ' Wraps the insert in its own connection and transaction. The transaction is committed
        ' only when a positive id comes back. Otherwise it is rolled back and -1 is returned.
        Dim DBdata As New System.Data.Odbc.OdbcConnection
        Dim DBdataTran As System.Data.Odbc.OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            ' The transaction must be started before the inner overload runs, because every
            ' command that overload issues on this connection has to carry it.
            DBdataTran = DBdata.BeginTransaction()

            Dim idInserito As Integer = InserisciIndirizzo(DBdata, DBdataTran, CodiceMagazzino, Descrizione, Indirizzo, Civico, Localita, Provincia, Cap, Nazione, Telefono, Fax, Cellulare, Web, Predefinito, Email, Nota, CodAS400, CodiceGLN)
            ' A zero or negative id is treated as failure. For example, an inner result of -1
            ' throws, and the Catch then rolls back and returns -1 instead of committing.
            If idInserito <= 0 Then Throw New Exception("er_InserisciIndirizzo")
            DBdataTran.Commit()

            DBdata.Close()
            Return idInserito
        Catch ex As Exception
            ' The check covers failures in Open, which happen before BeginTransaction and leave
            ' DBdataTran as Nothing.
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        Finally
            ' Closes the connection when the Catch returns early. On the success path the explicit
            ' Close has already run and this check finds the state is 0.
            If DBdata.State <> 0 Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Inesrice una anagrafica indirizzo passata
    ''' </summary>
    ''' <param name="CodiceMagazzino"></param>
    ''' <param name="Descrizione"></param>
    ''' <param name="Indirizzo"></param>
    ''' <param name="Civico"></param>
    ''' <param name="Localita"></param>
    ''' <param name="Provincia"></param>
    ''' <param name="Cap"></param>
    ''' <param name="Nazione"></param>
    ''' <param name="Telefono"></param>
    ''' <param name="Fax"></param>
    ''' <param name="Cellulare"></param>
    ''' <param name="Web"></param>
    ''' <param name="Predefinito"></param>
    ''' <param name="Email"></param>
    ''' <param name="Nota"></param>
    ''' <param name="CodAS400"></param>
    ''' <param name="CodiceGLN"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function InserisciIndirizzo(ByRef DBdata As System.Data.Odbc.OdbcConnection,
                                       ByRef DBdataTran As System.Data.Odbc.OdbcTransaction,
                                       ByVal CodiceMagazzino As String,
                                       ByVal Descrizione As String,
                                       ByVal Indirizzo As String,
                                       ByVal Civico As String,
                                       ByVal Localita As String,
                                       ByVal Provincia As String,
                                       ByVal Cap As String,
                                       ByVal Nazione As String,
                                       ByVal Telefono As String,
                                       ByVal Fax As String,
                                       ByVal Cellulare As String,
                                       ByVal Web As String,
                                       ByVal Predefinito As String,
                                       ByVal Email As String,
                                       ByVal Nota As String,
                                       ByVal CodAS400 As String,
                                       ByVal CodiceGLN As String) As Integer
        ' Delegates the write to InserisciIndirizzo_Dati on the caller's connection and
        ' transaction, and never commits or rolls back itself. Any non-positive id is logged and
        ' normalised to -1. For example, an inner result of 0 becomes -1, which the self-contained
        ' overload then also rejects and rolls back.
        Try
            ' inserimento della anagrafica
            Dim idInserito As Integer = InserisciIndirizzo_Dati(DBdata, DBdataTran, CodiceMagazzino, Descrizione, Indirizzo, Civico, Localita, Provincia, Cap, Nazione, Telefono, Fax, Cellulare, Web, Predefinito, Email, Nota, CodAS400, CodiceGLN)
            If idInserito <= 0 Then Throw New Exception("er_InserisciIndirizzo")

            Return idInserito
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

#End Region

End Class
