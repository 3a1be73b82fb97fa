' Converts between the TipoDestinazionePrelievo enumeration and the one- or two-letter codes kept
' in the TIPODESTINAZIONE column, and reads rows of dt_lotti_prel into Prelievo objects. Read
' methods come in overload chains. The shortest opens its own ODBC connection from
' Login.DBAziendaString, the middle one uses a caller's open connection, and both delegate with no
' transaction to the full overload. The full overload builds the query, fills a DataTable and
' hands each row to RiempiStrutturaPrelievo. The same sixteen code/enum pairs are repeated in the
' two converters, the row mapper and the query filter, so a new destination type must be added to
' all four. Errors are logged through Utility.LogRecord with Login.Utente, and the method returns
' a fallback value instead of rethrowing.
Imports PWKernel
Imports System.IO
Imports System.Data.Odbc
Imports System.Data.OleDb
Imports TelnoVan.TelnoVan
Imports ConvalidateSerialKey.ConvalidateSerialKey
Imports FileManager.FileManager
Imports System.Web


Namespace Global.PWKernel
Partial Public Class FunzioniControlloQualita

  ''' <summary>
  ''' Maps each destination type to the code stored in TIPODESTINAZIONE. A value outside the sixteen
  ''' cases leaves Codice empty, so callers get "" both for unmapped values and after a logged
  ''' exception.
  ''' </summary>
  Public Function ConvertiTipoDestinazioneEnum_Codice(ByVal TipoDesc As TipoDestinazionePrelievo) As String
    Try
      Dim Codice As String = ""
      Select Case TipoDesc
        Case TipoDestinazionePrelievo.RigaDDTVenditaInTransito
          Codice = "DT"
        Case TipoDestinazionePrelievo.RigaDDTVendita
          Codice = "D"
        Case TipoDestinazionePrelievo.RigaFatturaVendita
          Codice = "F"
        Case TipoDestinazionePrelievo.RigaDDTTrasportoInTransito
          Codice = "TT"
        Case TipoDestinazionePrelievo.RigaDDTTrasporto
          Codice = "T"
        Case TipoDestinazionePrelievo.RigaAllestimento
          Codice = "A"
        Case TipoDestinazionePrelievo.RigaDaMovimento
          Codice = "M"
        Case TipoDestinazionePrelievo.DistintaOrdineProdTrasferimento
          Codice = "IT"
        Case TipoDestinazionePrelievo.DistintaOrdineProdPrelievo
          Codice = "IP"
        Case TipoDestinazionePrelievo.DistintaOrdineProdImpegno
          Codice = "II"
        Case TipoDestinazionePrelievo.DistintaOrdineProdCarico
          Codice = "IC"
        Case TipoDestinazionePrelievo.OrdineProduzioneMovimentazione
          Codice = "PM"
        Case TipoDestinazionePrelievo.ScaricoComponentiImpiegatiDaTerzista
          Codice = "SC"
        Case TipoDestinazionePrelievo.ScaricoComponentiImpiegatiDaTerzistaInTransito
          Codice = "ST"
        Case TipoDestinazionePrelievo.PrelievoDaTerzista
          Codice = "P"
        Case TipoDestinazionePrelievo.PrelievoDaTerzistaInTransito
          Codice = "PT"
      End Select
      Return Codice
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return ""
    End Try
  End Function

  ''' <summary>
  ''' Reverses ConvertiTipoDestinazioneEnum_Codice and accepts any letter case, surrounding blanks
  ''' and Nothing: " pt " becomes "PT" and yields PrelievoDaTerzistaInTransito. An empty or unknown
  ''' code keeps the initial RigaDDTVenditaInTransito, so the result alone cannot tell "DT" apart
  ''' from an unrecognised code.
  ''' </summary>
  Public Function ConvertiTipoDestinazioneCodice_Enum(ByVal Codice As String) As TipoDestinazionePrelievo
    Try
      Dim TipoDesc As TipoDestinazionePrelievo = TipoDestinazionePrelievo.RigaDDTVenditaInTransito
      Codice = (If(Codice, "")).Trim.ToUpper
      ' Select Case True evaluates each Equals in order and takes the first that is True. Matches
      ' are exact whole-string comparisons, so "D" never catches "DT".
      Select Case True
        Case Codice.Equals("DT")
          TipoDesc = TipoDestinazionePrelievo.RigaDDTVenditaInTransito
        Case Codice.Equals("D")
          TipoDesc = TipoDestinazionePrelievo.RigaDDTVendita
        Case Codice.Equals("F")
          TipoDesc = TipoDestinazionePrelievo.RigaFatturaVendita
        Case Codice.Equals("TT")
          TipoDesc = TipoDestinazionePrelievo.RigaDDTTrasportoInTransito
        Case Codice.Equals("T")
          TipoDesc = TipoDestinazionePrelievo.RigaDDTTrasporto
        Case Codice.Equals("A")
          TipoDesc = TipoDestinazionePrelievo.RigaAllestimento
        Case Codice.Equals("M")
          TipoDesc = TipoDestinazionePrelievo.RigaDaMovimento
        Case Codice.Equals("IT")
          TipoDesc = TipoDestinazionePrelievo.DistintaOrdineProdTrasferimento
        Case Codice.Equals("IP")
          TipoDesc = TipoDestinazionePrelievo.DistintaOrdineProdPrelievo
        Case Codice.Equals("II")
          TipoDesc = TipoDestinazionePrelievo.DistintaOrdineProdImpegno
        Case Codice.Equals("IC")
          TipoDesc = TipoDestinazionePrelievo.DistintaOrdineProdCarico
        Case Codice.Equals("PM")
          TipoDesc = TipoDestinazionePrelievo.OrdineProduzioneMovimentazione
        Case Codice.Equals("SC")
          TipoDesc = TipoDestinazionePrelievo.ScaricoComponentiImpiegatiDaTerzista
        Case Codice.Equals("ST")
          TipoDesc = TipoDestinazionePrelievo.ScaricoComponentiImpiegatiDaTerzistaInTransito
        Case Codice.Equals("P")
          TipoDesc = TipoDestinazionePrelievo.PrelievoDaTerzista
        Case Codice.Equals("PT")
          TipoDesc = TipoDestinazionePrelievo.PrelievoDaTerzistaInTransito
      End Select
      Return TipoDesc
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return ""
    End Try
  End Function

  ''' <summary>
  ''' Builds a Prelievo from the row the enumerator currently points to, so the caller must already
  ''' have called MoveNext and got True. Columns are read by name through late binding on the
  ''' DataRow. Any failure, such as a missing column or a value that cannot be assigned, is logged
  ''' and returns Nothing instead of a partial object.
  ''' </summary>
  Private Function RiempiStrutturaPrelievo(RigheDati As System.Collections.IEnumerator) As Prelievo
    Try
      Dim Prelievo As New Prelievo
      Prelievo.Chiave = RigheDati.Current("CHIAVE")
      ' This match is case-sensitive and untrimmed, unlike ConvertiTipoDestinazioneCodice_Enum. A
      ' stored code such as "dt" or "D " matches no case and leaves TipoDestinazionePrelievo
      ' unassigned.
      Select Case RigheDati.Current("TIPODESTINAZIONE")
        Case "DT"
          Prelievo.TipoDestinazionePrelievo = TipoDestinazionePrelievo.RigaDDTVenditaInTransito
        Case "D"
          Prelievo.TipoDestinazionePrelievo = TipoDestinazionePrelievo.RigaDDTVendita
        Case "F"
          Prelievo.TipoDestinazionePrelievo = TipoDestinazionePrelievo.RigaFatturaVendita
        Case "TT"
          Prelievo.TipoDestinazionePrelievo = TipoDestinazionePrelievo.RigaDDTTrasportoInTransito
        Case "T"
          Prelievo.TipoDestinazionePrelievo = TipoDestinazionePrelievo.RigaDDTTrasporto
        Case "A"
          Prelievo.TipoDestinazionePrelievo = TipoDestinazionePrelievo.RigaAllestimento
        Case "M"
          Prelievo.TipoDestinazionePrelievo = TipoDestinazionePrelievo.RigaDaMovimento
        Case "IT"
          Prelievo.TipoDestinazionePrelievo = TipoDestinazionePrelievo.DistintaOrdineProdTrasferimento
        Case "IP"
          Prelievo.TipoDestinazionePrelievo = TipoDestinazionePrelievo.DistintaOrdineProdPrelievo
        Case "II"
          Prelievo.TipoDestinazionePrelievo = TipoDestinazionePrelievo.DistintaOrdineProdImpegno
        Case "IC"
          Prelievo.TipoDestinazionePrelievo = TipoDestinazionePrelievo.DistintaOrdineProdCarico
        Case "PM"
          Prelievo.TipoDestinazionePrelievo = TipoDestinazionePrelievo.OrdineProduzioneMovimentazione
        Case "SC"
          Prelievo.TipoDestinazionePrelievo = TipoDestinazionePrelievo.ScaricoComponentiImpiegatiDaTerzista
        Case "ST"
          Prelievo.TipoDestinazionePrelievo = TipoDestinazionePrelievo.ScaricoComponentiImpiegatiDaTerzistaInTransito
        Case "P"
          Prelievo.TipoDestinazionePrelievo = TipoDestinazionePrelievo.PrelievoDaTerzista
        Case "PT"
          Prelievo.TipoDestinazionePrelievo = TipoDestinazionePrelievo.PrelievoDaTerzistaInTransito
      End Select
      Prelievo.ChiaveDestinazione = RigheDati.Current("CHIAVEDESTINAZIONE")
      Prelievo.ChiaveLottoPrelievo = RigheDati.Current("CHIAVELOTTOPRELIEVO")
      Prelievo.ChiaveTestataLotto = RigheDati.Current("CHIAVETESTATALOTTO")
      Prelievo.CodiceProdotto = RigheDati.Current("CODICEPRODOTTO")
      Prelievo.Quantita = RigheDati.Current("QUANTITA")
      Prelievo.DataPrelievo = RigheDati.Current("DATAPRELIEVO")
      Prelievo.Magazzino = RigheDati.Current("MAGAZZINO")
      Prelievo.ChiavePrelievoOrigine = RigheDati.Current("CHIAVEPRELIEVOORIGINE")
      Prelievo.ChiaveRiferimentoDestinazione = RigheDati.Current("CHIAVERIFERIMENTODESTINAZIONE")
      Return Prelievo
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    End Try
  End Function

  ''' <summary>
  ''' Opens a private connection for a single lookup and resolves to the three-argument overload
  ''' with no transaction. The Finally block closes the connection when Open or the lookup threw
  ''' before the explicit Close.
  ''' </summary>
  Public Function RecuperaPrelievo(ByVal ChiavePrelievo As String) As Prelievo
    Dim ObjODBC As New OdbcConnection
    Try
      ObjODBC.ConnectionString = Login.DBAziendaString
      ObjODBC.Open()

      Dim Risultato As Prelievo = RecuperaPrelievo(ObjODBC, Nothing, ChiavePrelievo)
      ObjODBC.Close()
      Return Risultato
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    Finally
      If Not ObjODBC.State = ConnectionState.Closed Then
        ObjODBC.Close()
      End If
    End Try
  End Function
  ''' <summary>
  ''' For callers that already hold an open connection. It neither opens nor closes DBdata.
  ''' </summary>
  Public Function RecuperaPrelievo(ByRef DBdata As OdbcConnection, ByVal ChiavePrelievo As String) As Prelievo
    Try
      Dim Risultato As Prelievo = RecuperaPrelievo(DBdata, Nothing, ChiavePrelievo)
      Return Risultato
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    End Try
  End Function
  ''' <summary>
  ''' Returns the row of dt_lotti_prel whose CHIAVE equals the key. When the query returns no rows,
  ''' the result is a new empty Prelievo rather than Nothing, so callers must inspect its fields to
  ''' detect a missing record.
  ''' </summary>
  Public Function RecuperaPrelievo(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiavePrelievo As Integer) As Prelievo
    Try
      Dim StrSql As String = "SELECT * FROM dt_lotti_prel WHERE CHIAVE='" & Utility.ValidateString(ChiavePrelievo, TelnoVan.TelnoVan.MatchType.Numerico_Punto) & "'"
      Dim Comando As OdbcCommand = Nothing
      ' When the caller has a pending transaction, the command must be bound to it, because
      ' ADO.NET rejects commands that are not enlisted on a connection with an uncommitted local
      ' transaction.
      If DBdataTran Is Nothing Then
        Comando = New OdbcCommand(StrSql, DBdata)
      Else
        Comando = New OdbcCommand(StrSql, DBdata, DBdataTran)
      End If
      Dim Dati As New OdbcDataAdapter(Comando)
      Dim Tabella As New DataTable
      Dati.Fill(Tabella)
      Dim RigheDati As System.Collections.IEnumerator
      RigheDati = Tabella.Rows.GetEnumerator
      Dim Prelievo As New Prelievo
      ' Each row overwrites Prelievo, so if several rows share the key the last one read wins. A
      ' row that fails to map makes the result Nothing.
      While RigheDati.MoveNext
        Prelievo = RiempiStrutturaPrelievo(RigheDati)
      End While

      Return Prelievo
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    End Try
  End Function

  ''' <summary>
  ''' Connection-owning entry point that passes all four filters through unchanged. The Finally
  ''' block closes the connection if an error left it open.
  ''' </summary>
  Public Function RecuperaPrelievi(ByVal TipoDestinazione As TipoDestinazionePrelievo, ByVal ChiaveDestinazione As Integer, ByVal Magazzino As String, ByVal ChiaveRiferimentoDestinazione As Integer) As ArrayList
    Dim ObjODBC As New OdbcConnection
    Try
      'Apertura Connessione con DB
      ObjODBC.ConnectionString = Login.DBAziendaString
      ObjODBC.Open()

      Dim Prelievi As ArrayList = RecuperaPrelievi(ObjODBC, Nothing, TipoDestinazione, ChiaveDestinazione, Magazzino, ChiaveRiferimentoDestinazione)
      'Chiusura connessione al DB
      ObjODBC.Close()

      Return Prelievi
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    Finally
      If Not ObjODBC.State = ConnectionState.Closed Then
        ObjODBC.Close()
      End If
    End Try
  End Function

  ''' <summary>
  ''' Keeps the caller's connection open and supplies no transaction. ChiaveRiferimentoDestinazione
  ''' defaults to 0, which adds no reference filter.
  ''' </summary>
  Public Function RecuperaPrelievi(ByRef DBdata As OdbcConnection, ByVal TipoDestinazione As TipoDestinazionePrelievo, ByVal ChiaveDestinazione As Integer, ByVal Magazzino As String, Optional ByVal ChiaveRiferimentoDestinazione As Integer = 0) As ArrayList
    Try
      Dim Prelievi As ArrayList = RecuperaPrelievi(DBdata, Nothing, TipoDestinazione, ChiaveDestinazione, Magazzino, ChiaveRiferimentoDestinazione)
      Return Prelievi
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    End Try
  End Function

  ''' <summary>
  ''' Lists active pickings ordered by date and then key, one Prelievo per row. Only rows whose
  ''' DITTA is empty or equals Login.Azienda and whose STATO is empty are returned. Example:
  ''' RigaDDTVendita with ChiaveDestinazione 120 and reference 0 appends " AND
  ''' CHIAVEDESTINAZIONE=120 AND TIPODESTINAZIONE='D' " before the ORDER BY.
  ''' </summary>
  Public Function RecuperaPrelievi(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal TipoDestinazione As TipoDestinazionePrelievo, ByVal ChiaveDestinazione As Integer, ByVal Magazzino As String, Optional ByVal ChiaveRiferimentoDestinazione As Integer = 0) As ArrayList
    Try
      Dim StrSql As String = "SELECT * FROM dt_lotti_prel WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='')"
      StrSql += " AND MAGAZZINO=?"
      ' A value of -1 or lower disables the destination filter, so 0 is still a real filter value
      ' here. For ChiaveRiferimentoDestinazione, by contrast, 0 means no filter.
      If ChiaveDestinazione > -1 Then
        StrSql &= " AND CHIAVEDESTINAZIONE=" & ChiaveDestinazione
      End If
      ' A TipoDestinazione outside the listed cases appends no TIPODESTINAZIONE condition, so
      ' pickings of every type are returned.
      Select Case TipoDestinazione
        Case TipoDestinazionePrelievo.RigaDDTVenditaInTransito
          StrSql &= " AND TIPODESTINAZIONE='DT' "
        Case TipoDestinazionePrelievo.RigaDDTVendita
          StrSql &= " AND TIPODESTINAZIONE='D' "
        Case TipoDestinazionePrelievo.RigaFatturaVendita
          StrSql &= " AND TIPODESTINAZIONE='F' "
        Case TipoDestinazionePrelievo.RigaDDTTrasportoInTransito
          StrSql &= " AND TIPODESTINAZIONE='TT' "
        Case TipoDestinazionePrelievo.RigaDDTTrasporto
          StrSql &= " AND TIPODESTINAZIONE='T' "
        Case TipoDestinazionePrelievo.RigaAllestimento
          StrSql &= " AND TIPODESTINAZIONE='A' "
        Case TipoDestinazionePrelievo.RigaDaMovimento
          StrSql &= " AND TIPODESTINAZIONE='M' "
        Case TipoDestinazionePrelievo.DistintaOrdineProdTrasferimento
          StrSql &= " AND TIPODESTINAZIONE='IT' "
        Case TipoDestinazionePrelievo.DistintaOrdineProdPrelievo
          StrSql &= " AND TIPODESTINAZIONE='IP' "
        Case TipoDestinazionePrelievo.DistintaOrdineProdImpegno
          StrSql &= " AND TIPODESTINAZIONE='II' "
        Case TipoDestinazionePrelievo.DistintaOrdineProdCarico
          StrSql &= " AND TIPODESTINAZIONE='IC' "
        Case TipoDestinazionePrelievo.OrdineProduzioneMovimentazione
          StrSql &= " AND TIPODESTINAZIONE='PM' "
        Case TipoDestinazionePrelievo.ScaricoComponentiImpiegatiDaTerzista
          StrSql &= " AND TIPODESTINAZIONE='SC' "
        Case TipoDestinazionePrelievo.ScaricoComponentiImpiegatiDaTerzistaInTransito
          StrSql &= " AND TIPODESTINAZIONE='ST' "
        Case TipoDestinazionePrelievo.PrelievoDaTerzista
          StrSql &= " AND TIPODESTINAZIONE='P' "
        Case TipoDestinazionePrelievo.PrelievoDaTerzistaInTransito
          StrSql &= " AND TIPODESTINAZIONE='PT' "
      End Select
      If ChiaveRiferimentoDestinazione > 0 Then
        StrSql &= " AND CHIAVERIFERIMENTODESTINAZIONE=" & ChiaveRiferimentoDestinazione
      End If
      StrSql &= " ORDER BY DATAPRELIEVO,CHIAVE "
      Dim Comando As OdbcCommand = Nothing
      If DBdataTran Is Nothing Then
        Comando = New OdbcCommand(StrSql, DBdata)
      Else
        Comando = New OdbcCommand(StrSql, DBdata, DBdataTran)
      End If
      ' ODBC placeholders are positional, so these two values must be added in the order the
      ' question marks appear: company first, then warehouse. Nothing becomes "", which for
      ' Magazzino matches only rows whose MAGAZZINO is an empty string.
      Comando.Parameters.AddWithValue("?", If(Login.Azienda, ""))
      Comando.Parameters.AddWithValue("?", If(Magazzino, ""))
      Dim Dati As New OdbcDataAdapter(Comando)
      Dim Tabella As New DataTable
      Dati.Fill(Tabella)
      Dim Prelievi As System.Collections.IEnumerator
      Prelievi = Tabella.Rows.GetEnumerator

      Dim Return_Prelievi As New ArrayList
      While Prelievi.MoveNext
        ' Entries may be Nothing when a row fails to map. A query with no rows gives an empty
        ' list, while a query failure gives Nothing.
        Return_Prelievi.Add(RiempiStrutturaPrelievo(Prelievi))
      End While

      Return Return_Prelievi
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    End Try
  End Function

  ''' <summary>
  ''' Opens its own connection and returns the result by assigning it to the function name. The
  ''' Finally block is the only place this connection gets closed.
  ''' </summary>
  Public Function RecuperaPrelieviDaDestinazioneELottoPrelievo(ByVal TipoDestinazione As TipoDestinazionePrelievo, ByVal ChiaveDestinazione As Integer, ByVal ChiaveLotto As Integer) As ArrayList
    Dim ObjODBC As New OdbcConnection
    Try
      ObjODBC.ConnectionString = Login.DBAziendaString
      ObjODBC.Open()

      RecuperaPrelieviDaDestinazioneELottoPrelievo = RecuperaPrelieviDaDestinazioneELottoPrelievo(ObjODBC, Nothing, TipoDestinazione, ChiaveDestinazione, ChiaveLotto)

    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    Finally
      If Not ObjODBC.State = ConnectionState.Closed Then
        ObjODBC.Close()
      End If
    End Try
  End Function
  ''' <summary>
  ''' Delegates with no transaction and leaves the caller's connection open.
  ''' </summary>
  Public Function RecuperaPrelieviDaDestinazioneELottoPrelievo(ByRef DBdata As OdbcConnection, ByVal TipoDestinazione As TipoDestinazionePrelievo, ByVal ChiaveDestinazione As Integer, ByVal ChiaveLotto As Integer) As ArrayList
    Try
      Return RecuperaPrelieviDaDestinazioneELottoPrelievo(DBdata, Nothing, TipoDestinazione, ChiaveDestinazione, ChiaveLotto)
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    End Try
  End Function


End Class
End Namespace
