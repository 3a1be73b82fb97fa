' Manages three kinds of document records over ODBC: a document's entry in the send-status queue,
' the links between documents and authorization lists, and labels of documents still to be
' scanned. Most operations come as overloads: the outer one opens a connection from
' Login.DBAziendaString, and for writes also begins a transaction, then delegates to an overload
' that takes the caller's connection and transaction so that several steps can share one unit of
' work. Inner overloads log failures through Utility.LogRecord and return False or Nothing. The
' outer write overloads turn a False into an exception so the transaction is rolled back, and
' every outer overload closes its connection in a Finally block.
Imports System.Web
Imports TelnoVan.TelnoVan
Imports TelnoVan.TelnoVan.DBTYPE
Imports System.Xml.XPath
Imports Siberix
Imports OfficeOpenXml
Imports OfficeOpenXml.Style
Imports System.Drawing
Imports Ionic.Zip

Partial Public Class FunzioniDocumentale

#Region "Eliminazione documenti da codice docuemnto"
    ''' <summary>
    ''' Removes a document's queue entry as a standalone unit of work. The commit runs only when the
    ''' inner overload returns True. A False becomes an exception, so the catch block rolls back,
    ''' logs and returns False.
    ''' </summary>
    Public Function EliminaDaCodaXSettaStatoInvioDocumento(ByVal CodiceDoc As Integer) As Boolean
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdatatran As Odbc.OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdatatran = DBdata.BeginTransaction

            If EliminaDaCodaXSettaStatoInvioDocumento(DBdata, DBdatatran, CodiceDoc) = False Then
                Throw New Exception("er_EliminaDaCodaXSettaStatoInvioDocumento")
            End If

            DBdatatran.Commit()
            DBdata.Close()

            Return True

        Catch ex As Exception

            ' DBdatatran is still Nothing if opening the connection or beginning the transaction
            ' failed, and then there is nothing to roll back.
            If Not DBdatatran Is Nothing Then
                DBdatatran.Rollback()
            End If

            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' Closes the connection when an exception left it open; after a successful commit it
            ' is already closed.
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Resolves the document code to its property record inside the caller's transaction before
    ''' deleting. A record whose Codice is zero or negative counts as a missing document and yields
    ''' False without touching the queue.
    ''' </summary>
    Public Function EliminaDaCodaXSettaStatoInvioDocumento(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal CodiceDoc As Integer) As Boolean
        Dim ProprietaDocumento As DocumentProperty
        Try
            ProprietaDocumento = Me.ProprietaDocumento(DBdata, DBdataTran, CodiceDoc)
            If ProprietaDocumento.Codice <= 0 Then
                Throw New Exception("er_ProprietaDocumento_" & CodiceDoc)
            Else
                Return EliminaDaCodaXSettaStatoInvioDocumento(DBdata, DBdataTran, ProprietaDocumento)
            End If
        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Deletes every queue row for the document. Deleting no rows counts as failure, so calling
    ''' this for a document that is not queued returns False and makes the outer overload roll back.
    ''' </summary>
    Public Function EliminaDaCodaXSettaStatoInvioDocumento(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Documento As DocumentProperty) As Boolean
        Try

            Dim Stringa As String = "DELETE FROM dt_arch_settastatoinvio_queue WHERE CODICEDOCUMENTO=" & Documento.Codice
            Dim Comando As New Odbc.OdbcCommand(Stringa, DBdata, DBdataTran)
            If Comando.ExecuteNonQuery <= 0 Then
                Throw New Exception("ER_DELETE_ dt_arch_settastatoinvio_queue KDOC_" & Documento.Codice)
            End If
            Return True

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region

#Region "Liste autorizzazione documenti"
    ''' <summary>
    ''' Opens its own connection, without a transaction, and returns the inner overload's list.
    ''' Nothing signals a logged error, while an empty list means the document is on no list with an
    ''' empty STATO.
    ''' </summary>
    Public Function RecuperaListeAutorizzazione(ByVal ChiaveDocumento As Integer) As ArrayList
        Dim DBdata As New Odbc.OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            ' Assigning to the function name sets the return value, so the connection can be
            ' closed before the function exits.
            RecuperaListeAutorizzazione = RecuperaListeAutorizzazione(DBdata, ChiaveDocumento)
            DBdata.Close()

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Collects the keys of the lists a document is on, counting only link rows whose STATO is
    ''' empty. AggiungiALista writes that same empty STATO, so newly added links are found. The
    ''' command is not enlisted in any transaction, and the elements are the raw column values as
    ''' the driver returns them, not converted to Integer.
    ''' </summary>
    Public Function RecuperaListeAutorizzazione(ByRef DBdata As Odbc.OdbcConnection, ByVal ChiaveDocumento As Integer) As ArrayList
        Try
            Dim Liste As New ArrayList()
            Dim Stringa As String = "SELECT CHIAVELISTA FROM dt_arch_lsaut WHERE STATO='' AND CODICEDOCUMENTO = " & ChiaveDocumento


            Dim Comando As New Odbc.OdbcCommand(Stringa, DBdata)
            Dim Adattatore As New Odbc.OdbcDataAdapter(Comando)
            Dim Tabellaliste As New DataTable
            Adattatore.Fill(Tabellaliste)

            Dim Riga As DataRow
            For Each Riga In Tabellaliste.Rows
                Liste.Add(Riga("CHIAVELISTA"))
            Next
            Return Liste

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Returns from inside Try and leaves closing the connection to the Finally block; Nothing
    ''' means an error was logged.
    ''' </summary>
    Public Function RecuperaDocumentiAutorizzatiALista(ByVal ChiaveLista As Integer) As ArrayList
        Dim DBdata As New Odbc.OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Return RecuperaDocumentiAutorizzatiALista(DBdata, ChiaveLista)
        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Mirror of RecuperaListeAutorizzazione: for one list key it returns the codes of linked
    ''' documents with an empty STATO, one entry per matching row, so a document linked twice
    ''' appears twice.
    ''' </summary>
    Public Function RecuperaDocumentiAutorizzatiALista(ByRef DBdata As Odbc.OdbcConnection, ByVal ChiaveLista As Integer) As ArrayList
        Try
            Dim Documenti As New ArrayList()
            Dim Stringa As String = "SELECT CODICEDOCUMENTO FROM dt_arch_lsaut WHERE STATO='' AND CHIAVELISTA = " & ChiaveLista


            Dim Comando As New Odbc.OdbcCommand(Stringa, DBdata)
            Dim Adattatore2 As New Odbc.OdbcDataAdapter(Comando)
            Dim tabdocumentilista As New DataTable
            Adattatore2.Fill(tabdocumentilista)

            'recupero tutti i documneti visibili nella LISTA
            Dim RigaLSAUT As DataRow
            For Each RigaLSAUT In tabdocumentilista.Rows
                Documenti.Add(RigaLSAUT("CODICEDOCUMENTO"))
            Next

            Return Documenti

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Unlinks a document from a list in its own transaction. As with the queue removal, a False
    ''' from the inner overload becomes an exception that triggers rollback and logging.
    ''' </summary>
    Public Function EliminaDaLista(ByVal ChiaveLista As Integer, ByVal ChiaveDocumento As Integer) As Boolean
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing

        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            DBdataTran = DBdata.BeginTransaction

            If EliminaDaLista(DBdata, DBdataTran, ChiaveLista, ChiaveDocumento) = False Then
                Throw New Exception("er_EliminaDaLista_" & ChiaveLista & "_" & ChiaveDocumento)
            End If

            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception

            If Not DBdataTran Is Nothing Then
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

    Public Function EliminaDaLista(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveLista As Integer, ByVal ChiaveDocumento As Integer) As Boolean
        Try
            ' Matches on both keys but not on STATO, so a link is removed whatever its state. If
            ' no row matched, ExecuteNonQuery returns 0 and the method reports failure.
            Dim Stringa As String = "DELETE FROM dt_arch_lsaut WHERE CODICEDOCUMENTO=" & ChiaveDocumento & " AND CHIAVELISTA=" & ChiaveLista
            Dim Comando As New Odbc.OdbcCommand(Stringa, DBdata, DBdataTran)
            If Comando.ExecuteNonQuery <= 0 Then
                Throw New Exception("ER_dt_archiviodocumentale_listeautorizzate")
            End If
            Return True
        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Links a document to a list in its own transaction and commits only when the insert reports
    ''' at least one row.
    ''' </summary>
    Public Function AggiungiALista(ByVal ChiaveLista As Integer, ByVal ChiaveDocumento As Integer) As Boolean
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            If AggiungiALista(DBdata, DBdataTran, ChiaveLista, ChiaveDocumento) = False Then
                Throw New Exception("er_AggiungiALista_" & ChiaveLista & "_" & ChiaveDocumento)
            End If


            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception

            If Not DBdataTran Is Nothing Then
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

    Public Function AggiungiALista(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveLista As Integer, ByVal ChiaveDocumento As Integer) As Boolean
        Try
            Dim Stringa As String
            ' The new link gets INUSE 0, empty USERINUSE and PRGINUSE, and an empty STATO, which
            ' is exactly what the two retrieval queries filter on. No existing link is looked up
            ' first.
            Stringa = "INSERT INTO dt_arch_lsaut(INUSE,USERINUSE,PRGINUSE,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CODICEDOCUMENTO,CHIAVELISTA) VALUES"
            ' ChiaveDocumento and ChiaveLista are Integers, so concatenating them puts plain
            ' numeric literals into the SQL text.
            Stringa = Stringa & "(0,'','',?,?,?,''," & ChiaveDocumento & "," & ChiaveLista & ")"
            Dim Comando As New Odbc.OdbcCommand(Stringa, DBdata, DBdataTran)
            ' ODBC binds ? placeholders by position, not by name, so these three AddWithValue
            ' calls must stay in the order PWUTENTE, PWPROGRAMMA, DITTA to match the column list.
            Comando.Parameters.AddWithValue("PWUTENTE", Login.Utente)
            Comando.Parameters.AddWithValue("PWPROGRAMMA", Login.ApplicazioneDelTab)
            Comando.Parameters.AddWithValue("DITTA", Login.Azienda)
            If Comando.ExecuteNonQuery <= 0 Then
                Throw New Exception("ER_dt_archiviodocumentale_listeautorizzate")
            End If
            Return True
        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
#End Region

#Region "Etichette TO SCAN"
    ''' <summary>
    ''' Builds the descriptive record for a scanned document after validating its reference. Each
    ''' command is enlisted in DBdataTran only when one is passed, so this works with or without a
    ''' transaction. It returns Nothing both when the reference fails validation and on any error,
    ''' but only errors are logged.
    ''' </summary>
    Public Function RecuperaInfoScannedDocument(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal TipoRiferimento As String,
                                                ByVal Riferimento As String, ByVal NumeroDocumento As String,
                                                ByVal DataDocumento As Integer, ByVal DescrizioneDoc As String,
                                                ByVal Protocollo As String, ByVal Elemento As String, ByVal TipoDocumento As String,
                                                ByVal DataProtocollo As Integer, ByVal Valuta As String, ByVal Importo As Decimal) As InfoScannedDocument
        Try
            Dim Stringa As String
            Dim Comando As Odbc.OdbcCommand
            Dim ScannedDocument As New InfoScannedDocument
            ScannedDocument = Nothing
            Stringa = ""
            ' Both the reference type and the reference value are required. An empty one, or a
            ' type outside the five codes below, throws and ends in a logged Nothing.
            If Not TipoRiferimento = "" AndAlso Not Riferimento = "" Then
                Select Case TipoRiferimento
                    Case "N_OC"
                        Stringa = "SELECT COUNT(*) FROM dt_ordven_head WHERE NUMEROORDINE=?"
                        If DBdataTran Is Nothing Then
                            Comando = New Odbc.OdbcCommand(Stringa, DBdata)
                        Else
                            Comando = New Odbc.OdbcCommand(Stringa, DBdata, DBdataTran)
                        End If
                        Comando.Parameters.AddWithValue("NUMEROORDINE", Riferimento)
                        ' ExecuteScalar returns the COUNT as an Object that is compared
                        ' late-bound. For example, Riferimento "123" with no matching
                        ' dt_ordven_head row gives 0, so the method returns Nothing without
                        ' logging and builds no record.
                        If Not Comando.ExecuteScalar > 0 Then
                            Return Nothing
                        Else
                            ScannedDocument.DescrizioneTipoRiferimento = "Conferma ordine"
                        End If

                    ' Same check as N_OC, but it matches the order's CHIAVE column instead of its
                    ' number.
                    Case "K_OC"
                        Stringa = "SELECT COUNT(*) FROM dt_ordven_head WHERE CHIAVE=?"
                        If DBdataTran Is Nothing Then
                            Comando = New Odbc.OdbcCommand(Stringa, DBdata)
                        Else
                            Comando = New Odbc.OdbcCommand(Stringa, DBdata, DBdataTran)
                        End If
                        Comando.Parameters.AddWithValue("CHIAVE", Riferimento)
                        If Not Comando.ExecuteScalar > 0 Then
                            Return Nothing
                        Else
                            ScannedDocument.DescrizioneTipoRiferimento = "Conferma ordine"
                        End If

                    ' MOVO is accepted without any lookup and leaves DescrizioneTipoRiferimento
                    ' unset.
                    Case "MOVO" 'Causale Inventario non considerata

                    ' NDAS and NDOC are accepted without checking that the referenced document
                    ' exists.
                    Case "NDAS"
                        ScannedDocument.DescrizioneTipoRiferimento = "Documento"

                    Case "NDOC"
                        ScannedDocument.DescrizioneTipoRiferimento = "Documento"

                    Case Else
                        Throw New Exception("er_RecuperaInfoScannedDocument")
                End Select
            Else
                Throw New Exception("er_RecuperaInfoScannedDocument")
            End If

            'Se mi sono sfuggiti dei TipoDocumento, mi vengono classificati come "ALTRO"
            Stringa = "SELECT CODICE,DESCRIZIONE FROM an_tipidoc WHERE ALIAS=?"
            If DBdataTran Is Nothing Then
                Comando = New Odbc.OdbcCommand(Stringa, DBdata)
            Else
                Comando = New Odbc.OdbcCommand(Stringa, DBdata, DBdataTran)
            End If
            Comando.Parameters.AddWithValue("ALIAS", TipoDocumento)
            Dim Adattatore As New Odbc.OdbcDataAdapter(Comando)
            Dim Tabella As New DataTable
            Adattatore.Fill(Tabella)
            Dim Riga As DataRow
            ' If several an_tipidoc rows share the alias, each pass of the loop overwrites both
            ' fields, so the last row returned wins.
            For Each Riga In Tabella.Rows
                ScannedDocument.TipoDocumento = Riga.Item("CODICE")
                ScannedDocument.DescrizioneTipoDocumento = Riga.Item("DESCRIZIONE")
            Next
            If Tabella.Rows.Count <= 0 Then
                ScannedDocument.TipoDocumento = "ALTRO"
                ScannedDocument.DescrizioneTipoDocumento = "Altro"
            End If

            ' The remaining fields are copied from the parameters unchanged; DataDocumento and
            ' DataProtocollo stay as the integers passed in.
            ScannedDocument.NumeroDocumento = NumeroDocumento
            ScannedDocument.DataDocumento = DataDocumento
            ScannedDocument.DescDoc = DescrizioneDoc
            ScannedDocument.IntestatarioDocumento = Elemento
            ScannedDocument.Protocollo = Protocollo
            ScannedDocument.TipoRiferimento = TipoRiferimento
            ScannedDocument.Riferimento = Riferimento
            ScannedDocument.DataProtocollo = DataProtocollo
            ScannedDocument.Valuta = Valuta
            ScannedDocument.Importo = Importo

            ' The holder's name is looked up only when a holder code is given. ExecuteScalar
            ' yields Nothing when no an_enti row matches, and that Nothing becomes the
            ' description.
            If Not Elemento = "" Then
                Stringa = "SELECT RAGIONE FROM an_enti WHERE CODICE=?"
                If DBdataTran Is Nothing Then
                    Comando = New Odbc.OdbcCommand(Stringa, DBdata)
                Else
                    Comando = New Odbc.OdbcCommand(Stringa, DBdata, DBdataTran)
                End If
                Comando.Parameters.AddWithValue("CODICE", Elemento)
                ScannedDocument.DescrizioneIntestatarioDocumento = Comando.ExecuteScalar
            End If

            Return ScannedDocument

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Maps the row the enumerator currently points at onto an EtichettaToScan, one property per
    ''' dt_arch_labelts column. The caller must already have called MoveNext so that Current is
    ''' valid. A missing column, or a value that cannot be converted to its property's type, throws,
    ''' and the method then logs and returns Nothing.
    ''' </summary>
    Private Function RiempiStrutturaEtichettaToScan(ByVal RigheDati As IEnumerator(Of DataRow)) As EtichettaToScan
        Try
            Return (New EtichettaToScan With {.Chiave = RigheDati.Current.Item("CHIAVE"),
                                    .TipoRif = RigheDati.Current.Item("TIPORIF"),
                                    .IDRif = RigheDati.Current.Item("IDRIF"),
                                    .NumeroDoc = RigheDati.Current.Item("NUMERODOC"),
                                    .DataDoc = RigheDati.Current.Item("DATADOC"),
                                    .IntestatarioDoc = RigheDati.Current.Item("INTESTATARIODOC"),
                                    .DescIntestatarioDoc = RigheDati.Current.Item("DESCINTESTATARIODOC"),
                                    .ProtocolloDoc = RigheDati.Current.Item("PROTOCOLLODOC"),
                                    .TipoDoc = RigheDati.Current.Item("TIPODOC"),
                                    .DescTipoDoc = RigheDati.Current.Item("DESCTIPODOC"),
                                    .DescDoc = RigheDati.Current.Item("DESCDOC"),
                                    .DocLinked = RigheDati.Current.Item("DOCLINKED"),
                                    .Analizzata = RigheDati.Current.Item("ANALIZZATA"),
                                    .IntestatarioAlt = RigheDati.Current.Item("INTESTATARIOALT"),
                                    .FClieFat = RigheDati.Current.Item("FCLIEFAT"),
                                    .FAgente = RigheDati.Current.Item("FAGENTE"),
                                    .FCapozona = RigheDati.Current.Item("FCAPOZONA"),
                                    .FConsorzio = RigheDati.Current.Item("FCONSORZIO"),
                                    .FAssociazione = RigheDati.Current.Item("FASSOCIAZIONE"),
                                    .FProdotto = RigheDati.Current.Item("FPRODOTTO"),
                                    .FLotto = RigheDati.Current.Item("FLOTTO"),
                                    .FCommessa = RigheDati.Current.Item("FCOMMESSA"),
                                    .DataProtocollo = RigheDati.Current.Item("DATAPROTOCOLLO"),
                                    .Valuta = RigheDati.Current.Item("VALUTA"),
                                    .Importo = RigheDati.Current.Item("IMPORTO"),
                                    .pwUtente = RigheDati.Current.Item("PWUTENTE")})

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection and reads the label outside any transaction by passing Nothing as
    ''' the transaction.
    ''' </summary>
    Public Function recuperaEtichettaToScan(ByVal Chiave As Integer) As EtichettaToScan
        Dim DBdata As New Odbc.OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim Etichetta As EtichettaToScan
            Etichetta = Me.recuperaEtichettaToScan(DBdata, Nothing, Chiave)
            DBdata.Close()
            Return Etichetta
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Overload for callers that hold an open connection but no transaction; it forwards Nothing as
    ''' the transaction.
    ''' </summary>
    Public Function recuperaEtichettaToScan(ByRef DBdata As Odbc.OdbcConnection, ByVal Chiave As Integer) As EtichettaToScan
        Try
            Return Me.recuperaEtichettaToScan(DBdata, Nothing, Chiave)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Loads one label by key from dt_arch_labelts and enlists the query in DBdataTran only when
    ''' one is given.
    ''' </summary>
    Public Function recuperaEtichettaToScan(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Chiave As Integer) As EtichettaToScan
        Try
            Dim Etichetta As New EtichettaToScan
            Etichetta = Nothing
            Dim Stringa As String = "SELECT * FROM dt_arch_labelts WHERE CHIAVE=" & Chiave
            Dim Comando As Odbc.OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                Comando = New Odbc.OdbcCommand(Stringa, DBdata)
            Else
                Comando = New Odbc.OdbcCommand(Stringa, DBdata, DBdataTran)
            End If
            Dim Adattatore As New Odbc.OdbcDataAdapter(Comando)
            Dim Tabella As New DataTable
            Adattatore.Fill(Tabella)
            Dim RigheDati As IEnumerator(Of DataRow) = Tabella.Rows.GetEnumerator
            ' Each returned row is mapped and replaces the previous result, so with duplicate keys
            ' the last row wins. With no rows, the Nothing assigned before the query is returned.
            ' A mapping failure for the last row also yields Nothing.
            While RigheDati.MoveNext
                Etichetta = RiempiStrutturaEtichettaToScan(RigheDati)
            End While
            Return Etichetta
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#End Region

End Class
