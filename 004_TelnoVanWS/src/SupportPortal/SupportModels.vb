' Defines the data contracts of the support portal and builds a TicketInfo from a ticket row. The
' constructor turns each code into a description through HashDesc, which reads each one from the
' database once and caches it by table and code. Passing one HashDesc to every ticket of a list
' shares the cache, while passing Nothing makes a fresh one per ticket. State descriptions are
' read in the login's language and fall back to the state's own description.
Imports System.Runtime.Serialization
Imports PWKernel

Namespace SupportPortal
    <DataContract> Public Class SupportState
        <DataMember> Public Code As String
        <DataMember> Public Description As String
        ''' <summary>
        ''' BaseState and Color are copied from the ticket state; Color is the HTML form
        ''' ColorTranslator.ToHtml gives, a name for known colors or #RRGGBB otherwise.
        ''' </summary>
        <DataMember> Public BaseState As Integer
        <DataMember> Public Color As String
    End Class

    <DataContract> Public Class SupportEntity
        <DataMember> Public Code As String
        <DataMember> Public Description As String
        <DataMember> Public Company As String
    End Class

    <DataContract> Public Class SupportArgument
        <DataMember> Public Code As String
        <DataMember> Public Description As String
        <DataMember> Public Company As String
    End Class

    <DataContract> Public Class SupportType
        <DataMember> Public Code As String
        <DataMember> Public Description As String
        <DataMember> Public Company As String
        <DataMember> Public Arguments As List(Of String)
    End Class

    ''' <summary>What a portal user may open tickets on: entities, companies, states, arguments and types.</summary>
    <DataContract> Public Class SupportConfiguration
        <DataMember> Public ConnectedEntities As List(Of SupportEntity)
        <DataMember> Public ConnectedCompanies As List(Of GenericCodeValue(Of String))
        <DataMember> Public States As List(Of SupportState)
        <DataMember> Public Arguments As List(Of SupportArgument)
        <DataMember> Public Types As List(Of SupportType)
    End Class

    ''' <summary>A new ticket (the "data" part of the multipart request); Files are the client's attachments.</summary>
    <DataContract> Public Class SupportCreate
        <DataMember> Public Company As String
        <DataMember> Public Entity As String
        <DataMember> Public Argument As String
        <DataMember> Public Type As String
        <DataMember> Public Priority As SupportPriority
        <DataMember> Public Subject As String
        <DataMember> Public Description As String
        ''' <summary>
        ''' Excluded from both the data-contract and the Newtonsoft serializers, so a JSON body
        ''' never fills it; each tuple pairs a file name with its stream.
        ''' </summary>
        <IgnoreDataMember, Newtonsoft.Json.JsonIgnore> Public Files As New List(Of Tuple(Of String, IO.Stream))
    End Class

    ''' <summary>
    ''' The JSON body of CloseTicket.
    ''' </summary>
    <DataContract> Public Class CloseTicketData
        <DataMember> Public State As String
        <DataMember> Public Message As String
    End Class

    <DataContract> Public Class SupportActivity
        <DataMember> Public Key As Integer
        <DataMember> Public CreatedBy As GenericCodeValue(Of String)
        <DataMember> Public CreatedAt As Date
        <DataMember> Public Content As String
        <DataMember> Public IsUserComment As Boolean
    End Class

    ''' <summary>A support ticket as the portal shows it.</summary>
    <DataContract> Public Class TicketInfo
        <DataMember> Public Key As Integer
        <DataMember> Public Number As String
        <DataMember> Public Company As String
        <DataMember> Public Entity As GenericCodeValue(Of String)
        <DataMember> Public Subject As String
        <DataMember> Public Description As String
        ''' <summary>
        ''' Nullable, and copied as is from the row's DataImmissione.
        ''' </summary>
        <DataMember> Public CreationeDate As Date?
        <DataMember> Public CreatedBy As GenericCodeValue(Of String)
        <DataMember> Public Argument As GenericCodeValue(Of String)
        <DataMember> Public Type As GenericCodeValue(Of String)
        <DataMember> Public State As SupportState
        <DataMember> Public Priority As SupportPriority

        ''' <summary>Descriptions read once per request (tables an_utenti, an_ticket_argo, an_ticket_tipologia, an_ticket_stati).</summary>
        Public Class HashDesc
            Private ReadOnly Utility As TelnoVan.TelnoVan
            Private ReadOnly Login As TelnoVan.TelnoVan.StrutturaLogin
            Private ReadOnly Lingua As String
            ''' <summary>
            ''' One dictionary serves all lookups: Desc keys are "table|code", e.g.
            ''' "an_ticket_argo|A1", and StateDesc keys are "stato|" plus the state code. Entries
            ''' are never removed, so the cache lives only as long as the HashDesc.
            ''' </summary>
            Private ReadOnly Cache As New Dictionary(Of String, String)
            ''' <summary>
            ''' Stores what later lookups need; nothing is queried here.
            ''' </summary>
            Public Sub New(Utility As TelnoVan.TelnoVan, Login As TelnoVan.TelnoVan.StrutturaLogin, Lingua As String, lang As Dictionary(Of String, String))
                Me.Utility = Utility : Me.Login = Login : Me.Lingua = Lingua
            End Sub
            ''' <summary>
            ''' Field is the selected column expression, e.g. RAGIONE or CONCAT(NOME, ' ', COGNOME),
            ''' and the row is matched on CODICE.
            ''' </summary>
            Public Function Desc(DB As Odbc.OdbcConnection, Table As String, Code As String, Optional Field As String = "DESCRIZIONE") As String
                ' An empty or Nothing code gives "" without touching the database or the cache.
                If String.IsNullOrEmpty(Code) Then Return ""
                Dim k = Table & "|" & Code
                ' Appending "" turns a Nothing result into "" before Trim, and an empty result is
                ' cached too, so an unknown code is queried once per HashDesc.
                If Not Cache.ContainsKey(k) Then Cache(k) = (Utility.GetCodeValue(DB, Table, Code, "CODICE", Field) & "").Trim()
                Return Cache(k)
            End Function
            Public Function StateDesc(DB As Odbc.OdbcConnection, Stato As FunzioniTicket.StatoPrj) As String
                Dim k = "stato|" & Stato.Codice
                If Not Cache.ContainsKey(k) Then
                    ' The translated description comes from an_ticket_stati_desc for the stored
                    ' language.
                    Dim d = (New FunzioniLingue(Login).RecuperaSingoloValore(DB, "an_ticket_stati_desc", Stato.Codice, Lingua, New FunzioniTicket(Login).UsaDittaNuovo) & "").Trim()
                    ' An empty translation, such as no row for the language, falls back to the
                    ' state's own Descrizione.
                    Cache(k) = If(d = "", Stato.Descrizione, d)
                End If
                Return Cache(k)
            End Function
        End Class

        ''' <summary>
        ''' Declaring the row constructor removes VB's implicit one, so this keeps a public
        ''' parameterless constructor.
        ''' </summary>
        Public Sub New()
        End Sub

        ''' <summary>Builds the ticket from its row; a list (Lista) leaves out the long description.</summary>
        Public Sub New(tk As FunzioniTicket.Ticket, Login As TelnoVan.TelnoVan.StrutturaLogin, Utility As TelnoVan.TelnoVan, DBData As Odbc.OdbcConnection, DBSys As Odbc.OdbcConnection, lang As Dictionary(Of String, String), Lista As Boolean, hash As HashDesc)
            ' Without a shared cache each ticket gets its own, so ten tickets with the same
            ' argument would query an_ticket_argo ten times instead of once.
            If hash Is Nothing Then hash = New HashDesc(Utility, Login, Login.Lingua, lang)
            Key = tk.Chiave
            Number = tk.Numero
            ' An empty origin company falls back to the login's company.
            Company = If(String.IsNullOrEmpty(tk.DittaOrigine), Login.Azienda, tk.DittaOrigine)
            Entity = New GenericCodeValue(Of String)(tk.CodiceElemento, hash.Desc(DBData, "vl_enti_global", tk.CodiceElemento, "RAGIONE"))
            Subject = tk.Oggetto
            ' Lists leave the long description as Nothing.
            Description = If(Lista, Nothing, tk.Descrizione)
            CreationeDate = tk.DataImmissione
            ' Users are read through the system connection DBSys, while the other lookups use
            ' DBData.
            CreatedBy = New GenericCodeValue(Of String)(tk.UtenteImmissione, hash.Desc(DBSys, "an_utenti", tk.UtenteImmissione, "CONCAT(NOME, ' ', COGNOME)"))
            Argument = New GenericCodeValue(Of String)(tk.Argomento, hash.Desc(DBData, "an_ticket_argo", tk.Argomento))
            Type = New GenericCodeValue(Of String)(tk.Tipo, hash.Desc(DBData, "an_ticket_tipologia", tk.Tipo))
            ' The description is the translated one, and Colore becomes an HTML string.
            State = New SupportState With {.Code = tk.StatoTicket.Codice, .Description = hash.StateDesc(DBData, tk.StatoTicket), .BaseState = tk.StatoTicket.StatoBase, .Color = System.Drawing.ColorTranslator.ToHtml(tk.StatoTicket.Colore)}
            ' The value passes through Integer, so the enum gets the same numeric value as
            ' Priorita.
            Priority = CType(CInt(tk.Priorita), SupportPriority)
        End Sub
    End Class
End Namespace
