' Builds the portal's view of a complaint from a FunzioniReclami.Reclamo record, turning raw codes
' into code/description pairs and the state into a dictionary label. Description lookups go
' through HashDesc, which queries once per table and code and keeps the answer. A caller building
' a list can pass one HashDesc to every constructor call to reuse lookups across complaints;
' without one, each complaint gets its own cache.
Imports System.Runtime.Serialization
Imports PWKernel

Namespace ComplaintPortal
    ''' <summary>A customer complaint as the portal shows it.</summary>
    <DataContract> Public Class ComplaintInfo
        <DataMember(Name:="key")> Public Key As Integer
        <DataMember(Name:="masterComplaint")> Public MasterComplaint As Integer
        <DataMember(Name:="company")> Public Company As String
        <DataMember(Name:="number")> Public Number As String
        <DataMember(Name:="customerNumber")> Public CustomerNumber As String
        <DataMember(Name:="date")> Public [Date] As Date?
        <DataMember(Name:="state")> Public State As ComplaintState
        <DataMember(Name:="stateDescription")> Public StateDescription As String
        <DataMember(Name:="type")> Public Type As GenericCodeValue(Of String)
        <DataMember(Name:="category")> Public Category As GenericCodeValue(Of String)
        <DataMember(Name:="reason")> Public Reason As GenericCodeValue(Of String)
        <DataMember(Name:="subReason")> Public SubReason As GenericCodeValue(Of String)
        <DataMember(Name:="installation")> Public Installation As GenericCodeValue(Of String)
        <DataMember(Name:="product")> Public Product As GenericCodeValue(Of String)
        <DataMember(Name:="quantity")> Public Quantity As Decimal
        <DataMember(Name:="lot")> Public Lot As String
        <DataMember(Name:="note")> Public Note As String
        <DataMember(Name:="canPrintLabel")> Public CanPrintLabel As Boolean

        ''' <summary>Descriptions read once per request, in the user's language where a _desc table has it.</summary>
        Public Class HashDesc
            Private ReadOnly Utility As TelnoVan.TelnoVan
            Private ReadOnly FL As FunzioniLingue
            Private ReadOnly Lingua As String
            ''' <summary>
            ''' Keyed by table and code only, so the first answer for a pair is reused even if a
            ''' later call passes other Translated or CodeField values. An empty result is cached
            ''' too, so a failed lookup is not repeated.
            ''' </summary>
            Private ReadOnly Cache As New Dictionary(Of String, String)
            Public Sub New(Utility As TelnoVan.TelnoVan, Login As TelnoVan.TelnoVan.StrutturaLogin, Lingua As String)
                Me.Utility = Utility : Me.Lingua = Lingua : FL = New FunzioniLingue(Login)
            End Sub
            ''' <summary>
            ''' Tries the translated text from the table's _desc companion in the chosen language,
            ''' then falls back to the DESCRIZIONE column matched on CodeField. For example, Table
            ''' an_reclami_motivi with Code M1 is cached under an_reclami_motivi|M1. An empty or
            ''' null Code skips both queries and yields an empty description.
            ''' </summary>
            Public Function Desc(DB As Odbc.OdbcConnection, Table As String, Code As String, Optional Translated As Boolean = True, Optional CodeField As String = "CODICE") As GenericCodeValue(Of String)
                Dim k = Table & "|" & Code
                If Not Cache.ContainsKey(k) Then
                    Dim d = ""
                    If Translated AndAlso Not String.IsNullOrEmpty(Code) Then d = (FL.RecuperaSingoloValore(DB, Table & "_desc", Code, Lingua, False) & "").Trim()
                    If d = "" AndAlso Not String.IsNullOrEmpty(Code) Then d = (Utility.GetCodeValue(DB, Table, Code, CodeField, "DESCRIZIONE") & "").Trim()
                    Cache(k) = d
                End If
                Return New GenericCodeValue(Of String)(Code, Cache(k))
            End Function
        End Class

        Public Sub New()
        End Sub

        ''' <summary>
        ''' When Lista is True, Note is left null.
        ''' </summary>
        Public Sub New(c As FunzioniReclami.Reclamo, Login As TelnoVan.TelnoVan.StrutturaLogin, Utility As TelnoVan.TelnoVan, DBData As Odbc.OdbcConnection, DBSys As Odbc.OdbcConnection, Dizionario As Dictionary(Of String, String), Optional Lista As Boolean = False, Optional hash As HashDesc = Nothing)
            If hash Is Nothing Then hash = New HashDesc(Utility, Login, Login.Lingua)
            Key = c.Chiave
            ' A complaint with no parent is its own master: parent key 0 with key 57 gives 57,
            ' while parent key 12 gives 12.
            MasterComplaint = If(c.KReclamoPadre > 0, c.KReclamoPadre, c.Chiave)
            Company = If(String.IsNullOrEmpty(c.DittaOrigine), Login.Azienda, c.DittaOrigine)
            Number = c.NumeroReclamo
            CustomerNumber = c.NumeroReclamoCliente
            If c.DataReclamo > 0 Then [Date] = TelnoVan.Extensions.IntegerExtensions.DateFromString(c.DataReclamo)
            ' The cast does not check the range, so a state that ComplaintState does not name
            ' still passes through as its number.
            State = CType(CInt(c.StatoReclamo), ComplaintState)
            Dim sk = "StatoReclamo_" & c.StatoReclamo.ToString()
            ' Uses the dictionary label for the state when one exists, otherwise the state's own
            ' ToString text.
            StateDescription = If(Dizionario IsNot Nothing AndAlso Dizionario.ContainsKey(sk), Dizionario(sk), c.StatoReclamo.ToString())
            ' The type is a numeric key, so it is matched on CHIAVE rather than CODICE.
            Type = hash.Desc(DBData, "an_reclami_tipo", CStr(c.TipologiaReclamo), CodeField:="CHIAVE")
            Category = hash.Desc(DBData, "an_reclami_catdifetti", c.CategoriaDifetto)
            Reason = hash.Desc(DBData, "an_reclami_motivi", c.Motivo)
            SubReason = hash.Desc(DBData, "an_reclami_casist", c.Casistica)
            Installation = hash.Desc(DBData, "an_reclami_tipoinstall", c.TipoInstallazione)
            ' Products skip the translation table and read DESCRIZIONE straight from an_prod.
            Product = hash.Desc(DBData, "an_prod", c.CodiceProdotto, False)
            Quantity = c.QuantitaReclamo
            Lot = c.NumeroLotto
            Note = If(Lista, Nothing, c.SegnalazioneCliente)
            CanPrintLabel = c.AbilitaStampaEtichettaACliente
        End Sub
    End Class
End Namespace
