' Wraps a report attachment for the web service, adding its creator, creation time and the actions
' the logged-in user may take on it. The constructor hands the document data to the Allegato base,
' then grants permissions in order. Full rights come first if the report permissions allow editing
' all attachments, if the user created it, or if the user's HR employee is among the creator's
' managers. View rights are then added when the report allows viewing attachments.
Imports System.Runtime.Serialization
Imports TelnoVanWS.ActivityReport
Imports PWKernel
Imports TelnoVanWS.PegasoMobile
Imports TelnoVan
Imports TelnoVan.Extensions

Namespace ActivityReport
  <DataContract()> _
  Public Class AllegatoRapportino
    Inherits Allegato

#Region "Properties"
    <DataMember()> Public permissions As New FlagEnumWrapper(Of FunzioniRapportini.AzioniAllegato)
    <DataMember(Name:="createdBy")> Public CreatedBy As Utente
    ''' <summary>
    ''' Not serialized itself; JSONdate exposes it in the round-trip "o" format, which keeps
    ''' fractional seconds and offset information.
    ''' </summary>
    <IgnoreDataMember()> Public CreatedAt As Date
    <DataMember(Name:="createdAt")>
    Public Property JSONdate As String
      Get
        Return CreatedAt.ToString("o")
      End Get
      Set(value As String)
        CreatedAt = Date.Parse(value)
      End Set
    End Property

#End Region

    Public Sub New(DBData As Odbc.OdbcConnection,
                 DBSys As Odbc.OdbcConnection,
                 Login As TelnoVan.TelnoVan.StrutturaLogin,
                 FunzioniPegasoWeb As FunzioniPegasoWeb,
                 FunzioniHR As FunzioniHR,
                 Allegato As FunzioniRapportini.AllegatoRapportino,
                 ObjDoc As FunzioniDocumentale.DocumentProperty,
                 descrTipoDoc As String,
                 mime As String,
                 preview As String,
                 PermessiRapportino As FunzioniRapportini.AzioniRapportino)

      MyBase.New(Allegato.Chiave, ObjDoc, descrTipoDoc, mime, preview)

      Dim Utente = FunzioniPegasoWeb.RecuperaUtente(DBSys, Allegato.UtenteCreazione)
      Me.CreatedBy = New Global.TelnoVanWS.Utente(Utente)
      Me.CreatedAt = Allegato.DataCreazione

      'Se concesse al ruolo, visualizza e modifica tutti gli allegati
      If PermessiRapportino.HasFlag(FunzioniRapportini.AzioniRapportino.VisualizzaModificaTuttiAlleg) Then
        ' This report-level flag overrides every per-attachment check below.
        Me.permissions.EnumValue = FunzioniRapportini.AzioniAllegato.AllPermission
      Else

        'Se utente logato = utente creazione Allegato concesso visualizza e modifica
        If Allegato.UtenteCreazione = Login.Utente Then
          Me.permissions.EnumValue = FunzioniRapportini.AzioniAllegato.AllPermission
        Else
          'Recupero i responsabili dell'utente
          Dim dipendente = FunzioniPegasoWeb.RecuperaDipendenteLegatoAdUtente(DBSys, Login.Azienda, Allegato.UtenteCreazione)

          ' If no employee is linked to the creator, the manager check is skipped. Permissions
          ' then keep the wrapper's initial value unless the view flag below applies.
          If dipendente.IsNotEmpty Then
            Dim responsabili = FunzioniHR.RecuperaListaResponsabiliDipendente(DBData, dipendente)
            'Se l'utente corrente è un responsabile 
            If responsabili.Contains((Login.DipendenteHR & "").Split({","c}, StringSplitOptions.RemoveEmptyEntries).FirstOrDefault & "") Then
              Me.permissions.EnumValue = FunzioniRapportini.AzioniAllegato.AllPermission
            End If
          End If

          ' Visualize is OR-ed in, so it adds to any rights granted above rather than replacing
          ' them.
          If PermessiRapportino.HasFlag(FunzioniRapportini.AzioniRapportino.VisualizzaAllegati) Then
            Me.permissions.EnumValue = Me.permissions.EnumValue Or FunzioniRapportini.AzioniAllegato.Visualize
          End If
        End If
      End If

    End Sub
  End Class
End Namespace
