' Defines the enums and records used by carrier tariff handling, a rounding override for computed
' quantities, and record locking of tariff headers in dt_tarifvett_head. ForzaturaCalcolo values
' are built from data rows and fed to ApplicaForzatura, which picks the override with the highest
' matching threshold. Each locking routine has two overloads: one opens its own connection and
' transaction, calls the overload that takes an open connection and transaction, then commits or
' rolls back. ImpostaModalitaListino combines the lock check with BloccaRecord and SbloccaRecord
' to decide whether a tariff opens for editing or read only.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Imports System.Collections.Specialized

Partial Public Class FunzioniTariffeVettori

    'Enumera il tipo di arrotondamento
    Public Enum Arrotondamento
        Classico
        PerDifetto
    End Enum

    ''' <summary>
    ''' Explicit values let control types be stored as numbers, such as the comma-separated codes
    ''' read into ForzaturaCalcolo.TipiControllo.
    ''' </summary>
    Public Enum TipoControllo
        Nessuno = -1
        Quantita = 0
        Pallet = 1
        Colli = 2
        Peso = 3
        Volume = 4
        PesoVolumetrico = 5
    End Enum

    ''' <summary>
    ''' Only Nessuno has an explicit value, so Radiale is 0 and the others follow up to Nazione at
    ''' 5.
    ''' </summary>
    Public Enum TipoDestinazione
        Nessuno = -1
        Radiale
        Cliesped
        Cliefatt
        Provincia
        Regione
        Nazione
    End Enum

    Public Enum TipoValore
        Fisso
        Coefficiente
    End Enum

    Public Enum TipoVariazionePrezzo
        Percentuale
        Valore
    End Enum

    Public Structure TariffaVettore
        Dim Chiave As Integer
        Dim Descrizione As String
        Dim Valuta As String
        Dim Magazzino As String
        Dim CodiceFornitore As String
        Dim CodiceProdotto As String
        Dim TipoRiga As TelnoVan.TelnoVan.TipoRigaCicloAttivo
    End Structure

    Public Structure RigaTariffaVettore
        Dim Chiave As Integer
        Dim ChiaveTariffa As Integer
        Dim TipoDestinazione As TipoDestinazione
        Dim CodDestinazione As String
        Dim validitaDa As Integer
        Dim ValiditaA As Integer
        Dim TipoControllo As TipoControllo
        Dim Qtada As Decimal
        Dim NumeroScaglione As Int32
        Dim Valore As Decimal
        Dim TipoValore As TipoValore
        Dim Preferenziale As Boolean
    End Structure

    ''' <summary>
    ''' One rounding override: for the listed control types, values at or above LimiteDa are rounded
    ''' to steps of ArrotondaAl, and the step count is multiplied by Moltiplicatore.
    ''' </summary>
    Private Structure ForzaturaCalcolo
        Dim Vettore As String
        Dim LimiteDa As Decimal
        Dim ArrotondaAl As Decimal
        Dim Moltiplicatore As Decimal
        Dim Metodo As TelnoVan.TelnoVan.DateRoundDir
        Dim TipiControllo As List(Of TipoControllo)

        ''' <summary>
        ''' Reads the row the enumerator currently points at, so the caller must already have called
        ''' MoveNext.
        ''' </summary>
        Sub New(ByVal RigheDati As IEnumerator(Of DataRow))
            Me.Vettore = RigheDati.Current.Item("VETTORE")
            Me.LimiteDa = RigheDati.Current.Item("LIMITEDA")
            Me.ArrotondaAl = RigheDati.Current.Item("ARROTONDAAL")
            Me.Moltiplicatore = RigheDati.Current.Item("MOLTIPLICATORE")
            Me.Metodo = RigheDati.Current.Item("METODO")

            Me.TipiControllo = New List(Of TipoControllo)
            ' Each comma-separated piece of TIPICONTROLLO is converted to a TipoControllo, so the
            ' column holds numeric codes: "3,4" yields Peso and Volume.
            For Each Controllo In RigheDati.Current.Item("TIPICONTROLLO").Split(",")
                Me.TipiControllo.Add(Controllo)
            Next
        End Sub

    End Structure

    ''' <summary>
    ''' Returns Valore unchanged when no override applies, and Decimal.MinValue if anything throws,
    ''' for example when ArrotondaAl is zero.
    ''' </summary>
    Private Function ApplicaForzatura(ByVal ListaForzature As List(Of ForzaturaCalcolo), _
                              ByVal Tipo As TipoControllo, _
                              ByVal Valore As Decimal) As Decimal
        Try
            If ListaForzature Is Nothing OrElse ListaForzature.Count = 0 Then
                Return Valore
            End If

            ' An override qualifies only if it covers this control type and its threshold is not
            ' above the value.
            Dim ForzatureAttive As List(Of ForzaturaCalcolo) = ListaForzature.FindAll(Function(f) f.TipiControllo.Contains(Tipo) And f.LimiteDa <= Valore)
            If ForzatureAttive.Count = 0 Then
                Return Valore
            End If

            ' Among the qualifying overrides, only the one with the highest threshold is used.
            Dim MaxForzatura As ForzaturaCalcolo = ForzatureAttive.OrderByDescending(Function(f) f.LimiteDa).First
            ' An override with a blank carrier is chosen but changes nothing, so the value comes
            ' back as it was.
            If Trim(MaxForzatura.Vettore) <> "" Then
                Select Case MaxForzatura.Metodo
                    Case TelnoVan.TelnoVan.DateRoundDir.Per_eccesso
                        ' Example: Valore 23, ArrotondaAl 10, Moltiplicatore 10 gives 23/10 = 2.3,
                        ' ceiling 3, result 30; rounding down gives 20.
                        Valore = [Decimal].Multiply(Math.Ceiling([Decimal].Divide(Valore, MaxForzatura.ArrotondaAl)), MaxForzatura.Moltiplicatore)
                    Case TelnoVan.TelnoVan.DateRoundDir.Per_difetto
                        Valore = [Decimal].Multiply(Math.Floor([Decimal].Divide(Valore, MaxForzatura.ArrotondaAl)), MaxForzatura.Moltiplicatore)
                    Case Else
                        ' Math.Round on Decimal rounds halves to even, so 25/10 = 2.5 becomes 2
                        ' and 35/10 = 3.5 becomes 4.
                        Valore = [Decimal].Multiply(Math.Round([Decimal].Divide(Valore, MaxForzatura.ArrotondaAl)), MaxForzatura.Moltiplicatore)
                End Select
            End If

            Return Valore
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Decimal.MinValue
        End Try
    End Function

    'Recordlock della scheda: viene lockato il record con chiave pari a ChiaveListino
    Public Function BloccaRecord(ByVal ChiaveListino As Integer) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            If Not BloccaRecord(DBdata, DBdataTran, ChiaveListino) Then Throw New Exception("er_BloccaRecord_" & ChiaveListino)

            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' A nonzero ConnectionState converts to True, so the connection is closed whenever it
            ' is not already closed, including after an exception.
            If DBdata.State Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Succeeds when the header is unlocked and the lock is taken, or when it is already locked by
    ''' the current session. It fails when another session holds the lock or locking fails.
    ''' </summary>
    Public Function BloccaRecord(ByRef DBdata As OdbcConnection, _
                               ByRef DBdataTran As OdbcTransaction, _
                               ByVal ChiaveListino As Integer) As Boolean
        Try
            Dim WhereCond As New System.Collections.Specialized.StringCollection
            WhereCond.Add("CHIAVE=" & ChiaveListino)

            ' The returned RecordLock tells whether the header is locked and by which session, via
            ' UserCode compared against Login.SessionID.
            Dim StatoLock As TelnoVan.TelnoVan.RecordLock = Utility.IsDBRecordLock(DBdata, DBdataTran, WhereCond, "dt_tarifvett_head", True)
            If Not StatoLock.isLock Then
                ' The same call with False is used by SbloccaRecord. Here True is passed, together
                ' with this program's name, which SbloccaRecord later filters on.
                If Not Utility.DBRecordLock(DBdata, DBdataTran, "dt_tarifvett_head", WhereCond, True, "SessionID", "GestioneTariffeVettori", True) Then
                    Throw New Exception("er_BloccaRecord")
                End If
            ElseIf StatoLock.UserCode <> Login.SessionID Then
                Throw New Exception("er_BloccaRecord")
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The literal "SessionID" is a marker meaning the caller's own Login.SessionID; any other text
    ''' is used as the session to release.
    ''' </summary>
    Public Function SbloccaRecord(ByVal SbloccaInteroLogin As Boolean, _
                               Optional ByVal SessionID As String = "SessionID") As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            If Not SbloccaRecord(DBdata, DBdataTran, SbloccaInteroLogin, SessionID) Then Throw New Exception("er_SbloccaRecord")

            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Releases every header this program has locked for the chosen user or session, not a single
    ''' tariff, since no CHIAVE condition is added.
    ''' </summary>
    Public Function SbloccaRecord(ByRef DBdata As OdbcConnection, _
                              ByRef DBdataTran As OdbcTransaction, _
                              ByVal SbloccaInteroLogin As Boolean, _
                              Optional ByVal SessionID As String = "SessionID") As Boolean

        Try
            Dim WhereCond As New System.Collections.Specialized.StringCollection


            'Se richiesto, la funzione sblocca tutte le schede utilizzate dalla login IDLogin, indipendentemente dalla SessionID (e quindi anche da PC differenti)
            'Se SbloccaInteroLogin è falso, allora verranno sbloccate tutte le schede della login in  QUESTO momento utilizzate dalla login IDLogin
            If SbloccaInteroLogin Then
                ' The prefix match on IDLogin covers every session whose USERINUSE begins with the
                ' login, whichever PC it runs on. Single quotes are doubled to keep the SQL
                ' literal valid.
                WhereCond.Add("USERINUSE LIKE'" & Replace(Login.IDLogin, "'", "''") & "%'")
            Else
                If SessionID = "SessionID" Then
                    WhereCond.Add("USERINUSE='" & Replace(Login.SessionID, "'", "''") & "'")
                Else
                    WhereCond.Add("USERINUSE='" & Replace(SessionID, "'", "''") & "'")
                End If
            End If

            ' Restricts the release to locks taken by this program, matching the program name
            ' passed when locking.
            WhereCond.Add("PRGINUSE='GestioneTariffeVettori'")

            If Not Utility.DBRecordLock(DBdata, DBdataTran, "dt_tarifvett_head", WhereCond, False, "SessionID", "GestioneTariffeVettori", True) Then
                Throw New Exception("er_BloccaRecord")
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' On any failure the transaction is rolled back and Nothing is returned, which for this enum
    ''' is its default value rather than a chosen mode.
    ''' </summary>
    Public Function ImpostaModalitaListino(ByVal ChiaveListino As Integer, _
                                   ByRef RecordLock As TelnoVan.TelnoVan.RecordLock, _
                                   Optional ByVal ModalitaDaImpostare As String = "") As ModalitaScheda
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            Dim Risultato As ModalitaScheda

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            Risultato = ImpostaModalitaListino(DBdata, DBdataTran, ChiaveListino, RecordLock, ModalitaDaImpostare)

            DBdataTran.Commit()
            DBdata.Close()

            Return Risultato
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' RecordLock is filled with the lock state found before any lock or unlock done here, so
    ''' callers see who held the record on entry.
    ''' </summary>
    Public Function ImpostaModalitaListino(ByRef DBdata As OdbcConnection, _
                                      ByRef DBdataTran As OdbcTransaction, _
                                      ByVal ChiaveListino As Integer, _
                                      ByRef RecordLock As TelnoVan.TelnoVan.RecordLock, _
                                      Optional ByVal ModalitaDaImpostare As String = "") As ModalitaScheda
        'Imposta la modalità di accesso alla scheda in base al suo stato di lock.
        'In funzione di tale stato, restituisce:
        'Modifica se non sono bloccato da nessuno e se l'utente può modificare la scheda (e l'ha specificato nella ModalitaDaImpostare): in questo caso viene effettuato il LockRecord;
        'Visualizza se sono lockato da un altro utente, o se non posso/voglio modificare la scheda

        Try
            Dim Risultato As ModalitaScheda = Nothing

            Dim WhereCond As New StringCollection
            WhereCond.Add("CHIAVE=" & ChiaveListino)

            ' The lock check and any later lock or unlock run in the caller's transaction, so they
            ' commit or roll back together.
            RecordLock = Utility.IsDBRecordLock(DBdata, DBdataTran, WhereCond, "dt_tarifvett_head", True)
            If RecordLock.isLock Then
                If RecordLock.UserCode = Login.SessionID Then
                    If ModalitaDaImpostare.ToLower = "visualizza" Then
                        'Sblocco il record perchè per errore cliccato su un elemento in griglia
                        If SbloccaRecord(DBdata, DBdataTran, False, "SessionID") Then
                            Risultato = ModalitaScheda.Visualizza
                        Else
                            ' If the release fails, the session still holds the lock and the
                            ' tariff stays editable.
                            Risultato = ModalitaScheda.Modifica
                        End If
                    Else
                        Risultato = ModalitaScheda.Modifica
                    End If
                Else
                    'Il record è bloccato da un altro utente diverso da me
                    Risultato = ModalitaScheda.Visualizza
                End If
            Else
                ' The comparison ignores case, so "Modifica" and "MODIFICA" both ask for edit
                ' mode; any other text, including the empty default, gives read-only access.
                If ModalitaDaImpostare.ToLower = "modifica" Then
                    'If rilock THEN risultato = modifica ELSE visualizza
                    If BloccaRecord(DBdata, DBdataTran, ChiaveListino) Then
                        Risultato = ModalitaScheda.Modifica
                    Else
                        Risultato = ModalitaScheda.Visualizza
                    End If
                Else
                    Risultato = ModalitaScheda.Visualizza
                End If
            End If

            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function
    
End Class
