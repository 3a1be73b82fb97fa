' Builds, at pre-render, a one-row table of inputs for a code made of parts, one pair of cells for
' each row of pw_confcodici that matches the login's company and this control's group, in ORDINE
' order. Each row's TIPO picks a text box, a PopupRicerca search or a dropdown, and each part
' takes the next LUNGHEZZA characters of Value as its starting content. Every input's change
' handler calls the client function AggiornaHiddenRicercaAvanzataCodice, and a closing script
' calls AggiornaHiddenFinale, so the parts are joined in the page. Properties are read only at
' pre-render, so they must be set before it.
Imports System.Web
Imports System.Web.UI.WebControls
Imports PWKernel
Imports TelnoVan
Imports PopUpRicerca

Public Class RicercaAvanzataCodice
    Inherits System.Web.UI.Control

    ''' <summary>
    ''' Built from the login in the constructor; used to log errors and to seal the change event for
    ''' the session.
    ''' </summary>
    Private Utility As TelnoVan.TelnoVan
    Private Login As TelnoVan.TelnoVan.StrutturaLogin
    Private CodiceGruppo As String
    Private Evidenzia As Boolean
    ''' <summary>
    ''' Whole code as one fixed-width string. Pre-render cuts it from the front, LUNGHEZZA
    ''' characters per part, so after rendering it holds only what no part used.
    ''' </summary>
    Private Valore As String
    Private EventoCambioValore As String
    ''' <summary>
    ''' Defaults to True in the constructor. It decides the sealed or encoded event, the status
    ''' button and the last argument of every client call.
    ''' </summary>
    Private ControllaCodice As Boolean
    ''' <summary>
    ''' Passed on unchanged to each PopupRicerca built for an RS part.
    ''' </summary>
    Private ApplicationValue As HttpApplicationState

    Public Property OnChangeValue() As String
        Set(ByVal value As String)
            EventoCambioValore = value
        End Set
        Get
            Return EventoCambioValore
        End Get
    End Property

    Public Property HighLight() As Boolean
        Set(ByVal value As Boolean)
            Evidenzia = value
        End Set
        Get
            Return Evidenzia
        End Get
    End Property

    Public Property Value() As String
        Set(ByVal value As String)
            Valore = value
        End Set
        Get
            Return Valore
        End Get
    End Property

    Public Property AbilitaControllaCodice() As Boolean
        Set(ByVal value As Boolean)
            ControllaCodice = value
        End Set
        Get
            Return ControllaCodice
        End Get
    End Property

    Sub New(ByVal LoginValue As TelnoVan.TelnoVan.StrutturaLogin, ByVal ID As String, ByVal CodiceGruppoValue As String, ByVal Application As HttpApplicationState)
        MyBase.New()

        ' Assigned before the Try so that the Catch below can log through Utility.
        Login = LoginValue
        Utility = New TelnoVan.TelnoVan(Login)

        Try
            Me.ID = ID
            CodiceGruppo = CodiceGruppoValue
            Valore = ""
            EventoCambioValore = ""
            Evidenzia = False
            ControllaCodice = True
            ApplicationValue = Application

        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
        End Try
    End Sub

    Private Sub RicercaAvanzataCodice_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreRender

        ' One connection serves both the configuration query and every description lookup in the
        ' loop.
        Dim Connessione As New System.Data.Odbc.OdbcConnection
        Try

            Connessione.ConnectionString = Login.DBGlobalString
            Connessione.Open()


            ' The three DIVs are added before the table. The second and third are handed by client
            ' ID to each PopupRicerca.
            Dim ContainerInterno As System.Web.UI.HtmlControls.HtmlGenericControl
            ContainerInterno = New System.Web.UI.HtmlControls.HtmlGenericControl("DIV")
            ContainerInterno.ID = ID & "_Container1"
            Me.Controls.Add(ContainerInterno)

            ContainerInterno = New System.Web.UI.HtmlControls.HtmlGenericControl("DIV")
            ContainerInterno.ID = ID & "_Container2"
            Me.Controls.Add(ContainerInterno)

            ContainerInterno = New System.Web.UI.HtmlControls.HtmlGenericControl("DIV")
            ContainerInterno.ID = ID & "_Container3"
            Me.Controls.Add(ContainerInterno)

            Dim Lingua As New FunzioniLingue(Login)

            Dim Tabella As New System.Web.UI.WebControls.Table
            Tabella.CssClass = "TabellaInterna"
            Tabella.Width = Web.UI.WebControls.Unit.Percentage(100)
            Tabella.CellPadding = 1
            Tabella.CellSpacing = 0

            Dim Riga As New System.Web.UI.WebControls.TableRow()
            Dim Cella As System.Web.UI.WebControls.TableCell

            ' Rows with an empty CODICE are left out, so they produce no cells and are not counted
            ' in NumeroValue.
            Dim Sql As String = "SELECT * FROM pw_confcodici " & _
                         " WHERE DITTA=? AND GRUPPO=? AND CODICE<>'' ORDER BY ORDINE"

            Dim Odbc As System.Data.Odbc.OdbcDataAdapter
            Odbc = New System.Data.Odbc.OdbcDataAdapter(Sql, Connessione)
            ' Appending "" turns a Nothing company or group into an empty string, so the parameter
            ' is never null.
            Odbc.SelectCommand.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            Odbc.SelectCommand.Parameters.AddWithValue("@GRUPPO", CodiceGruppo & "")

            Dim Tabellina As New DataTable

            Odbc.Fill(Tabellina)

            Dim NumeroValue As Integer = Tabellina.Rows.Count

            ' Each part gets two cells, so the parts share 96% and the status cell takes the last
            ' 4%. For example, 3 parts give 96/6 = 16% per cell. With no rows the Double division
            ' gives Infinity, but the loop never runs.
            Dim Larghezza As Double = 96 / (NumeroValue * 2)
            Dim Riga1 As DataRow
            ' With the check on, the change event travels to the check, which runs it once the code
            ' is found: it goes sealed to this session, so the check runs only what this control
            ' gave. Without the check the page runs it as the handler's string holds it.
            Dim Evento As String = If(ControllaCodice, Utility.SessionCryptData(Page.Session.SessionID, EventoCambioValore), HttpUtility.JavaScriptStringEncode(EventoCambioValore))

            For Each Riga1 In Tabellina.Rows
                Cella = New System.Web.UI.WebControls.TableCell()
                Cella.Width = Unit.Percentage(Larghezza)
                ' The label is DESCRIZIONE translated into the login's language through
                ' pw_confcodici_desc.
                Cella.Text = Lingua.RecuperaSingoloValore(Connessione, "pw_confcodici_desc", Riga1("DESCRIZIONE"), Login.Lingua, True) & ""
                Riga.Cells.Add(Cella)


                Cella = New System.Web.UI.WebControls.TableCell()
                Cella.Width = Unit.Percentage(Larghezza)
                Dim Tipo As String = (Riga1("TIPO") & "").ToString.Trim.ToUpper
                If Tipo = "S" Then
                    'testo SICURO
                    Dim Testbox As New TextBox
                    ' Control and hidden IDs are built from ORDINE, so ORDINE values must differ
                    ' within a group for the client script to find each part.
                    Testbox.ID = ID & "_Text" & Riga1("ORDINE")
                    Testbox.Width = Unit.Percentage(90)
                    Testbox.MaxLength = Riga1("LUNGHEZZA")
                    ' Arguments are group, part count, control client ID, order, source element
                    ' ID, event, part length, a one-character argument and the check flag as
                    ' "true" or "false".
                    Testbox.Attributes.Add("onchange", _
                          "AggiornaHiddenRicercaAvanzataCodice('" & CodiceGruppo & "'," & NumeroValue & ",'" & ClientID & "'," & Riga1("ORDINE") & ",'" & ClientID & "_Text" & Riga1("ORDINE") & "','" & Evento & "'," & Riga1("LUNGHEZZA") & ",' ','" & ControllaCodice.ToString.ToLower & "')")

                    If Evidenzia Then
                        Testbox.CssClass = "InputRed"
                    Else
                        Testbox.CssClass = "InputWhite"
                    End If
                    If Valore.Trim <> "" Then
                        ' Substring throws if Value is shorter than LUNGHEZZA. The outer Catch
                        ' logs it, and the table is never added.
                        Testbox.Text = Valore.Substring(0, Riga1("LUNGHEZZA")).Trim()
                    End If

                    Cella.Controls.Add(Testbox)
                ElseIf Tipo = "N" Or Tipo = "ND" Then 'testo NON SICURO
                    Dim Testbox As New TextBox
                    Testbox.ID = ID & "_Text" & Riga1("ORDINE")
                    Testbox.Width = Unit.Percentage(90)
                    Testbox.MaxLength = Riga1("LUNGHEZZA")
                    ' Same call as for S, except that '0' instead of a space is passed as the
                    ' eighth argument.
                    Testbox.Attributes.Add("onchange", _
                  "AggiornaHiddenRicercaAvanzataCodice('" & CodiceGruppo & "'," & NumeroValue & ",'" & ClientID & "'," & Riga1("ORDINE") & ",'" & ClientID & "_Text" & Riga1("ORDINE") & "','" & Evento & "'," & Riga1("LUNGHEZZA") & ",'0','" & ControllaCodice.ToString.ToLower & "')")

                    If Evidenzia Then
                        Testbox.CssClass = "InputRed"
                    Else
                        Testbox.CssClass = "InputWhite"
                    End If
                    If Valore.Trim <> "" Then
                        Testbox.Text = Valore.Substring(0, Riga1("LUNGHEZZA")).Trim()
                    End If
                    Cella.Controls.Add(Testbox)
                ElseIf Tipo = "RS" Then 'rsricerca
                    'creo la ricerca tramite il popupricerca
                    Dim StringaConnessione As String = ""
                    ' DATABASE picks one of the login's connection strings. If none of the three
                    ' names match, the popup gets an empty string.
                    If Riga1("DATABASE") & "" = "PWDB" Then
                        StringaConnessione = Login.DBString
                    ElseIf (Riga1("DATABASE") & "") = "PWDBFACTORY" Then
                        StringaConnessione = Login.DBAziendaString
                    ElseIf (Riga1("DATABASE") & "") = "PWGLOBAL" Then
                        StringaConnessione = Login.DBGlobalString
                    End If


                    Dim PlaceHolderPopUp As New PopUpRicerca.PopupRicerca(Login, ID & "_Ricerca" & Riga1("ORDINE"), Riga1("TABELLA"), _
                                                      ClientID & "_Container2", StringaConnessione, ApplicationValue, ClientID & "_Container3", False)

                    PlaceHolderPopUp.CodeField = Riga1("RICERCACODICE")
                    PlaceHolderPopUp.DescriptionField = Riga1("RICERCADESCRIZIONE")
                    If (Riga1("CONDIZIONE") & "").Trim <> "" Then
                        PlaceHolderPopUp.Filter = Riga1("CONDIZIONE")
                    End If
                    ' These limits are applied only when the column is non-blank and non-zero.
                    ' Otherwise the popup keeps its own defaults.
                    If (Riga1("NUMERORIGHECONTAINEROPZIONIPOPUPRICERCA") & "").Trim <> "" Then
                        If Riga1("NUMERORIGHECONTAINEROPZIONIPOPUPRICERCA") <> 0 Then
                            PlaceHolderPopUp.LimiteDiRigheContainerOpzioni = Riga1("NUMERORIGHECONTAINEROPZIONIPOPUPRICERCA")
                        End If
                    End If
                    If (Riga1("NUMEROCARATTERIAUTOCOMPLETAMENTOPOPUPRICERCA") & "").Trim <> "" Then
                        If Riga1("NUMEROCARATTERIAUTOCOMPLETAMENTOPOPUPRICERCA") <> 0 Then
                            PlaceHolderPopUp.NumeroMinimoCaratteriXAutocompletamentoValue = Riga1("NUMEROCARATTERIAUTOCOMPLETAMENTOPOPUPRICERCA")
                        End If
                    End If
                    If Evidenzia Then
                        PlaceHolderPopUp.HighLight = True
                    End If

                    PlaceHolderPopUp.Width = Unit.Percentage(90)

                    ' The source element here is the popup's own hidden field, "_Ricerca" plus
                    ' ORDINE plus "_Hidden", not a visible input.
                    PlaceHolderPopUp.OnChangeValue = "AggiornaHiddenRicercaAvanzataCodice('" & CodiceGruppo & "'," & NumeroValue & ",'" & ClientID & "'," & Riga1("ORDINE") & ",'" & ClientID & "_Ricerca" & Riga1("ORDINE") & "_Hidden','" & Evento & "'," & Riga1("LUNGHEZZA") & ",' ','" & ControllaCodice.ToString.ToLower & "')"
                    If Valore.Trim <> "" Then
                        PlaceHolderPopUp.Value = Valore.Substring(0, Riga1("LUNGHEZZA")).Trim()
                    End If
                    Cella.Controls.Add(PlaceHolderPopUp)
                ElseIf Tipo = "C" Then
                    'creazione del dropdown
                    Dim dropdown As New DropDownList
                    dropdown.ID = ID & "_Drop" & Riga1("ORDINE")
                    ' The blank first item lets the dropdown start with no part chosen.
                    Dim Prima As New ListItem
                    Prima.Value = ""
                    Prima.Text = ""
                    dropdown.Items.Add(Prima)

                    ' VALORI is split on commas without trimming. For example, "A, B" yields the
                    ' items blank, "A" and " B".
                    Dim Vettore As String() = Riga1("VALORI").ToString.Split(",")
                    Dim Qual As String
                    Dim ListLoop As Integer
                    For ListLoop = 0 To Vettore.Length - 1
                        Qual = Vettore(ListLoop)
                        Dim Oggetto As New ListItem
                        Oggetto.Value = Qual
                        Oggetto.Text = Qual
                        dropdown.Items.Add(Oggetto)
                    Next

                    If Evidenzia Then
                        dropdown.CssClass = "InputRed"
                    Else
                        dropdown.CssClass = "InputWhite"
                    End If

                    dropdown.Width = Unit.Percentage(90)
                    dropdown.Attributes.Add("onchange", _
              "AggiornaHiddenRicercaAvanzataCodice('" & CodiceGruppo & "'," & NumeroValue & ",'" & ClientID & "'," & Riga1("ORDINE") & ",'" & ClientID & "_Drop" & Riga1("ORDINE") & "','" & Evento & "'," & Riga1("LUNGHEZZA") & ",' ','" & ControllaCodice.ToString.ToLower & "')")

                    If Valore.Trim <> "" Then
                        ' The trimmed slice must match one of the VALORI items. Setting a value
                        ' that is not in the list throws, and the outer Catch takes it.
                        dropdown.SelectedValue = Valore.Substring(0, Riga1("LUNGHEZZA")).Trim
                    End If
                    Cella.Controls.Add(dropdown)
                End If

                Dim HiddenInterno As System.Web.UI.HtmlControls.HtmlGenericControl
                HiddenInterno = New System.Web.UI.HtmlControls.HtmlGenericControl("HIDDEN")
                ' Every part gets its own hidden element, even when TIPO matched none of the
                ' branches above.
                HiddenInterno.ID = ID & "_Hidden" & Riga1("ORDINE")
                Cella.Controls.Add(HiddenInterno)


                ' The untrimmed slice goes into the hidden element, and only then is it removed
                ' from Valore. For example, with Valore "AB  123" and LUNGHEZZA 4, the input shows
                ' "AB", the hidden element gets "AB  ", and the next part starts from "123".
                If Valore.Trim <> "" Then
                    Dim Script As System.Web.UI.HtmlControls.HtmlGenericControl = New System.Web.UI.HtmlControls.HtmlGenericControl("SCRIPT")
                    Script.InnerHtml = "$('" & ClientID & "_Hidden" & Riga1("ORDINE") & "').value='" & HttpUtility.JavaScriptStringEncode(Valore.Substring(0, Riga1("LUNGHEZZA"))) & "'"
                    Cella.Controls.Add(Script)
                    ' Removal must come after every use of the slice in this pass. Otherwise, the
                    ' next part would read this part's characters.
                    Me.Valore = Me.Valore.Remove(0, Riga1("LUNGHEZZA"))
                End If

                Riga.Cells.Add(Cella)
            Next

            Cella = New System.Web.UI.WebControls.TableCell()
            Cella.Width = Unit.Percentage(4)
            ' The status button exists only when the check is enabled. The 4% cell is added in
            ' either case.
            If ControllaCodice Then
                Dim Testbox As New System.Web.UI.HtmlControls.HtmlInputButton
                Testbox.ID = ID & "_Stato"
                Testbox.Attributes.Add("class", "ButtonClose")
                Cella.Controls.Add(Testbox)
            End If

            Riga.Cells.Add(Cella)


            Dim HiddenInternoF As System.Web.UI.HtmlControls.HtmlGenericControl
            HiddenInternoF = New System.Web.UI.HtmlControls.HtmlGenericControl("HIDDEN")
            ' Holds the joined code of all parts. Its ID is the control ID plus "_Hidden", with no
            ' order number.
            HiddenInternoF.ID = ID & "_Hidden"
            Cella.Controls.Add(HiddenInternoF)

            Dim SriptF As System.Web.UI.HtmlControls.HtmlGenericControl = New System.Web.UI.HtmlControls.HtmlGenericControl("SCRIPT")

            ' Runs as soon as the page reaches it, so the final hidden element is set from the
            ' per-part values filled in above.
            SriptF.InnerHtml = "AggiornaHiddenFinale('" & CodiceGruppo & "','" & NumeroValue & "','" & ClientID & "','','" & ControllaCodice.ToString.ToLower & "');"
            Cella.Controls.Add(SriptF)

            ' The table is added only after every part is built, so an error anywhere leaves just
            ' the three empty DIVs.
            Tabella.Rows.Add(Riga)
            Me.Controls.Add(Tabella)
            Connessione.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
        Finally
            ' Closes the connection when an exception skipped the Close in the Try.
            If Not Connessione.State = ConnectionState.Closed Then
                Connessione.Close()
            End If
        End Try
    End Sub
End Class
