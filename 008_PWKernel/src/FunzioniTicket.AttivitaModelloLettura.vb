' Reads ticket activity records from the dt_ticket_att_save table and packs a ticket's attachment
' files into a zip archive. Most readers come in overload sets: one opens and closes its own
' connection from Login.DBAziendaString, one takes an open connection, and they forward to a
' variant that also takes a transaction, passing Nothing for it. That variant builds the SQL text,
' reads the rows and maps each current row into an AttivitaTicketSave through
' RiempiStrutturaAttivitaTicketSave. Every public method logs an exception with Utility.LogRecord
' and returns Nothing, or an empty string for the zip, rather than letting it reach the caller.
Imports System.Data.SqlClient
Imports TelnoVan.BindingClass
Imports System.Web.UI.WebControls
Imports System.Web.UI
Imports System.Collections
Imports System.IO
Imports System.Xml.Serialization
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Security.Cryptography
Imports TelnoVan.TelnoVan
Imports PWProperty = TelnoVan.TelnoVan.PWProperty
Imports Ionic.Zip
Imports PWPasswordManager.PWClass
Imports System.Web
Imports ControlExp = Siberix.ReportWriter.ControlExp
Imports System.Collections.Generic
Imports System.Linq
Imports PWKernel.FunzioniTicket.StatoPrj
Imports System.ComponentModel

''' <summary>
''' This partial class contains methods for management tickets
''' </summary>
''' <remarks></remarks>
Partial Public Class FunzioniTicket
    'Variabili Globali per la gestione dell'utente

    Public Function GeneraZipAllegatiTicket(ByRef DBData As Odbc.OdbcConnection, ByVal ChiaveTicket As Integer) As String
        ' Builds a file named Attachments_ plus the ticket number in the generic temp folder,
        ' holding each attachment of the ticket that is linked to a document whose file exists on
        ' disk, and returns its trimmed path. Any missing piece (ticket, attachment list, document
        ' properties, file URL) or a failed AddFile raises a coded exception. It is logged and the
        ' method returns "", so callers must test for an empty result before using the path.
        Try
            Dim DatiTicket As Ticket = RecuperaTicket(DBData, ChiaveTicket)
            ' A ticket key of zero or less means the ticket was not found and aborts with a
            ' message carrying the requested key.
            If Not DatiTicket.Chiave > 0 Then Throw New Exception("er_RecuperaTicket_" & ChiaveTicket)
            Dim Documento As FunzioniDocumentale.DocumentProperty
            Documento = Nothing
            Dim Documentale As New FunzioniDocumentale(Login)
            Dim PercorsoZip As String = ""
            Using zip As New ZipFile()
                Dim NomeFile As String = "Attachments_"
                NomeFile &= Utility.ValidateString(DatiTicket.Numero, MatchType.FileName)
                PercorsoZip = Utility.CreatePath(TypePath.Temp, "GENERIC", "", "", 0, "") & "\" & NomeFile & ".zip"
                ' An archive left under the same name is deleted first, so the path ends up
                ' holding only what this call saves.
                If File.Exists(Trim(PercorsoZip)) Then File.Delete(Trim(PercorsoZip))
                zip.CompressionLevel = Ionic.Zlib.CompressionLevel.BestCompression
                ' Nothing means the attachment list could not be read and aborts. An empty list is
                ' valid and still produces a saved zip with no entries.
                Dim ListaAllegati As ArrayList = RecuperaAllegatiTicket(DBData, DatiTicket.Chiave, Nothing, FunzioniDocumentale.Pubblicazione.NonSpecificata)
                If ListaAllegati Is Nothing Then Throw New Exception("er_RecuperaAllegatiTicket_" & DatiTicket.Chiave)
                If ListaAllegati.Count > 0 Then
                    Dim PercorsoFile As String = ""
                    For Each Allegato As AllegatoTicket In ListaAllegati
                        PercorsoFile = ""
                        ' Attachments with a document code of zero or less keep an empty path and
                        ' are skipped by the check below without error.
                        If Allegato.CodiceDocumento > 0 Then
                            Documento = Documentale.ProprietaDocumento(DBData, Allegato.CodiceDocumento)
                            If Not Documento.Codice > 0 Then Throw New Exception("er_ProprietaDocumento_" & Allegato.CodiceDocumento)
                            PercorsoFile = GeneraUrlFile(DBData, Documento)
                            If Trim(PercorsoFile) = "" Then Throw New Exception("er_GeneraUrlFile_" & Documento.Codice)
                        End If
                        ' A resolved path whose file is not on disk is also skipped silently, so
                        ' the archive can hold fewer entries than the attachment list.
                        If Trim(PercorsoFile) <> "" AndAlso File.Exists(Trim(PercorsoFile)) Then
                            Dim Aggiunto As Boolean = False
                            ' Passing an empty directory puts every file at the archive root. An
                            ' AddFile failure is caught here only so it can be rethrown below with
                            ' the file path and ticket key.
                            Try
                                zip.AddFile(Trim(PercorsoFile), "")
                                Aggiunto = True
                            Catch ex As Exception
                                Aggiunto = False
                            End Try
                            If Not Aggiunto Then Throw New Exception("er_zip.AddFile " & Trim(PercorsoFile) & " KTICKET: " & DatiTicket.Chiave)
                        End If
                    Next
                End If
                ' The archive is written only after all entries are added, using the
                ' BestCompression level set above.
                zip.Save(Trim(PercorsoZip))
                zip.Dispose()
            End Using
            Return Trim(PercorsoZip)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Copies the row the enumerator currently points at into a new AttivitaTicketSave, so the
    ''' caller must already have called MoveNext. DATA is left at its default when it is DBNull. The
    ''' four reference columns are set only when their text is not blank and parses to a positive
    ''' integer: "12" sets 12, while null, "", "0" or "-3" leave the field unset. Any failure, such
    ''' as a non-numeric reference value, is logged and Nothing is returned.
    ''' </summary>
    Private Function RiempiStrutturaAttivitaTicketSave(ByVal RigheDati As IEnumerator) As AttivitaTicketSave
        Try
            Dim Attivita As New AttivitaTicketSave
            Attivita.Chiave = RigheDati.Current("CHIAVE")
            Attivita.ChiaveTicket = RigheDati.Current("CHIAVETICKET")
            Attivita.Utente = RigheDati.Current("UTENTE")
            If Not RigheDati.Current("DATA") Is DBNull.Value Then Attivita.Data = RigheDati.Current("DATA")
            Attivita.Nota = RigheDati.Current("NOTA")
            Attivita.Tipo = RigheDati.Current("TIPO")
            Attivita.UtenteAssegnatoOrigine = RigheDati.Current("UTENTEASSEGNATOORIGINE")
            Attivita.UtenteAssegnato = RigheDati.Current("UTENTEASSEGNATO")
            Attivita.GruppoAssegnato = RigheDati.Current("GRUPPOASSEGNATO")
            Attivita.StatoTicketOrigine = StatiTicket(RigheDati.Current("STATOTICKETORIGINE"))
            Attivita.StatoTicket = StatiTicket(RigheDati.Current("STATOTICKET"))
            Attivita.Avanzamento = RigheDati.Current("AVANZAMENTO")
            Attivita.ChiaveAllegato = RigheDati.Current("CHIAVEALLEGATO")
            Attivita.Esito = RigheDati.Current("ESITO")
            ' VB's & turns DBNull into an empty string, so the blank test runs before
            ' Integer.Parse sees a null value.
            If (RigheDati.Current("TIPORIFERIMENTO") & "").trim <> "" AndAlso Integer.Parse(RigheDati.Current("TIPORIFERIMENTO")) > 0 Then Attivita.TipoRiferimento = Integer.Parse(RigheDati.Current("TIPORIFERIMENTO"))
            If (RigheDati.Current("CHIAVETESTATARIFERIMENTO") & "").trim <> "" AndAlso Integer.Parse(RigheDati.Current("CHIAVETESTATARIFERIMENTO")) > 0 Then Attivita.ChiaveTestataRiferimento = Integer.Parse(RigheDati.Current("CHIAVETESTATARIFERIMENTO"))
            If (RigheDati.Current("CHIAVERIGARIFERIMENTO") & "").trim <> "" AndAlso Integer.Parse(RigheDati.Current("CHIAVERIGARIFERIMENTO")) > 0 Then Attivita.ChiaveRigaRiferimento = Integer.Parse(RigheDati.Current("CHIAVERIGARIFERIMENTO"))
            If (RigheDati.Current("CHIAVEATTIVITAPADRE") & "").trim <> "" AndAlso Integer.Parse(RigheDati.Current("CHIAVEATTIVITAPADRE")) > 0 Then Attivita.ChiaveAttivitaPadre = Integer.Parse(RigheDati.Current("CHIAVEATTIVITAPADRE"))
            Attivita.DittaOrigine = RigheDati.Current("DITTAORIGINE")
            Return Attivita
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Owns its connection: it opens one from Login.DBAziendaString, runs the transaction variant
    ''' with no transaction and closes it again before returning the list.
    ''' </summary>
    Public Function RecuperaListaAttivitaModelloTicket(ByVal ChiaveTicket As Integer, ByVal SoloAttivitaPadre As Boolean, ByVal RecuperaObsolete As Boolean, Optional ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html, Optional ByVal VersoOrdimentoDataIns As String = "") As ArrayList
        Dim DBdata As New Odbc.OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim Lista As ArrayList
            Lista = RecuperaListaAttivitaModelloTicket(DBdata, Nothing, ChiaveTicket, SoloAttivitaPadre, RecuperaObsolete, ModalitaRestituzione, VersoOrdimentoDataIns)
            DBdata.Close()
            Return Lista
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            ' Closes the connection on any exit where it is still open, including when Open itself
            ' threw.
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Uses the caller's open connection without a transaction and leaves opening and closing to
    ''' the caller.
    ''' </summary>
    Public Function RecuperaListaAttivitaModelloTicket(ByRef DBdata As Odbc.OdbcConnection, ByVal ChiaveTicket As Integer, ByVal SoloAttivitaPadre As Boolean, ByVal RecuperaObsolete As Boolean, Optional ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html, Optional ByVal VersoOrdimentoDataIns As String = "") As ArrayList
        Try
            Return RecuperaListaAttivitaModelloTicket(DBdata, Nothing, ChiaveTicket, SoloAttivitaPadre, RecuperaObsolete, ModalitaRestituzione, VersoOrdimentoDataIns)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Lists the activities stored for one ticket. SoloAttivitaPadre keeps only top-level rows
    ''' (CHIAVEATTIVITAPADRE = 0). Unless RecuperaObsolete is set, only rows with an empty or null
    ''' STATO are returned. The list can contain Nothing entries for rows that failed to map.
    ''' </summary>
    Public Function RecuperaListaAttivitaModelloTicket(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveTicket As Integer, ByVal SoloAttivitaPadre As Boolean, ByVal RecuperaObsolete As Boolean, Optional ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html, Optional ByVal VersoOrdimentoDataIns As String = "") As ArrayList
        Try
            Dim Sql As String = "SELECT * FROM dt_ticket_att_save WHERE CHIAVETICKET=" & ChiaveTicket
            If SoloAttivitaPadre Then Sql &= " AND CHIAVEATTIVITAPADRE = 0 "
            If Not RecuperaObsolete Then Sql &= " AND (STATO='' OR STATO IS NULL)"
            ' When UsaDittaNuovo is on, rows with no company or the current Login.Azienda are
            ' kept, with single quotes doubled so the company name stays inside the literal.
            If UsaDittaNuovo Then Sql = Sql & " AND (DITTA IS NULL OR DITTA='' OR DITTA='" & Replace(Login.Azienda, "'", "''") & "')"
            ' Only the exact values "ASC" or "DESC" sort by DATA. Anything else, including Nothing
            ' or "", falls back to insertion order by CHIAVE, so "DESC" yields ORDER BY DATA DESC.
            If VersoOrdimentoDataIns Is Nothing OrElse Trim(VersoOrdimentoDataIns) = "" OrElse (VersoOrdimentoDataIns <> "DESC" AndAlso VersoOrdimentoDataIns <> "ASC") Then
                Sql &= " ORDER BY CHIAVE ASC"
            Else
                Sql = Sql & " ORDER BY DATA " & VersoOrdimentoDataIns
            End If
            Dim Cmd As Odbc.OdbcCommand = Nothing
            ' When a transaction is given, the command must be enlisted in it, because ADO.NET
            ' rejects a command run on a connection that has a pending transaction without one.
            If DBdataTran Is Nothing Then
                Cmd = New Odbc.OdbcCommand(Sql, DBdata)
            Else
                Cmd = New Odbc.OdbcCommand(Sql, DBdata, DBdataTran)
            End If
            Dim Adapter As New Odbc.OdbcDataAdapter(Cmd)
            Dim Tabella As New DataTable
            Adapter.Fill(Tabella)
            ' The rows are walked with a plain enumerator because the mapping method reads Current
            ' from it directly.
            Dim Righe As IEnumerator = Tabella.Rows.GetEnumerator()
            Dim Lista As New ArrayList
            While Righe.MoveNext()
                ' A row that fails to map adds Nothing, so the list length always equals the row
                ' count.
                Lista.Add(RiempiStrutturaAttivitaTicketSave(Righe))
            End While
            Return Lista
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Owns its connection in the same way as the ticket list wrapper above, then forwards with no
    ''' transaction.
    ''' </summary>
    Public Function RecuperaListaVariazioniAttivitaModelloTicket(ByVal ChiaveAttivita As Integer, ByVal RecuperaObsolete As Boolean, Optional ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html, Optional ByVal VersoOrdimentoDataIns As String = "") As ArrayList
        Dim DBdata As New Odbc.OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim Lista As ArrayList
            Lista = RecuperaListaVariazioniAttivitaModelloTicket(DBdata, Nothing, ChiaveAttivita, RecuperaObsolete, ModalitaRestituzione, VersoOrdimentoDataIns)
            DBdata.Close()
            Return Lista
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Forwards the caller's open connection with no transaction.
    ''' </summary>
    Public Function RecuperaListaVariazioniAttivitaModelloTicket(ByRef DBdata As Odbc.OdbcConnection, ByVal ChiaveAttivita As Integer, ByVal RecuperaObsolete As Boolean, Optional ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html, Optional ByVal VersoOrdimentoDataIns As String = "") As ArrayList
        Try
            Return RecuperaListaVariazioniAttivitaModelloTicket(DBdata, Nothing, ChiaveAttivita, RecuperaObsolete, ModalitaRestituzione, VersoOrdimentoDataIns)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Lists the child rows (variations) of one activity: rows whose CHIAVEATTIVITAPADRE equals the
    ''' key. The activity itself is excluded by CHIAVE &lt;&gt;. The filters match the ticket list,
    ''' but the default order here is DATA ASC, not CHIAVE.
    ''' </summary>
    Public Function RecuperaListaVariazioniAttivitaModelloTicket(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveAttivita As Integer, ByVal RecuperaObsolete As Boolean, Optional ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html, Optional ByVal VersoOrdimentoDataIns As String = "") As ArrayList
        Try
            Dim Sql As String = "SELECT * FROM dt_ticket_att_save  WHERE CHIAVE <> " & ChiaveAttivita & " AND CHIAVEATTIVITAPADRE = " & ChiaveAttivita
            If Not RecuperaObsolete Then Sql &= " AND (STATO='' OR STATO IS NULL)"
            If UsaDittaNuovo Then Sql = Sql & " AND (DITTA IS NULL OR DITTA='' OR DITTA='" & Replace(Login.Azienda, "'", "''") & "')"
            If VersoOrdimentoDataIns Is Nothing OrElse Trim(VersoOrdimentoDataIns) = "" OrElse (VersoOrdimentoDataIns <> "DESC" AndAlso VersoOrdimentoDataIns <> "ASC") Then
                Sql &= " ORDER BY DATA ASC"
            Else
                Sql = Sql & " ORDER BY DATA " & VersoOrdimentoDataIns
            End If
            ' Rows come from Utility.GetIEnumerator with the same connection and transaction pair,
            ' and each current row is mapped like the ticket list.
            Dim Righe As IEnumerator = Utility.GetIEnumerator(DBdata, DBdataTran, Sql, Nothing)
            Dim Lista As New ArrayList
            While Righe.MoveNext()
                Lista.Add(RiempiStrutturaAttivitaTicketSave(Righe))
            End While
            Return Lista
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection to look up the creation activity for a reference, then closes it on
    ''' every path.
    ''' </summary>
    Public Function RecuperaAttivitaCreazioneRiferimentoModelloTicket(ByVal ChiaveRiferimento As Integer, ByVal TipoRiferimento As TipoRiferimentoAttivita, ByVal TipoAttivita As TipoAttivita, Optional ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html) As AttivitaTicketSave
        Dim DBdata As New Odbc.OdbcConnection(Login.DBAziendaString)
        Try
            DBdata.Open()
            Dim Attivita As AttivitaTicketSave
            Attivita = RecuperaAttivitaCreazioneRiferimentoModelloTicket(DBdata, Nothing, ChiaveRiferimento, TipoRiferimento, TipoAttivita, ModalitaRestituzione)
            DBdata.Close()
            Return Attivita
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Forwards the caller's open connection with no transaction.
    ''' </summary>
    Public Function RecuperaAttivitaCreazioneRiferimentoModelloTicket(ByRef DBdata As Odbc.OdbcConnection, ByVal ChiaveRiferimento As Integer, ByVal TipoRiferimento As TipoRiferimentoAttivita, ByVal TipoAttivita As TipoAttivita, Optional ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html) As AttivitaTicketSave
        Try
            Return RecuperaAttivitaCreazioneRiferimentoModelloTicket(DBdata, Nothing, ChiaveRiferimento, TipoRiferimento, TipoAttivita, ModalitaRestituzione)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Matches the reference header key with the reference and activity types as their integer enum
    ''' values, non-obsolete rows only, plus the company filter when UsaDittaNuovo is on.
    ''' </summary>
    Public Function RecuperaAttivitaCreazioneRiferimentoModelloTicket(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveRiferimento As Integer, ByVal TipoRiferimento As TipoRiferimentoAttivita, ByVal TipoAttivita As TipoAttivita, Optional ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html) As AttivitaTicketSave
        Try
            Dim Sql As String = "SELECT * FROM dt_ticket_att_save WHERE CHIAVETESTATARIFERIMENTO=" & ChiaveRiferimento
            Sql = Sql & " AND TIPORIFERIMENTO = " & CInt(TipoRiferimento)
            Sql = Sql & " AND TIPO = " & CInt(TipoAttivita)
            Sql &= " AND (STATO='' OR STATO IS NULL)"
            If UsaDittaNuovo Then Sql = Sql & " AND (DITTA IS NULL OR DITTA='' OR DITTA='" & Replace(Login.Azienda, "'", "''") & "')"
            Dim Righe As IEnumerator = Utility.GetIEnumerator(DBdata, DBdataTran, Sql, Nothing)
            ' With no matching row the result is a new, unfilled AttivitaTicketSave rather than
            ' Nothing, so callers must inspect its fields.
            Dim Attivita As New AttivitaTicketSave
            ' The query has no ORDER BY, so with several matches the database's row order decides
            ' which one is kept. Each pass overwrites the previous result, and a last row that
            ' fails to map returns Nothing.
            While Righe.MoveNext()
                Attivita = RiempiStrutturaAttivitaTicketSave(Righe)
            End While
            Return Attivita
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The error flag on Obsolete makes any call to this overload from other code fail to compile.
    ''' </summary>
    <Obsolete("Le attività sui modelli sono inutili", True)>
    Public Function RecuperaAttivitaModelloTicket(ByVal ChiaveAttivita As Integer, Optional ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html) As AttivitaTicketSave
        ' Opens its own connection, forwards with no transaction and closes the connection on
        ' every path.
        Dim DBdata As New Odbc.OdbcConnection(Login.DBAziendaString)
        Try
            DBdata.Open()
            Dim Attivita As AttivitaTicketSave
            Attivita = RecuperaAttivitaModelloTicket(DBdata, Nothing, ChiaveAttivita, ModalitaRestituzione)
            DBdata.Close()
            Return Attivita
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Like the overload above, a call from other code is a compile error. This one forwards the
    ''' caller's connection with no transaction.
    ''' </summary>
    <Obsolete("Le attività sui modelli sono inutili", True)>
    Public Function RecuperaAttivitaModelloTicket(ByRef DBdata As Odbc.OdbcConnection, ByVal ChiaveAttivita As Integer, Optional ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html) As AttivitaTicketSave
        Try
            Return RecuperaAttivitaModelloTicket(DBdata, Nothing, ChiaveAttivita, ModalitaRestituzione)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
End Class
