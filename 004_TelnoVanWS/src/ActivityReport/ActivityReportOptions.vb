' Builds the data-contract objects that the activity-report screens serialize: the per-user report
' options, each material line with its permission flags, customer e-mail contacts and the
' send-mail request. ActivityReportOptions and ActivityReportMaterial fill themselves entirely in
' their constructors from the open ODBC connections and the login, so every lookup runs once per
' instance. Any lookup that returns Nothing makes the constructor throw, so no partially built
' object is handed out. CustomerContact and SendMailInfo are plain containers that only carry
' data.
Imports System.Runtime.Serialization
Imports TelnoVan.Extensions

Namespace ActivityReport

<Runtime.Serialization.DataContract()>
Public Class ActivityReportOptions
    ''' <summary>
    ''' The flag fields are set first because they depend only on the parameter dictionary; every
    ''' flag defaults to False when its parameter is absent.
    ''' </summary>
    Public Sub New(
        ByVal DBSys As Odbc.OdbcConnection,
        ByVal Login As TelnoVan.TelnoVan.StrutturaLogin,
        ByVal DBData As Odbc.OdbcConnection,
        ByVal ListaParametri As Generic.Dictionary(Of String, String),
        ByVal ListaFunzioni As Generic.Dictionary(Of String, String),
        ByVal FunzioniPegasoWeb As PWKernel.FunzioniPegasoWeb
        )

        HideExitFlags = ListaParametri.GetFlag("NASCONDIURGAOM", False)
        ' DipendenteHR may hold several comma-separated codes, and only the first non-empty one is
        ' kept. For example, "E01,E02" gives "E01" and ",E02" gives "E02". A Nothing or empty
        ' value ends up as "", because concatenating with "" turns Nothing into an empty string.
        UserEmployee = (Login.DipendenteHR & "").Split({","c}, StringSplitOptions.RemoveEmptyEntries).FirstOrDefault & ""
        UseTripOnFirstActivityOnly = ListaParametri.GetFlag("VIAGGIOSOLOPRIMO", False)
        MarkFollowingActivitiesAsFreeExit = ListaParametri.GetFlag("ATTSUCCOMAGGIO", False)
        MarkFollowingActivitiesAsUnderWarranty = ListaParametri.GetFlag("ATTSUCCGARANZIA", False)
        HideAdditionalNotes = ListaParametri.GetFlag("NASCONDINOTEAGG", False)
        HideTripInfo = ListaParametri.GetFlag("NASCONDIINFOVIAGGIO", False)
        HideWokOrder = ListaParametri.GetFlag("NASCONDIMATRICOLA", False)

        Dim FR As New PWKernel.FunzioniRapportini(Login)

        ' Without an employee code the default report type is left at the enum's default value.
        If UserEmployee.IsNotEmpty Then
            DefalutReportType = FR.RecuperaConfRappOperatore(DBData, UserEmployee).TipoDefault
        End If

        '' UNITA DI MISURA
        Dim defaultUM As String = ""
        ' The company-level numeric unit of measure is used only when it is present and not blank
        ' after trimming. It decides which unit is listed first.
        If Login.ParametriAziendali.ContainsKey("UMNUMERICA") AndAlso (Login.ParametriAziendali!UMNUMERICA & "").trim <> "" Then
            defaultUM = CStr(Login.ParametriAziendali!UMNUMERICA)
        End If
        MandatoryProject = ListaParametri.GetFlag("PROJECTOBBL", False)
        Dim FA As New PWKernel.FunzioniAnagrafiche(Login)
        Dim listaUM As List(Of PWKernel.FunzioniAnagrafiche.UnitaMisura) = FA.RecuperaListaUnitaMisura(DBData)
        ' A Nothing list is treated as a lookup failure and aborts the constructor, with the
        ' company code appended to the message.
        If listaUM Is Nothing Then Throw New Exception("er_RecuperaListaUnitaMisura_" & Login.Azienda)
        Dim lista As New List(Of Access.UnitOfMeasure)
        For Each elemento In listaUM
            Dim NU As Access.UnitOfMeasure = CType(Nothing, Access.UnitOfMeasure)
            NU.Code = elemento.Codice
            NU.Description = elemento.Descrizione.Trim
            NU.DecimalRounding = elemento.DecimaliArrotondamento
            NU.CompanyCode = Login.Azienda
            ' Each unit whose code matches the default is inserted at index 0, so the default
            ' heads the list. If the codes A, B and C arrive and B is the default, the result is
            ' B, A, C. If two units share the default code, the later one ends up first.
            If defaultUM.IsNotEmpty AndAlso NU.Code = defaultUM Then
                lista.Insert(0, NU)
            Else
                lista.Add(NU)
            End If
        Next
        Me.UnitsOfMeasure = lista

        ' Each available employee gets one extra user lookup on DBSys, with 2 passed as the third
        ' argument. A Nothing result throws for the whole list. When more than one user is
        ' returned, only the first user's colour is copied onto the employee.
        Me.AvailableEmployees = FR.RecuperaListaOperatoriDisponibili(DBData).Select(
            Function(D As PWKernel.FunzioniHR.DatiHrDipendente) As Dipendente
                Dim Emp As New Dipendente(D)
                Dim infoOperDip As PWKernel.FunzioniPegasoWeb.StrutturaUtente = CType(Nothing, PWKernel.FunzioniPegasoWeb.StrutturaUtente)
                Dim ListaUtenti As ArrayList = FunzioniPegasoWeb.RecuperaUtenteDaElementoCollegato(DBSys, (Emp.code & "").Trim, 2)
                If ListaUtenti Is Nothing Then Throw New Exception("er_RecuperaUtenteDaElementoCollegato_" & (Emp.code & "").Trim)
                If ListaUtenti.Count > 0 Then
                    infoOperDip = CType(ListaUtenti(0), PWKernel.FunzioniPegasoWeb.StrutturaUtente)
                    Emp.color = CType(ListaUtenti(0), PWKernel.FunzioniPegasoWeb.StrutturaUtente).Colore
                End If
                Return Emp
            End Function).ToList

    End Sub

    <DataMember(Name:="userEmployee")>
    Public UserEmployee As String

    <DataMember(Name:="hideExitFlags")>
    Public HideExitFlags As Boolean

    <DataMember(Name:="mandatoryProject")>
    Public MandatoryProject As Boolean

    <DataMember(Name:="unitsOfMeasure")>
    Public UnitsOfMeasure As List(Of Access.UnitOfMeasure)

    <DataMember(Name:="availableEmployees")>
    Public AvailableEmployees As List(Of Dipendente)

    <DataMember(Name:="defaultType")>
    Public DefalutReportType As PWKernel.FunzioniRapportini.TipoRapportino

    <DataMember(Name:="markFollowingActivitiesAsUnderWarranty")>
    Public MarkFollowingActivitiesAsUnderWarranty As Boolean

    <DataMember(Name:="markFollowingActivitiesAsFreeExit")>
    Public MarkFollowingActivitiesAsFreeExit As Boolean

    <DataMember(Name:="useTripOnFirstActivityOnly")>
    Public UseTripOnFirstActivityOnly As Boolean

    ''' <summary>
    ''' The constructor never assigns this field, so it is serialized as Nothing unless a caller
    ''' sets it.
    ''' </summary>
    <DataMember(Name:="additionalNotesText")>
    Public AdditionalNotesText As Object

    <DataMember(Name:="hideTripInfo")>
    Public HideTripInfo As Boolean

    <DataMember(Name:="hideWokOrder")>
    Public HideWokOrder As Boolean

    <DataMember(Name:="hideAdditionalNotes")>
    Public HideAdditionalNotes As Boolean

End Class

    <Runtime.Serialization.DataContract()>
    Public Class ActivityReportMaterial

        <Runtime.Serialization.DataMember(Name:="key")>
        Public Key As Integer

        Public Sub New(
            DBData As Odbc.OdbcConnection,
            DBSys As Odbc.OdbcConnection,
            Login As TelnoVan.TelnoVan.StrutturaLogin,
            FunzioniPegasoWeb As PWKernel.FunzioniPegasoWeb,
            FunzioniHR As PWKernel.FunzioniHR,
            Materiale As PWKernel.FunzioniRapportini.MaterialeRapportino,
            Utility As TelnoVan.TelnoVan,
            PermessiRapportino As PWKernel.FunzioniRapportini.AzioniRapportino
            )

            Key = Materiale.Chiave
            ReportKey = Materiale.ChiaveRapportino
            Material = Materiale.MaterialeInserito
            SelectedQty = Materiale.QtaInserita
            SelectedUM = Materiale.UMInserita
            ' Product and UM are filled only when their codes are non-blank, with the description
            ' looked up by code in an_prod and an_unitmisura respectively. Otherwise they stay
            ' Nothing.
            Product = If(Not String.IsNullOrWhiteSpace(Materiale.Prodotto), New GenericCodeValue(Of String)(Materiale.Prodotto & "", Utility.GetCodeValue(DBData, "an_prod", Materiale.Prodotto, "CODICE", "DESCRIZIONE")), CType(Nothing, GenericCodeValue(Of String)?))
            ' Qty depends on whether a product code is set, not on the quantity itself. A material
            ' with no product serializes qty as null even when Qta holds a value.
            Qty = If(Not String.IsNullOrWhiteSpace(Materiale.Prodotto), CType(Materiale.Qta, Decimal?), Nothing)
            UM = If(Not String.IsNullOrWhiteSpace(Materiale.UM), New GenericCodeValue(Of String)(Materiale.UM & "", Utility.GetCodeValue(DBData, "an_unitmisura", Materiale.UM, "CODICE", "DESCRIZIONE")), CType(Nothing, GenericCodeValue(Of String)?))

            '' INSERITO 
            Dim utente As PWKernel.FunzioniPegasoWeb.StrutturaUtente = FunzioniPegasoWeb.RecuperaUtente(DBSys, Materiale.UtenteCreazione)
            Me.CreatedBy = New Utente(utente)
            Me.CreatedAt = Materiale.DataCreazione

            ' Permissions start empty, and the first matching rule grants them. If the report
            ' allows ModificaMateriale, or the current user created the material, the user gets
            ' both modify and delete. Otherwise the user gets modify and delete only when their
            ' first HR code is among the responsible people of the employee linked to the creator.
            ' Independently of that check, InserisciMateriale on the report adds modify, so it can
            ' grant modify without delete.
            Me.Permissions = New FlagEnumWrapper(Of PWKernel.FunzioniRapportini.AzioniMateriale)
            If PermessiRapportino.HasFlag(PWKernel.FunzioniRapportini.AzioniRapportino.ModificaMateriale) Then
                Me.Permissions.EnumValue = PWKernel.FunzioniRapportini.AzioniMateriale.ModificaMateriale Or PWKernel.FunzioniRapportini.AzioniMateriale.CancellaMateriale
            ElseIf Materiale.UtenteCreazione = Login.Utente Then
                Me.Permissions.EnumValue = PWKernel.FunzioniRapportini.AzioniMateriale.ModificaMateriale Or PWKernel.FunzioniRapportini.AzioniMateriale.CancellaMateriale
            Else
                Dim DipendenteCreazione As String = FunzioniPegasoWeb.RecuperaDipendenteLegatoAdUtente(DBSys, Login.Azienda, Materiale.UtenteCreazione)
                If DipendenteCreazione.IsNotEmpty Then
                    Dim responsabiliDipendenteCreazione As List(Of String) = FunzioniHR.RecuperaListaResponsabiliDipendente(DBData, DipendenteCreazione)
                    ' The current user's code is reduced to the first non-empty comma-separated
                    ' entry, in the same way as UserEmployee in ActivityReportOptions.
                    If responsabiliDipendenteCreazione.Contains((Login.DipendenteHR & "").Split({","c}, StringSplitOptions.RemoveEmptyEntries).FirstOrDefault & "") Then
                        Me.Permissions.EnumValue = PWKernel.FunzioniRapportini.AzioniMateriale.ModificaMateriale Or PWKernel.FunzioniRapportini.AzioniMateriale.CancellaMateriale
                    End If
                End If

                If PermessiRapportino.HasFlag(PWKernel.FunzioniRapportini.AzioniRapportino.InserisciMateriale) Then
                    Me.Permissions.EnumValue = Me.Permissions.EnumValue Or PWKernel.FunzioniRapportini.AzioniMateriale.ModificaMateriale
                End If
            End If
        End Sub

        <Runtime.Serialization.DataMember(Name:="reportkey")>
        Public ReportKey As Integer

        <Runtime.Serialization.DataMember(Name:="material")>
        Public Material As String

        <Runtime.Serialization.DataMember(Name:="selectedqty")>
        Public SelectedQty As Decimal

        <Runtime.Serialization.DataMember(Name:="selectedum")>
        Public SelectedUM As String

        <Runtime.Serialization.DataMember(Name:="product")>
        Public Product As GenericCodeValue(Of String)?

        <Runtime.Serialization.DataMember(Name:="qty")>
        Public Qty As Decimal?

        <Runtime.Serialization.DataMember(Name:="um")>
        Public UM As GenericCodeValue(Of String)?

        <Runtime.Serialization.DataMember(Name:="permissions")>
        Public Permissions As FlagEnumWrapper(Of PWKernel.FunzioniRapportini.AzioniMateriale)

        <Runtime.Serialization.DataMember(Name:="createdBy")>
        Public CreatedBy As Utente

        ''' <summary>
        ''' CreatedAt is excluded from serialization and exposed through JSONdate instead.
        ''' </summary>
        <Runtime.Serialization.IgnoreDataMember()>
        Public CreatedAt As DateTime

        <Runtime.Serialization.DataMember(Name:="createdAt")>
        Public Property JSONdate() As String
            Get
                ' The "o" round-trip format writes an ISO 8601 timestamp, such as
                ' 2020-01-31T10:15:00.0000000, and keeps the DateTime kind. The setter parses that
                ' string back into CreatedAt.
                Return CreatedAt.ToString("o")
            End Get
            Set
                CreatedAt = DateTime.Parse(Value)
            End Set
        End Property

    End Class

    <Runtime.Serialization.DataContract()>
    Public Class CustomerContact
        <Runtime.Serialization.DataMember(Name:="key")>
        Public Key As Integer

        <Runtime.Serialization.DataMember(Name:="email")>
        Public Email As String

        <Runtime.Serialization.DataMember(Name:="description")>
        Public Description As String
    End Class
    <Runtime.Serialization.DataContract()>
    Public Class SendMailInfo

        ''' <summary>
        ''' Contacts holds integers, the same type as CustomerContact.Key, while Extra holds free
        ''' strings.
        ''' </summary>
        <Runtime.Serialization.DataMember(Name:="contacts")>
        Public Contacts As List(Of Integer)

        <Runtime.Serialization.DataMember(Name:="extra")>
        Public Extra As List(Of String)

    End Class

End Namespace
