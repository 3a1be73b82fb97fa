Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports TelnoVan


Public Class SelezionaData
    Inherits System.Web.UI.WebControls.WebControl
    Dim Utility As TelnoVan.TelnoVan
    Dim Login As TelnoVan.TelnoVan.StrutturaLogin

    Dim ControlloID As String
    Dim ContainerDataPicker As String
    Dim PadreScrollabile As Boolean
    Dim Anno As Short
    Dim Mese As Short
    Dim Giorno As Short
    Dim Abilitato As Boolean
    Dim EventoOnChange As String
    Dim EventoCambioAnno As String
    Dim Evidenzia As Boolean
    Dim HorizontalAlign As TelnoVan.TelnoVan.DirezioneOrizzontale
    Dim VerticalAlign As TelnoVan.TelnoVan.DirezioneVerticale


    Sub New(ByVal LoginValue As TelnoVan.TelnoVan.StrutturaLogin, ByVal ID As String, ByVal ContainerDataPickerID As String, Optional ByVal PadreScrollabileValue As Boolean = False)
        Me.ID = ID
        Me.ControlloID = ID
        Me.Abilitato = True
        Me.Evidenzia = False
        Me.EventoCambioAnno = ""
        Me.ContainerDataPicker = ContainerDataPickerID
        Me.PadreScrollabile = PadreScrollabileValue
        Me.VerticalAlign = Nothing
        Me.HorizontalAlign = Nothing
        Me.Login = LoginValue
        Me.Utility = New TelnoVan.TelnoVan(Login)
    End Sub

    Private Sub PopupRicerca_Load(sender As Object, e As EventArgs) Handles Me.Load
    End Sub


    Private Sub SelezionaData_PreRender(sender As Object, e As EventArgs) Handles Me.PreRender
        Try
            Dim Dictionary As Generic.Dictionary(Of String, String) = Utility.GetDictionary(Me.Login.Lingua, Page.Server.MapPath("Applications\SelezionaData\Dictionary"), "application")
            Dim ScripTipoDoc As String = "if ($('" & Me.ClientID & "_Giorno').value == 0 && $('" & Me.ClientID & "_Mese').value == 0 && $('" & Me.ClientID & "_Anno').value == 0) { "
            ScripTipoDoc += "$('" & Me.ClientID & "_CellClear').setStyle({display: 'none'});$('" & Me.ClientID & "_CellCurrDate').setStyle({display: 'table-cell'});"
            ScripTipoDoc += "} else {"
            ScripTipoDoc += "$('" & Me.ClientID & "_CellClear').setStyle({display: 'table-cell'});$('" & Me.ClientID & "_CellCurrDate').setStyle({display: 'none'});"
            ScripTipoDoc += "}"
            'creazione della tabella
            Dim Tabella As New WebControls.Table
            Tabella.ID = Me.ControlloID + "_Table"
            Tabella.CellPadding = 0
            Tabella.CellSpacing = 0
            If Me.Abilitato = True Then
                If Me.Enabled = False Then
                    Tabella.CssClass = "SelezionaDataDisable"
                Else
                    If Me.Evidenzia = True Then
                        Tabella.CssClass = "SelezionaDataHighLight"
                    Else
                        Tabella.CssClass = "SelezionaData"
                    End If
                End If
            Else
                Tabella.CssClass = "SelezionaDataDisable"
            End If
            'creazione della riga
            Dim Riga As New WebControls.TableRow
            'creazione della cella e relativo elemento grafico
            Dim Cella As New WebControls.TableCell
            'day
            Dim txtButton As New WebControls.TextBox
            txtButton.ID = Me.ControlloID + "_Giorno"
            txtButton.CssClass = "NormalText TextGiorno"
            txtButton.Attributes.Add("OnKeyUp", "CheckTextBoxValue(this,'day');")
            txtButton.Attributes.Add("OnBlur", "CompilingCheck('day',this,'" & Me.ClientID & "_Table');")
            txtButton.MaxLength = 2
            If Dictionary.ContainsKey("day") Then
                txtButton.ToolTip = Dictionary.Item("day")
            Else
                txtButton.ToolTip = "day"
            End If
            If Me.Giorno <> Nothing Then
                txtButton.Text = Me.Giorno.ToString
            Else
                txtButton.Text = ""
            End If
            txtButton.Attributes.Add("placeholder", "0")
            If Me.Abilitato = False Then txtButton.ReadOnly = True
            If String.Concat(Me.EventoOnChange, "").Trim <> "" Then
                txtButton.Attributes.Add("onchange", ScripTipoDoc & String.Concat(Me.EventoOnChange, "").Trim)
            Else
                txtButton.Attributes.Add("onchange", ScripTipoDoc)
            End If
            Cella.Controls.Add(txtButton)
            Riga.Cells.Add(Cella)

            Cella = New WebControls.TableCell
            Cella.CssClass = "Text"
            Cella.Text = "/"
            Riga.Cells.Add(Cella)

            'month
            Cella = New WebControls.TableCell
            Dim txtButton2 As New WebControls.TextBox
            txtButton2.ID = Me.ControlloID + "_Mese"
            txtButton2.CssClass = "NormalText TextMese"
            txtButton2.Attributes.Add("OnKeyUp", "CheckTextBoxValue(this,'month');")
            txtButton2.Attributes.Add("OnBlur", "CompilingCheck('month',this,'" & Me.ClientID & "_Table');")
            txtButton2.MaxLength = 2
            If Dictionary.ContainsKey("month") Then
                txtButton2.ToolTip = Dictionary.Item("month")
            Else
                txtButton2.ToolTip = "month"
            End If
            If Me.Mese <> Nothing Then
                txtButton2.Text = Me.Mese.ToString
            Else
                txtButton2.Text = ""
            End If
            txtButton2.Attributes.Add("placeholder", "0")
            If Me.Abilitato = False Then txtButton2.ReadOnly = True
            If String.Concat(Me.EventoOnChange, "").Trim <> "" Then
                txtButton2.Attributes.Add("onchange", ScripTipoDoc & String.Concat(Me.EventoOnChange, "").Trim)
            Else
                txtButton2.Attributes.Add("onchange", ScripTipoDoc)
            End If
            Cella.Controls.Add(txtButton2)
            Riga.Cells.Add(Cella)

            Cella = New WebControls.TableCell
            Cella.CssClass = "Text"
            Cella.Text = "/"
            Riga.Cells.Add(Cella)

            Cella = New WebControls.TableCell
            Dim txtButton3 As New WebControls.TextBox
            txtButton3.ID = Me.ControlloID + "_Anno"
            txtButton3.Attributes.Add("OnBlur", "CheckTextBoxValue(this,'year');CompilingCheck('year',this,'" & Me.ClientID & "_Table');")
            txtButton3.MaxLength = 4
            txtButton3.CssClass = "NormalText TextAnno"
            If Dictionary.ContainsKey("year") Then
                txtButton3.ToolTip = Dictionary.Item("year")
            Else
                txtButton3.ToolTip = "year"
            End If
            If Anno <> Nothing Then
                txtButton3.Text = Me.Anno.ToString
            Else
                txtButton3.Text = ""
            End If
            txtButton3.Attributes.Add("placeholder", "0")
            If String.Concat(Me.EventoOnChange, "").Trim <> "" Then
                txtButton3.Attributes.Add("onchange", String.Concat(Me.EventoOnChange, "").Trim & ScripTipoDoc)
            Else
                If String.Concat(Me.EventoCambioAnno, "").Trim <> "" Then
                    txtButton3.Attributes.Add("onchange", String.Concat(Me.EventoCambioAnno, "").Trim & ScripTipoDoc)
                Else
                    txtButton3.Attributes.Add("onchange", ScripTipoDoc)
                End If
            End If
            If Me.Abilitato = False Then txtButton3.ReadOnly = True
            Cella.Controls.Add(txtButton3)
            Riga.Cells.Add(Cella)

            'pulsante di eliminazione campo data
            Cella = New WebControls.TableCell
            Cella.ID = Me.ControlloID + "_CellClear"
            Dim txtButton4 As HtmlInputButton
            If Not (Me.Anno <> Nothing OrElse Me.Mese <> Nothing OrElse Me.Giorno <> Nothing) Then
                Cella.Style.Add("display", "none")
            End If
            txtButton4 = New HtmlInputButton
            txtButton4.ID = Me.ControlloID + "_BtnClear"
            txtButton4.Attributes.Add("tabindex", "-1")
            If Me.Abilitato Then
                If Me.Enabled Then
                    txtButton4.Attributes.Add("class", "MinifyIcons2 ButtonClearField")
                Else
                    txtButton4.Attributes.Add("class", "MinifyIcons2 ButtonClearFieldDisabled")
                    txtButton4.Disabled = True
                End If
                If Dictionary.ContainsKey("clear") Then
                    txtButton4.Attributes.Add("title", Dictionary.Item("clear"))
                Else
                    txtButton4.Attributes.Add("title", "clear")
                End If
                Dim ScripTipoDoc2 As String = ""
                ScripTipoDoc2 += "$('" & Me.ClientID & "_Giorno').value='';"
                ScripTipoDoc2 += "$('" & Me.ClientID & "_Mese').value='';"
                ScripTipoDoc2 += "$('" & Me.ClientID & "_Anno').value='';"
                ScripTipoDoc2 += "$('" & Me.ClientID & "_CellClear').setStyle({display: 'none'});"
                ScripTipoDoc2 += "$('" & Me.ClientID & "_CellCurrDate').setStyle({display: 'table-cell'});"
                If String.Concat(Me.EventoOnChange, "").Trim <> "" Then
                    ScripTipoDoc2 += String.Concat(Me.EventoOnChange, "").Trim
                Else
                    If String.Concat(Me.EventoCambioAnno, "").Trim <> "" Then
                        ScripTipoDoc2 += String.Concat(Me.EventoCambioAnno, "").Trim
                    End If
                End If
                txtButton4.Attributes.Add("OnClick", ScripTipoDoc2)
            Else
                txtButton4.Disabled = True
                txtButton4.Attributes.Add("class", "MinifyIcons2 ButtonClearFieldDisabled")
            End If
            Cella.Controls.Add(txtButton4)
            Riga.Cells.Add(Cella)

            'pulsante data corrente
            Cella = New WebControls.TableCell
            Cella.ID = Me.ControlloID + "_CellCurrDate"
            If Me.Anno <> Nothing OrElse Me.Mese <> Nothing OrElse Me.Giorno <> Nothing Then
                Cella.Style.Add("display", "none")
            End If
            txtButton4 = New HtmlInputButton
            txtButton4.ID = Me.ControlloID + "_BtnCurrDate"
            txtButton4.Attributes.Add("tabindex", "-1")
            If Me.Abilitato Then
                If Me.Enabled Then
                    txtButton4.Attributes.Add("class", "MinifyIcons ButtonTime")
                Else
                    txtButton4.Attributes.Add("class", "MinifyIcons ButtonTimeDisabled")
                    txtButton4.Disabled = True
                End If
                If Dictionary.ContainsKey("currentdate") Then
                    txtButton4.Attributes.Add("title", Dictionary.Item("currentdate"))
                Else
                    txtButton4.Attributes.Add("title", "currentdate")
                End If
                Dim ScripTipoDoc2 As String = ""
                ScripTipoDoc2 += "$('" & Me.ClientID & "_Giorno').value='" & CType(Now.Day, String).PadLeft(2, "0"c) & "';"
                ScripTipoDoc2 += "$('" & Me.ClientID & "_Mese').value='" & CType(Now.Month, String).PadLeft(2, "0"c) & "';"
                ScripTipoDoc2 += "$('" & Me.ClientID & "_Anno').value='" & Now.Year & "';"
                ScripTipoDoc2 += "$('" & Me.ClientID & "_CellClear').setStyle({display: 'table-cell'});"
                ScripTipoDoc2 += "$('" & Me.ClientID & "_CellCurrDate').setStyle({display: 'none'});"
                If String.Concat(Me.EventoOnChange, "").Trim <> "" Then
                    ScripTipoDoc2 += String.Concat(Me.EventoOnChange, "").Trim
                Else
                    If String.Concat(Me.EventoCambioAnno, "").Trim <> "" Then
                        ScripTipoDoc2 += String.Concat(Me.EventoCambioAnno, "").Trim
                    End If
                End If
                txtButton4.Attributes.Add("OnClick", ScripTipoDoc2)
            Else
                txtButton4.Disabled = True
                txtButton4.Attributes.Add("class", "MinifyIcons ButtonTimeDisabled")
            End If
            Cella.Controls.Add(txtButton4)
            Riga.Cells.Add(Cella)

            'pulsante data picker
            Cella = New WebControls.TableCell
            Cella.CssClass = "SelezionaDataPickerCell"
            Dim btn As New HtmlInputButton
            btn.ID = Me.ControlloID + "_Picker"
            btn.Attributes.Add("tabindex", "-1")
            If Me.Abilitato Then
                If Me.Enabled Then
                    btn.Attributes.Add("class", "MinifyIcons ButtonDatePicker")
                Else
                    btn.Attributes.Add("class", "MinifyIcons ButtonDatePickerDisabled")
                    btn.Disabled = True
                End If
                'creazione dell'url
                Dim myUrl As String
                myUrl = "app=SelezionaData"
                myUrl += "&pwfactory=" & Login.Azienda
                myUrl += "&loginid=" & Login.IDLogin
                myUrl += "&sessionid=" & Login.SessionID
                myUrl += "&dbstring=" & Utility.CryptData(Login.DBString)
                myUrl += "&id=" & Me.ClientID
                myUrl += "&container=" & Me.ContainerDataPicker
                myUrl += "&selectedyear='+" & Me.ClientID & "_Anno.value+'"
                myUrl += "&selectedmonth='+" & Me.ClientID & "_Mese.value+'"
                myUrl += "&selectedday='+" & Me.ClientID & "_Giorno.value+'"

                myUrl += "&year='+" & Me.ClientID & "_Anno.value+'"
                myUrl += "&month='+" & Me.ClientID & "_Mese.value+'"
                myUrl += "&day='+" & Me.ClientID & "_Giorno.value+'"
                If String.Concat(Me.EventoOnChange, "").Trim <> "" Then
                    myUrl += "&evonchange=" & Utility.CryptData(String.Concat(Me.EventoOnChange, "").Trim & ScripTipoDoc)
                Else
                    If String.Concat(Me.EventoCambioAnno, "").Trim <> "" Then
                        myUrl += "&evonchange=" & Utility.CryptData(String.Concat(Me.EventoCambioAnno, "").Trim & ScripTipoDoc)
                    Else
                        myUrl += "&evonchange=" & Utility.CryptData(ScripTipoDoc)
                    End If
                End If

                Dim isOrizVerteml As Boolean
                Dim isVerticale As Boolean
                If Me.VerticalAlign = TelnoVan.TelnoVan.DirezioneVerticale.Destra Then
                    If Me.HorizontalAlign = TelnoVan.TelnoVan.DirezioneOrizzontale.destra Then
                        isOrizVerteml = True : isVerticale = True
                    Else
                        isOrizVerteml = True : isVerticale = False
                    End If
                Else
                    If Me.HorizontalAlign = TelnoVan.TelnoVan.DirezioneOrizzontale.destra Then
                        isOrizVerteml = False : isVerticale = True
                    Else
                        isOrizVerteml = False : isVerticale = False
                    End If
                End If
                btn.Attributes.Add("OnClick", "PosizioneContainerDataPicker('" & Me.ClientID & "','" & Me.ContainerDataPicker & "','" & Me.PadreScrollabile & "','" & isVerticale & "','" & isOrizVerteml & "');AjaxExecute('" & myUrl & "','" & Me.ContainerDataPicker & "','POST');")
                If Dictionary.ContainsKey("calendar") Then
                    btn.Attributes.Add("Title", Dictionary.Item("calendar"))
                Else
                    btn.Attributes.Add("Title", "calendar")
                End If
            Else
                btn.Attributes.Add("class", "MinifyIcons ButtonDatePickerDisabled")
            End If
            Cella.Controls.Add(btn)
            Riga.Cells.Add(Cella)
            ' Aggiunta della riga con le celle create precedentemente
            Tabella.Rows.Add(Riga)
            Me.Controls.Add(Tabella)
        Catch ex As Exception
            Me.Utility.LogRecord(ex, "SelezionaData")
        End Try
    End Sub

#Region "Metodi"

    ''' <summary>
    ''' esegue il parse di una stringa passata in formato yyyyMMdd verificando se la stessa è una data effettivamente corretto
    ''' e assegnando i valori di giorno,mese e anno agli attributi della classe, assecongiando in caso di stringa senza valori 
    ''' (zeri) oppure di stringa non formattata correttamente come data
    ''' </summary>
    ''' <param name="Value">la stringa da effettuare il parse</param>
    Sub Parse(ByVal Value As String)
        Try
            If Utility.IsDate(Value) Then
                Me.Anno = CType(Value.Substring(0, 4), Int16)
                Me.Mese = CType(Value.Substring(4, 2), Int16)
                Me.Giorno = CType(Value.Substring(6, 2), Int16)
            Else
                Me.Anno = Nothing
                Me.Mese = Nothing
                Me.Giorno = Nothing
            End If
        Catch ex As Exception
            Me.Utility.LogRecord(ex, "SelezionaData")
        End Try
    End Sub

    ''' <summary>
    ''' esegue il parse di una data verificando se la stessa è una data effettivamente corretto
    ''' e assegnando i valori di giorno,mese e anno agli attributi della classe, assecongiando in caso di stringa senza valori 
    ''' (zeri) oppure di stringa non formattata correttamente come data
    ''' </summary>
    ''' <param name="Value">la data da effettuare il parse</param>
    Sub [Date](ByVal Value As DateTime)
        Try
            If Utility.IsDate(Value.ToString("yyyyMMdd")) Then
                Me.Anno = CType(Value.Year, Int16)
                Me.Mese = CType(Value.Month, Int16)
                Me.Giorno = CType(Value.Day, Int16)
            Else
                Me.Anno = Nothing
                Me.Mese = Nothing
                Me.Giorno = Nothing
            End If
        Catch ex As Exception
            Me.Utility.LogRecord(ex, "SelezionaData")
        End Try
    End Sub

    ''' <summary>
    '''  compone il metodo javascript necessario a richiamare il qs dentro un contenitore per procedere verso una successiva ajaxexecute
    ''' </summary>
    ''' <param name="ContainerID">il divdel container</param>
    ''' <param name="ParamName">nome del parametro</param>
    ''' <returns>ritorna il valore del singolo parametro per il qs di ajaxexecute impostato a action di form</returns>
    ''' 'Questa proprietà viene restituita con prefisso “&”, e deve essere inserito dopo il nome di un controllo passato come parametro della function GetRequest
    Function GetRequest(ByVal ContainerID As String, ByVal ParamName As String) As String
        Try
            If String.Concat(ParamName, "").Trim = "" Then
                Throw New Exception("er_ParamName_Vuoto")
            End If
            Return GetRequest(ContainerID, Me.ID, ParamName)
        Catch ex As Exception
            Me.Utility.LogRecord(ex, "SelezionaData")
            Return ""
        End Try
    End Function

    ''' <summary>
    '''  compone il metodo javascript necessario a richiamare il qs dentro un contenitore per procedere verso una successiva ajaxexecute
    ''' </summary>
    ''' <param name="ContainerID">il divdel container</param>
    ''' <param name="ControllID">l'id del controllo da cui prendere il qs</param>
    ''' <param name="ParamName">nome del parametro</param>
    ''' <returns>ritorna il valore del singolo parametro per il qs di ajaxexecute impostato a action di form</returns>
    ''' 'Questa proprietà viene restituita con prefisso “&”, e deve essere inserito dopo il nome di un controllo passato come parametro della function GetRequest
    Public Shared Function GetRequest(ByVal ContainerID As String, ByVal ControllID As String, ByVal ParamName As String) As String
        Try
            If String.Concat(ParamName, "").Trim = "" Then
                Throw New Exception("er_ParamName_Vuoto")
            End If
            Dim Result As String = "&" & String.Concat(ParamName, "").Trim & "=' + " & GetValueRequest(ContainerID, ControllID) & " +'"
            Return Result
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' ritorna il valore del controllo (per javascript) inserito dentro l'apposito contenitore che dovrà essere passato da quetsa procedura da ajaxexecute
    ''' </summary>
    ''' <param name="ContainerID">il divdel container</param>
    ''' <returns>ritorna il valore (per javascript) del controllo da mettere in passaggio a ajaxexecute</returns>
    Function GetValueRequest(ByVal ContainerID As String) As String
        Try
            Return GetValueRequest(ContainerID, Me.ID)
        Catch ex As Exception
            Me.Utility.LogRecord(ex, "SelezionaData")
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' ritorna il valore del controllo (per javascript) inserito dentro l'apposito contenitore che dovrà essere passato da quetsa procedura da ajaxexecute
    ''' </summary>
    ''' <param name="ContainerID">il divdel container</param>
    ''' <param name="ControllID">l'id del controllo da cui prendere il qs</param>
    ''' <returns>ritorna il valore (per javascript) del controllo da mettere in passaggio a ajaxexecute</returns>
    Public Shared Function GetValueRequest(ByVal ContainerID As String, ByVal ControllID As String) As String
        Try

            Return "PadLeftNumber($('" & ContainerID & "_" & ControllID & "_Anno').value, 4) + " & _
                   "PadLeftNumber($('" & ContainerID & "_" & ControllID & "_Mese').value, 2) + " & _
                   "PadLeftNumber($('" & ContainerID & "_" & ControllID & "_Giorno').value, 2)"
        Catch ex As Exception
            Return ""
        End Try
    End Function

#End Region

#Region "Proprieta"

    Public Property Enable() As Boolean
        Get
            Return Me.Abilitato
        End Get
        Set(ByVal Value As Boolean)
            Me.Abilitato = Value
        End Set
    End Property

    ''' <summary>
    ''' imposta o riprende l'evento OnChange del del controllo testo
    ''' </summary>
    Public Property OnChangeYear() As String
        Get
            Return Me.EventoCambioAnno
        End Get
        Set(ByVal Value As String)
            Me.EventoCambioAnno = Value
        End Set
    End Property

    ''' <summary>
    ''' imposta o riprende l'evento OnChange del del controllo testo
    ''' </summary>
    Public Property OnChange() As String
        Get
            Return Me.EventoOnChange
        End Get
        Set(ByVal Value As String)
            Me.EventoOnChange = Value
        End Set
    End Property

    ''' <summary>
    ''' Permette di evidenziare il controllo
    ''' </summary>
    ''' <remarks>Per default è false
    ''' </remarks>
    Public Property HighLight() As Boolean
        Get
            Return Me.Evidenzia
        End Get
        Set(ByVal Value As Boolean)
            Me.Evidenzia = Value
        End Set
    End Property

    ''' <summary>
    ''' Permette di settare l'anno
    ''' </summary>
    ''' <remarks>Viene settata la proprietà Text di 
    ''' </remarks>
    Public Property Year() As Int16
        Get
            Return Me.Anno
        End Get
        Set(ByVal Value As Int16)
            Me.Anno = Value
        End Set
    End Property
    ''' <summary>
    ''' Permette di settare il mese
    ''' </summary>
    ''' <remarks>Viene settata la proprietà Text di 
    ''' </remarks>
    Public Property Month() As Int16
        Get
            Return Me.Mese
        End Get
        Set(ByVal Value As Int16)
            Me.Mese = Value
        End Set
    End Property
    ''' <summary>
    ''' Permette di settare il giorno
    ''' </summary>
    ''' <remarks>Viene settata la proprietà Text di 
    ''' </remarks>
    Public Property Day() As Int16
        Get
            Return Me.Giorno
        End Get
        Set(ByVal Value As Int16)
            Me.Giorno = Value
        End Set
    End Property

    Public Property AlineamentoOrizzontale() As TelnoVan.TelnoVan.DirezioneOrizzontale
        Get
            Return Me.HorizontalAlign
        End Get
        Set(ByVal Value As TelnoVan.TelnoVan.DirezioneOrizzontale)
            Me.HorizontalAlign = Value
        End Set
    End Property

    Public Property AlineamentoVerticale() As TelnoVan.TelnoVan.DirezioneVerticale
        Get
            Return Me.VerticalAlign
        End Get
        Set(ByVal Value As TelnoVan.TelnoVan.DirezioneVerticale)
            Me.VerticalAlign = Value
        End Set
    End Property

#End Region

End Class
