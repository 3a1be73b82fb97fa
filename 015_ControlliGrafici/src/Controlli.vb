Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Text.RegularExpressions
Imports System.IO
Imports System.Collections.Specialized
#Region "Controllo che permette la selezione di un'icona da una lista di Icone"
''' <summary>
''' Questa classe permette di creare una lista standardizzata di tutte le icone da utilizzare all'interno di PW_NET
''' </summary>
''' <remarks></remarks>
Public Class IconList
    Inherits Control
    Private Utility As TelnoVan.TelnoVan
    Private Login As TelnoVan.TelnoVan.StrutturaLogin
    Private ControlloID As String
    Private ContenitoreID As String
    Private IconaIDValue As String
    ''' <summary>
    ''' Inizializza l'oggetto IconList
    ''' </summary>
    ''' <param name="LoginValue">Parametro di Login</param>
    ''' <param name="ID">Indicazione univoca dell'oggetto in una pagina</param>
    ''' <param name="ContenitoreIDValue"></param>
    ''' <remarks></remarks>
    Public Sub New(LoginValue As TelnoVan.TelnoVan.StrutturaLogin, ID As String, ContenitoreIDValue As String)
        Login = LoginValue
        Utility = New TelnoVan.TelnoVan(Login)
        Try
            ControlloID = ID
            ContenitoreID = ContenitoreIDValue
        Catch Err As Exception
            Utility.LogRecord(Err, "PWNET")
        End Try
    End Sub
    Public Property IconaId As String
        Get
            Return IconaIDValue
        End Get
        Set(value As String)
            IconaIDValue = value
        End Set
    End Property
    ''' <summary>
    ''' RenderHTML del Controllo
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub IconList_PreRender(sender As Object, e As System.EventArgs) Handles Me.PreRender
        Dim FileIcone As TextReader = Nothing
        Try
            Dim Foglio As String = "Desktop.css"
            ' MapPath resolves the path relative to the current page's folder. The True flag lets
            ' the reader detect the encoding from a byte order mark.
            FileIcone = New StreamReader(Page.Server.MapPath("Style/" + Foglio), True)
            ' The lookbehind skips dotted names that follow "url(" on the same line, such as file
            ' extensions in image paths. Every other match, including the escape alternatives,
            ' becomes one button.
            Dim IconaRegex As New Regex("(?<!url\s*\(.*)(\.[-]?[_a-zA-Z][_a-zA-Z0-9-]*|[^\0-\177]*\\[0-9a-f]{1,6}(\r\n[ \n\r\t\f])?|\\[^\n\r\f0-9a-f]*)")
            Dim Icone As MatchCollection = IconaRegex.Matches(FileIcone.ReadToEnd())
            Dim Conta As Integer = 0
            Dim Tabella As New Table
            Tabella.ID = ControlloID + "_IconList"
            Dim Riga As TableRow = Nothing
            Tabella.CellSpacing = 5
            Tabella.CellPadding = 5

            For Each Icona As Match In Icone
                ' Conta goes back to 0 after every eighth icon, so each row holds eight buttons.
                ' For example, 20 matches give rows of 8, 8 and 4.
                If Conta = 0 Then Riga = New TableRow

                Conta = Conta + 1
                ' Every dot is removed, not only the leading one.
                Dim NomeIcona As String = Icona.Value.Replace(".", "")
                Dim Colonna As New TableCell
                Dim Bottone As New HtmlControls.HtmlInputButton
                Bottone.Attributes.Add("Class", NomeIcona)
                ' The click replaces the whole class attribute of the target element with this
                ' icon's class, using Prototype's $(). IconaId is written without quotes, so it
                ' must already be a script expression that $() accepts. It must also be set before
                ' PreRender.
                Bottone.Attributes.Add("OnClick", "$(" + IconaIDValue + ").removeClassName($(" + IconaIDValue + ").readAttribute('class'));$(" + IconaIDValue + ").addClassName('" + NomeIcona + "')")
                Colonna.Controls.Add(Bottone)
                Riga.Cells.Add(Colonna)

                If Conta = 8 Then
                    Tabella.Rows.Add(Riga)
                    Conta = 0
                End If
            Next

            'Gestisco l'eventuale restante linea
            If Conta > 0 AndAlso Conta < 8 Then Tabella.Rows.Add(Riga)

            ' The table is added only after the whole stylesheet is read. If reading fails,
            ' nothing is rendered and the error is only logged.
            Controls.Add(Tabella)
        Catch Err As Exception
            Utility.LogRecord(Err, "PWNET")
        Finally
            ' The reader is closed even when reading or matching throws.
            If FileIcone IsNot Nothing Then FileIcone.Close()
        End Try
    End Sub
End Class
#End Region

#Region "Oggetto Gadget"
''' <summary>
''' Oggetto che permette di creare un container che può ospitare un qualsiasi controllo, ad esempio può ospitare una griglia il cui contenuto può essere esportato in un foglio excel
''' </summary>
''' <remarks></remarks>
Public Class Gadget
    Inherits Control
    Private Utility As TelnoVan.TelnoVan
    Private Login As TelnoVan.TelnoVan.StrutturaLogin
    Private Titolo As String
    Private Chiusura As String
    Private Icona As String
    Private ContainerID As String
    Private ControlloID As String
    ''' <summary>
    ''' Parametro che indica l'azione da eseguire alla pressione dell'X
    ''' </summary>
    ''' <value>Stringa</value>
    ''' <returns>Stringa</returns>
    ''' <remarks></remarks>
    Public Property CloseAction As String
        Get
            Return Chiusura
        End Get
        Set(value As String)
            Chiusura = value
        End Set
    End Property
    ''' <summary>
    ''' Icona di visualizzazione
    ''' </summary>
    ''' <value>Stringa</value>
    ''' <returns>Stringa</returns>
    ''' <remarks></remarks>
    Public Property Icon As String
        Get
            Return Icona
        End Get
        Set(value As String)
            Icona = value
        End Set
    End Property
    ''' <summary>
    ''' Parametro corrispondente alla didascalia visualizzata nell'apposita intestazione del controllo
    ''' </summary>
    ''' <value>Stringa</value>
    ''' <returns>Stringa</returns>
    ''' <remarks></remarks>
    Public Property Caption As String
        Get
            Return Titolo
        End Get
        Set(value As String)
            Titolo = value
        End Set
    End Property
    ''' <summary>
    ''' Inizializza l'oggetto Gadget
    ''' </summary>
    ''' <param name="LoginValue">Parametro di Login</param>
    ''' <param name="ID">Id unico del Controllo</param>
    ''' <param name="ParentID">Id del Controllo che lo contiene, se presente</param>
    ''' <remarks></remarks>
    Public Sub New(LoginValue As TelnoVan.TelnoVan.StrutturaLogin, ID As String, ParentID As String)
        Login = LoginValue
        Utility = New TelnoVan.TelnoVan(Login)
        Try
            ContainerID = ID
            ' A non blank ParentID is prefixed, so "Main" and "G1" give "Main_G1". Otherwise the
            ' plain ID is used.
            If Not ParentID Is Nothing AndAlso ParentID.Trim <> "" Then ControlloID = ParentID + "_" + ID _
            Else ControlloID = ID

            Titolo = ""
            Icona = ""
            Chiusura = ""
        Catch Err As Exception
            Utility.LogRecord(Err, "PWNET")
        End Try
    End Sub

    'Sottoprogrammi
    ''' <summary>
    ''' Esegue il RenderHTML del controllo
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub Gadget_PreRender(sender As Object, e As System.EventArgs) Handles Me.PreRender
        Try
            'Creo un DIV di contenimento del Gadget
            Dim Gadget As New HtmlControls.HtmlGenericControl("DIV")
            Gadget.Style.Add("margin-bottom", "3px")
            'Creo una tabella che visualizza il Gadget
            Dim TabellaLavoro As New Table()
            TabellaLavoro.CellPadding = 0
            TabellaLavoro.CellSpacing = 0
            TabellaLavoro.CssClass = "Gadget"

            'Creo la riga con l'intestazione
            Dim RigaIntestazione As New TableRow
            Dim ColonnaIcona As New TableCell
            ' Icon is added as a second CSS class next to GadgetIcon. An empty Icon leaves only
            ' GadgetIcon.
            ColonnaIcona.CssClass = "GadgetIcon " + Icona
            RigaIntestazione.Cells.Add(ColonnaIcona)
            ColonnaIcona = New TableCell
            ColonnaIcona.CssClass = "GadgetTitle"
            ' TableCell.Text is written as markup, so HTML in the caption is rendered.
            ColonnaIcona.Text = Titolo
            RigaIntestazione.Cells.Add(ColonnaIcona)
            'Valorizzo l'HTML X di chiusura che deve chiudere ed eseguire il Codice specificato
            ColonnaIcona = New TableCell
            ColonnaIcona.CssClass = "GadgetClose"
            ColonnaIcona.Text = "X"
            ' The X is always shown, but it gets a click handler only when CloseAction is not
            ' blank.
            If Not Chiusura Is Nothing AndAlso Chiusura.Trim <> "" Then ColonnaIcona.Attributes.Add("OnClick", Chiusura)
            RigaIntestazione.Cells.Add(ColonnaIcona)
            'Aggiungo la riga di Intestazione alla tabella principale
            TabellaLavoro.Rows.Add(RigaIntestazione)

            'Creo la riga di contenimento del contenuto
            Dim RigaContenitore As New TableRow
            Dim ColonnaContenitore As New TableCell
            ColonnaContenitore.ColumnSpan = 3
            ColonnaContenitore.CssClass = "GadgetContainer"
            ' Adding a child to another collection takes it out of this one, so Controls(0) is a
            ' different control on each pass until the collection is empty. This must run before
            ' the frame is added to Controls, or the frame would be moved into its own content
            ' cell.
            While Controls.Count > 0
                ColonnaContenitore.Controls.Add(Controls(0))
            End While
            RigaContenitore.Cells.Add(ColonnaContenitore)
            'Aggiungo la riga del contenitore alla tabella principale
            TabellaLavoro.Rows.Add(RigaContenitore)

            'Inserisco la tabella principale all'interno dell'HTMLGenericControl
            Gadget.Controls.Add(TabellaLavoro)

            'Aggiungo il div alla pagina
            Controls.Add(Gadget)
        Catch Err As Exception
            Utility.LogRecord(Err, "PWNET")
        End Try
    End Sub
End Class
#End Region

#Region "GanttChart"
''' <summary>
''' Gantt Chart
''' </summary>
''' <remarks></remarks>
Public Class GanttChart
    Inherits Control

    ''' <summary>
    ''' Tipologie di incorniciatura dei grafico
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum ChartTypes
        ''' <summary>
        ''' Permette di visualizzare una unica riga per attività, anche se si sovrappongono
        ''' </summary>
        ''' <remarks></remarks>
        Classic
        ''' <summary>
        ''' Permette di visualizzare una riga per attività dove la lunghezza viene gestita a Giorni, Settimane, Mesi, Trimestri e Anni
        ''' </summary>
        ''' <remarks></remarks>
        Rulers
    End Enum
    ''' <summary>
    ''' Rappresenta il tipo di RunTime (PostBack o Ajax) che permette di identificare se il controllo
    ''' verra ricaricato tutto o parzialmente
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum RunTimeTypes
        PostBack
        Ajax
    End Enum
    ''' <summary>
    ''' Stile di definizione delle Task Bar >Mattoncino<
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum TaskBarStyles
        Blue
        Gray
        Yellow
        Green
    End Enum
    ''' <summary>
    ''' Rappresenta la Linea di una Attivita
    ''' </summary>
    ''' <remarks></remarks>
    Public Structure LineaAttivita
        ''' <summary>
        ''' Indentificativo univoco dell'attivita
        ''' </summary>
        ''' <remarks></remarks>
        Public CodeTask As String
        ''' <summary>
        ''' Indentificativo univoco dell'Elemento Temporale di Start 
        ''' </summary>
        ''' <remarks></remarks>
        Public CodeTimeLineStart As String
        ''' <summary>
        ''' Indentificativo univoco dell'Elemento Temporale di End 
        ''' </summary>
        ''' <remarks></remarks>
        Public CodeTimeLineEnd As String
        ''' <summary>
        ''' Note tecniche relativa al TimeLine
        ''' </summary>
        ''' <remarks></remarks>
        Public Description As String
        ''' <summary>
        ''' Percentuale (0-100) di completamento dell'attività
        ''' </summary>
        ''' <remarks></remarks>
        Public Progress As Int16
        ''' <summary>
        ''' Azione da eseguire alla modifica della Task (da usare con thread ad esempio)
        ''' </summary>
        ''' <remarks></remarks>
        Public OnChange As String
        ''' <summary>
        ''' Chiave utilizzata per gestire la linea
        ''' </summary>
        ''' <remarks></remarks>
        Public CodeLine As String
        ''' <summary>
        ''' Definisce in quale parte dell'elemento temporale iniziale della TaskBar deve iniziare la TaskBar
        ''' </summary>
        ''' <remarks></remarks>
        Public StartDefinition As Int16
        ''' <summary>
        ''' Definisce in quale parte dell'elemento temporale finale della TaskBar deve finire la TaskBar
        ''' </summary>
        ''' <remarks></remarks>
        Public EndDefinition As Int16
    End Structure
    ''' <summary>
    ''' Dizionario delle Attività
    ''' </summary>
    ''' <remarks></remarks>
    Private Attivita As ListDictionary
    ''' <summary>
    ''' Dizionario che definisce lo stile CSS da applicare alla colonna dell'attività
    ''' </summary>
    ''' <remarks></remarks>
    Private AttivitaStile As ListDictionary
    ''' <summary>
    ''' Dizione degli Elementi Temporali
    ''' </summary>
    ''' <remarks></remarks>
    Private ElementiTemporali As ListDictionary
    ''' <summary>
    ''' Dizionario che definisce lo stile CSS da applicare alla colonna dell'elemento temporale
    ''' </summary>
    ''' <remarks></remarks>
    Private ElementiTemporalistile As ListDictionary
    ''' <summary>
    ''' Lista di TaskLine da visualizzare all'interno del GanttChart
    ''' </summary>
    ''' <remarks></remarks>
    Private LineeAttivita As ArrayList
    ''' <summary>
    ''' Lista di stili da applicare alle TaskLine
    ''' </summary>
    ''' <remarks></remarks>
    Private LineeAttivitaStile As ArrayList
    ''' <summary>
    ''' Rappresenta l'oggetto che gestisce le alcune funzionalità fondamentali, ad esempio il LogRecord
    ''' </summary>
    ''' <remarks></remarks>
    Private Utility As TelnoVan.TelnoVan
    ''' <summary>
    ''' Parametro di LogIn
    ''' </summary>
    ''' <remarks></remarks>
    Private Login As TelnoVan.TelnoVan.StrutturaLogin
    Private ContainerID As String
    Private ControlloID As String
    Private ControlWidth As Unit
    Private TipoGrafico As ChartTypes
    Private Esecuzione As RunTimeTypes
    Private DefinizioneRighello As Int16

    ''' <summary>
    ''' Utilizzare questo paramentro per definire il numero di colonne da avere nel RulerChart. Il valore minimo accettato è di 1.
    ''' </summary>
    ''' <value>Integer</value>
    ''' <returns>Integer</returns>
    ''' <remarks></remarks>
    Public Property RulerDefinition As Int16
        Get
            Return DefinizioneRighello
        End Get
        Set(value As Int16)
            DefinizioneRighello = value
            ' Values below 1 are raised to 1, so there is always at least one column per time
            ' element.
            If DefinizioneRighello < 1 Then DefinizioneRighello = 1
            If DefinizioneRighello Mod 2 Then DefinizioneRighello = Math.Floor(DefinizioneRighello)
        End Set
    End Property
    ''' <summary>
    ''' Tipologia di incorniciatura del grafico
    ''' </summary>
    ''' <value>GanttChart.ChartTypes</value>
    ''' <returns>GanttChart.ChartTypes</returns>
    ''' <remarks></remarks>
    Public Property ChartType As GanttChart.ChartTypes
        Get
            Return TipoGrafico
        End Get
        Set(value As GanttChart.ChartTypes)
            TipoGrafico = value
        End Set
    End Property
    ''' <summary>
    ''' Consente di definire o richiamare la larghezza del controllo
    ''' </summary>
    ''' <value>System.Web.UI.WebControls.Unit</value>
    ''' <returns>System.Web.UI.WebControls.Unit</returns>
    ''' <remarks></remarks>
    Public Property Width As Unit
        Get
            Return ControlWidth
        End Get
        Set(value As Unit)
            ControlWidth = value
        End Set
    End Property

    ''' <summary>
    ''' Permette di aggiungere una Attività ed eventulamente a quali Elementi Temporali
    ''' </summary>
    ''' <param name="Code">Indicazione univoca dell'attività</param>
    ''' <param name="Label">Didascalia visualizzata</param>
    ''' <param name="Style">Stile CSS da applicare all'Attività</param>
    ''' <remarks></remarks>
    Public Sub AddTasks(Code As String, Label As String, Optional Style As String = Nothing)
        Try
            ' ListDictionary throws on a duplicate or Nothing key. Because Attivita.Add fails
            ' first, AttivitaStile is not touched and both dictionaries keep the same keys. The
            ' error is only logged, so the first label for a code is kept.
            Attivita.Add(Code, Label)
            AttivitaStile.Add(Code, Style)
        Catch Err As Exception
            Utility.LogRecord(Err, "PWNET")
        End Try
    End Sub
    ''' <summary>
    ''' Permette l'inserimento di un Elemento Temporale
    ''' </summary>
    ''' <param name="Code">Indicazione univoca della startline</param>
    ''' <param name="Label">Didascalia visualizzata</param>
    ''' <param name="Style"></param>
    ''' <remarks></remarks>
    Public Sub AddTimeLineElements(Code As String, Label As String, Optional Style As String = Nothing)
        Try
            ElementiTemporali.Add(Code, Label)
            ElementiTemporalistile.Add(Code, Style)
        Catch Err As Exception
            Utility.LogRecord(Err, "PWNET")
        End Try
    End Sub
    ''' <summary>
    ''' Permette l'inserimento di una TaskLine a partire dalla startline specificata fino alla End Line specificata,
    ''' la TaskLine andra ad inserirsi dentro la relativa Task associata (eseguendo una eventuale ottimizzazione)
    ''' </summary>
    ''' <param name="Linea">Permette l'indicazione della Linea da inserire come Attività</param>
    ''' <param name="Style">Tipologia di Colore da attribuire all'attività</param>
    ''' <remarks></remarks>
    Public Sub AddTaskLine(Linea As LineaAttivita, Optional Style As TaskBarStyles = TaskBarStyles.Blue)
        Try
            ' LineeAttivita and LineeAttivitaStile are parallel lists: the style at index i
            ' belongs to the line at index i, and rendering reads it back with IndexTask - 1.
            LineeAttivita.Add(Linea)
            LineeAttivitaStile.Add(Style)
        Catch Err As Exception
            Utility.LogRecord(Err, "PWNET")
        End Try
    End Sub

    ''' <summary>
    ''' Permette di creare l'oggetto GanttChart
    ''' </summary>
    ''' <param name="LoginValue">Parametro di LogIn</param>
    ''' <param name="ID">Id univoco del controllo</param>
    ''' <param name="ParentID">Nome dell'eventuale contenitore del controllo</param>
    ''' <remarks></remarks>
    Public Sub New(LoginValue As TelnoVan.TelnoVan.StrutturaLogin, ID As String, ParentID As String, RunTime As RunTimeTypes)
        Login = LoginValue
        Utility = New TelnoVan.TelnoVan(Login)
        Try
            Attivita = New ListDictionary
            AttivitaStile = New ListDictionary
            LineeAttivita = New ArrayList
            LineeAttivitaStile = New ArrayList
            ElementiTemporali = New ListDictionary
            ElementiTemporalistile = New ListDictionary
            ' An empty Unit leaves the table width to the browser until Width is set.
            ControlWidth = Unit.Empty
            TipoGrafico = ChartTypes.Classic

            ContainerID = ID
            Esecuzione = RunTime
            DefinizioneRighello = 1
            ' The same prefix rule as Gadget applies: ParentID and ID joined by "_" when ParentID
            ' is not blank. This value is used in every client script call.
            If Not ParentID Is Nothing AndAlso ParentID.Trim <> "" Then ControlloID = ParentID + "_" + ID _
            Else ControlloID = ID
        Catch Err As Exception
            Utility.LogRecord(Err, "PWNET")
        End Try
    End Sub

    'Sottoprogrammi
    ''' <summary>
    ''' Esegue il RenderHTML del controllo
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub Gadget_PreRender(sender As Object, e As System.EventArgs) Handles Me.PreRender
        Try
            'Aggiusto alcune funzionalità se necessario
            If TipoGrafico = ChartTypes.Classic Then
                'Imposto una sola riga per le Ruler
                DefinizioneRighello = 1
            End If

            'Creo dapprima la logica di navigazione Attività - Elemento Temporale
            Dim ListaAttivita As New ArrayList
            Dim Attivitas As String = ""
            'Creo la lista delle attività, eventualmente la memorizzo.
            For Each Elemento As String In Attivita.Keys
                ListaAttivita.Add(Elemento)
                Attivitas = Attivitas + Elemento + "#|#"
            Next
            ' This drops the trailing "#|#". For keys A and B, "A#|#B#|#" becomes "A#|#B". With no
            ' tasks the string is empty and Remove throws, so the catch logs the error and no part
            ' of the chart is added.
            Attivitas = Attivitas.Remove(Attivitas.Length - 3, 3)
            'Gestisco la lista di eventuali ElementiTemporali
            Dim ListaElementi As New ArrayList
            Dim ElementiTemporalis As String = ""
            For Each Elemento As String In ElementiTemporali.Keys
                ListaElementi.Add(Elemento)
                ElementiTemporalis = ElementiTemporalis + Elemento + "#|#"
            Next
            ' The same rule applies to time elements: at least one must be added, or Remove throws
            ' and the chart is not rendered.
            ElementiTemporalis = ElementiTemporalis.Remove(ElementiTemporalis.Length - 3, 3)

            'Creo la Tabella che mi andrà a gestirmi la visualizzazione dell'intero cronoprogramma
            Dim TabellaLavoro As New Table()
            TabellaLavoro.ID = ContainerID
            TabellaLavoro.CssClass = "GanttChart"
            TabellaLavoro.CellSpacing = 0
            TabellaLavoro.CellPadding = 0
            TabellaLavoro.Width = ControlWidth

            'Creo la Prima Riga che ha le voci Temporali
            Dim RigaGantt As New TableRow
            Dim ColonnaAttivita As TableCell
            Dim ColondaGantt As New TableHeaderCell
            ColondaGantt.Text = " "
            RigaGantt.Cells.Add(ColondaGantt)
            ' ListDictionary enumerates in insertion order, which matches the order of
            ' ListaElementi used for positions.
            For Each Elemento As Object In ElementiTemporali
                ColondaGantt = New TableHeaderCell
                ColondaGantt.Text = Elemento.value
                ColondaGantt.CssClass = "TimeLine"
                If TipoGrafico = ChartTypes.Rulers Then
                    ColondaGantt.CssClass = "TimeLineRulerLabel"
                    ' The label spans all sub-columns of its time element, so labels stay aligned
                    ' with the ruler rows and task cells below.
                    ColondaGantt.ColumnSpan = DefinizioneRighello
                End If
                RigaGantt.Cells.Add(ColondaGantt)
            Next
            TabellaLavoro.Rows.Add(RigaGantt)

            'Gestisco la linea dei righelli
            If TipoGrafico = ChartTypes.Rulers Then
                RigaGantt = New TableRow
                ColondaGantt = New TableHeaderCell
                ColondaGantt.Text = " "
                RigaGantt.Cells.Add(ColondaGantt)
                ' Assigning the division to an Integer rounds half to even. A RulerDefinition of 4
                ' gives 2, 3 gives 2, 5 gives 2 and 1 gives 0. With a single column no cell
                ' matches, so the marker row holds only empty rulers.
                Dim Centro As Integer = DefinizioneRighello / 2
                For index As Integer = 1 To ElementiTemporali.Count
                    For righello As Int16 = 1 To DefinizioneRighello
                        ColondaGantt = New TableHeaderCell
                        ColondaGantt.Text = ""
                        If righello = Centro Then
                            ColondaGantt.CssClass = "TimeLineRuler"
                        Else
                            ColondaGantt.CssClass = "TimeLineRulerEmpty"
                        End If
                        RigaGantt.Cells.Add(ColondaGantt)
                    Next
                Next
                TabellaLavoro.Rows.Add(RigaGantt)

                RigaGantt = New TableRow
                ColondaGantt = New TableHeaderCell
                ColondaGantt.Text = " "
                RigaGantt.Cells.Add(ColondaGantt)
                For index As Integer = 1 To ElementiTemporali.Count
                    For righello As Int16 = 1 To DefinizioneRighello
                        ColondaGantt = New TableHeaderCell
                        ColondaGantt.Text = ""
                        ColondaGantt.CssClass = "TimeLineRuler"
                        RigaGantt.Cells.Add(ColondaGantt)
                    Next
                Next
                TabellaLavoro.Rows.Add(RigaGantt)
            End If


            'Creo una riga per ogni task Presente
            For Each VoceAttivita As Object In Attivita
                RigaGantt = New TableRow
                ColonnaAttivita = New TableCell
                ColonnaAttivita.CssClass = "Tasks"
                ColonnaAttivita.Text = VoceAttivita.value
                RigaGantt.Cells.Add(ColonnaAttivita)

                For Each Elemento As Object In ElementiTemporali
                    ' Each task row has one label cell plus elements times ruler columns. For
                    ' example, 3 elements with 4 columns give 12 cells.
                    For righello As Integer = 1 To DefinizioneRighello
                        ColonnaAttivita = New TableCell
                        ColonnaAttivita.CssClass = "TaskSpace"
                        ' The task style replaces the default "TaskSpace", and the next line lets
                        ' a time element style override both.
                        If AttivitaStile(VoceAttivita.key) IsNot Nothing Then ColonnaAttivita.CssClass = AttivitaStile(VoceAttivita.key)
                        If ElementiTemporalistile(Elemento.key) IsNot Nothing Then ColonnaAttivita.CssClass = ElementiTemporalistile(Elemento.key)
                        RigaGantt.Cells.Add(ColonnaAttivita)
                    Next
                Next
                TabellaLavoro.Rows.Add(RigaGantt)
            Next

            'Aggiungo le eventuali TaskLine
            'Creo il container principale che contenga tutti gli elementi di visualizzazione del Task Chart
            Controls.Add(TabellaLavoro)

            Dim IndexTask As Integer = 0
            For Each VoceLinea As Object In LineeAttivita
                Dim Linea As LineaAttivita = CType(VoceLinea, GanttChart.LineaAttivita)

                ' Numbering starts at 1, so bar ids end in _1, _2 and so on.
                IndexTask = IndexTask + 1

                Dim DatiTask As New HtmlControls.HtmlGenericControl("DIV")
                DatiTask.ID = ContainerID + "_" + IndexTask.ToString
                DatiTask.Attributes.Add("Class", "TaskLine")

                'Calcolo la posizioni di dove inserire (prevedendo a breve possibilita di alterazioni)
                Dim StartDefinition As Int16 = 1
                Dim EndDefinition As Int16 = 1
                ' Values of 0 or below are treated as 1, so the bar always starts and ends on a
                ' valid sub-column.
                If Linea.StartDefinition > 1 Then StartDefinition = Linea.StartDefinition
                If Linea.EndDefinition > 1 Then EndDefinition = Linea.EndDefinition
                ' Position has the form task-start-end-startDef-endDef, using zero based indices
                ' in insertion order, the same order as the rows and header columns. A task at
                ' index 2 running from element 0 to element 3 gives "2-0-3-1-1". A code that was
                ' never added yields -1.
                Dim Posizione As String = ListaAttivita.IndexOf(Linea.CodeTask).ToString + "-" + ListaElementi.IndexOf(Linea.CodeTimeLineStart).ToString + "-" + ListaElementi.IndexOf(Linea.CodeTimeLineEnd).ToString + "-" + StartDefinition.ToString + "-" + EndDefinition.ToString
                DatiTask.Attributes.Add("Position", Posizione)
                DatiTask.Attributes.Add("Code", Linea.CodeLine)
                If Not Linea.OnChange Is Nothing AndAlso Linea.OnChange.Trim <> "" Then DatiTask.Attributes.Add("ChangeAction", Linea.OnChange)
                If Not Linea.Description Is Nothing AndAlso Linea.Description.Trim <> "" Then DatiTask.Attributes.Add("Title", Linea.Description)
                Dim BarraProgresso As HtmlControls.HtmlGenericControl = Nothing
                If Linea.Progress > 0 Then
                    ' Attributes.Add replaces any Description title. Without a description the
                    ' tooltip starts with a newline.
                    DatiTask.Attributes.Add("Title", DatiTask.Attributes("Title") + Environment.NewLine + "Completed at " + Linea.Progress.ToString + "%")
                    BarraProgresso = New HtmlControls.HtmlGenericControl("DIV")
                    BarraProgresso.Attributes.Add("Class", "TaskLineProgress")
                    ' The width is a percentage of the mover cell. The value is used as given,
                    ' with no cap at 100.
                    BarraProgresso.Style.Add("Width", Linea.Progress.ToString + "%")
                End If
                Dim TabellaTask As New Table
                TabellaTask.CellSpacing = 0
                TabellaTask.CellPadding = 0
                TabellaTask.Width = Unit.Percentage(100)
                TabellaTask.Height = Unit.Percentage(100)

                Dim RigaTaskLine As New TableRow
                Dim ColonnaTaskLine As New TableCell
                ColonnaTaskLine.CssClass = "TaskLineHandle"
                ' Each handle passes the task and time element keys joined by "#|#", plus the
                ' ruler count, to the client function. Keys must therefore not contain "#|#" or a
                ' single quote.
                ColonnaTaskLine.Attributes.Add("OnMouseDown", "GanttChartResizeTaskLine('" + ControlloID + "','" + ControlloID + "_" + IndexTask.ToString + "','Left','" + Attivitas + "','" + ElementiTemporalis + "'," + DefinizioneRighello.ToString + ",event);")
                RigaTaskLine.Cells.Add(ColonnaTaskLine)
                ColonnaTaskLine = New TableCell
                ' The CSS class is built from the enum name, so Yellow gives
                ' "TaskLineYellowMover". A new TaskBarStyles member needs a matching style.
                ColonnaTaskLine.CssClass = "TaskLine" + LineeAttivitaStile.Item(IndexTask - 1).ToString + "Mover"
                ColonnaTaskLine.Attributes.Add("OnMouseDown", "GanttChartResizeTaskLine('" + ControlloID + "','" + ControlloID + "_" + IndexTask.ToString + "','Move','" + Attivitas + "','" + ElementiTemporalis + "'," + DefinizioneRighello.ToString + ",event);")
                If Not BarraProgresso Is Nothing Then ColonnaTaskLine.Controls.Add(BarraProgresso)
                RigaTaskLine.Cells.Add(ColonnaTaskLine)
                ColonnaTaskLine = New TableCell
                ColonnaTaskLine.CssClass = "TaskLineHandle"
                ColonnaTaskLine.Attributes.Add("OnMouseDown", "GanttChartResizeTaskLine('" + ControlloID + "','" + ControlloID + "_" + IndexTask.ToString + "','Right','" + Attivitas + "','" + ElementiTemporalis + "'," + DefinizioneRighello.ToString + ",event);")
                RigaTaskLine.Cells.Add(ColonnaTaskLine)
                TabellaTask.Rows.Add(RigaTaskLine)
                DatiTask.Controls.Add(TabellaTask)

                Controls.Add(DatiTask)

                Dim Script As New HtmlControls.HtmlGenericControl("SCRIPT")
                ' On a full postback the drawing waits for Prototype's dom:loaded event. In Ajax
                ' mode the page is already loaded when the script arrives, so it is called at
                ' once.
                If Esecuzione = RunTimeTypes.PostBack Then
                    Script.InnerHtml = "document.observe('dom:loaded', function(){"
                    Script.InnerHtml += "GanttChartDraw('" + ControlloID + "','" + ControlloID + "_" + IndexTask.ToString + "','" + TipoGrafico.ToString + "'," + DefinizioneRighello.ToString + ");});"
                ElseIf Esecuzione = RunTimeTypes.Ajax Then
                    Script.InnerHtml = "GanttChartDraw('" + ControlloID + "','" + ControlloID + "_" + IndexTask.ToString + "','" + TipoGrafico.ToString + "'," + DefinizioneRighello.ToString + ");"
                End If
                ' One script block is emitted per task bar, after that bar's DIV, so the element
                ' exists when the script runs.
                Controls.Add(Script)
            Next
        Catch Err As Exception
            Utility.LogRecord(Err, "PWNET")
        End Try
    End Sub
End Class
#End Region

#Region "Icon"
''' <summary>
''' Oggetto che permette all'interno della toolbar di inserire icone la cui funzione viene sviluppata utilizzando l'oggetto TabControl
''' </summary>
''' <remarks></remarks>
Public Class Icon
    Inherits Control
    Private Utility As TelnoVan.TelnoVan
    Private Login As TelnoVan.TelnoVan.StrutturaLogin
    Private Controllo As HtmlControls.HtmlGenericControl

    ''' <summary>
    ''' Inizializza l'oggetto Icon
    ''' </summary>
    ''' <param name="LoginValue">Parametro di Login</param>
    ''' <param name="Text">Didascalia da associare all'Icona</param>
    ''' <param name="Icon">Tipologia di icona, fare riferimento ad una icona disponibile nell'oggetto IconList</param>
    ''' <param name="JavaScript">Funzione da eseguire alla pressione dell'Icona</param>
    ''' <remarks></remarks>
    Public Sub New(LoginValue As TelnoVan.TelnoVan.StrutturaLogin, Text As String, JavaScript As String, Optional Icon As String = "FolderBlue")
        ' All markup is built here, and PreRender only attaches it. Changes to properties after
        ' construction therefore have no effect.
        Login = LoginValue
        Utility = New TelnoVan.TelnoVan(Login)
        Try
            'Creo l'icona 
            Dim Immagine As New HtmlControls.HtmlGenericControl("DIV")
            ' The Icon name is added as a second class after IconDiv, so it must be a class
            ' defined in the stylesheet.
            Immagine.Attributes.Add("Class", "IconDiv " + Icon)
            Immagine.InnerHtml = "&nbsp;"
            Dim Etichetta As New HtmlControls.HtmlGenericControl("DIV")
            Etichetta.Attributes.Add("Class", "Text")
            ' InnerHtml is not encoded, so the text is rendered as markup.
            Etichetta.InnerHtml = Text
            Controllo = New HtmlControls.HtmlGenericControl("DIV")
            Controllo.Attributes.Add("Class", "Icon")
            Controllo.Controls.Add(Immagine)
            Controllo.Controls.Add(Etichetta)
            Controllo.Attributes.Add("OnClick", JavaScript)
        Catch Err As Exception
            Utility.LogRecord(Err, "PWNET")
        End Try
    End Sub
    ''' <summary>
    ''' Esegue il renderHTML dell'Icon
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub Icon_PreRender(sender As Object, e As System.EventArgs) Handles Me.PreRender
        ' Controllo is added during PreRender, after the page has finished adding controls.
        Controls.Add(Controllo)
    End Sub
End Class
#End Region

#Region "Icon Widget"
''' <summary>
''' Oggetto che permette all'interno della toolbar di inserire un Widget
''' </summary>
''' <remarks></remarks>
Public Class IconWidget
    Inherits Control
    Public Enum TipoWidget
        Istogramma = 1
        Linee = 2
        Torta = 3
        Tabella = 4
    End Enum
    Private Utility As TelnoVan.TelnoVan
    Private Login As TelnoVan.TelnoVan.StrutturaLogin
    Private Controllo As HtmlControls.HtmlGenericControl

    ''' <summary>
    ''' Inizializza l'oggetto Icon
    ''' </summary>
    ''' <param name="LoginValue">Parametro di Login</param>
    ''' <param name="Text">Didascalia da associare all'Icona</param>
    ''' <param name="JavaScript">Funzione da eseguire alla pressione dell'Icona</param>
    ''' <remarks></remarks>
    Public Sub New(LoginValue As TelnoVan.TelnoVan.StrutturaLogin, Text As String, JavaScript As String, TipoWidget As TipoWidget)
        Login = LoginValue
        Utility = New TelnoVan.TelnoVan(Login)
        Try
            'Creo l'icona 
            Controllo = New HtmlControls.HtmlGenericControl("DIV")
            Dim Immagine As New HtmlControls.HtmlGenericControl("Div")
            ' The class name equals the enum member name. A value outside the enum leaves the DIV
            ' without a class.
            Select Case TipoWidget
                Case IconWidget.TipoWidget.Istogramma
                    Immagine.Attributes.Add("class", "Istogramma")
                Case IconWidget.TipoWidget.Torta
                    Immagine.Attributes.Add("class", "Torta")
                Case IconWidget.TipoWidget.Linee
                    Immagine.Attributes.Add("class", "Linee")
                Case IconWidget.TipoWidget.Tabella
                    Immagine.Attributes.Add("class", "Tabella")
            End Select

            Dim Tabella As New Table
            Tabella.CssClass = "TabellaWidget"
            Dim Riga As New TableRow
            Dim Colonna As New TableCell
            Colonna.Text = Text

            Riga.Cells.Add(Colonna)
            Tabella.Rows.Add(Riga)

            Immagine.Controls.Add(Tabella)
            Controllo.Controls.Add(Immagine)
            ' The outer DIV carries the click handler, so a click anywhere on the tile runs the
            ' script.
            Controllo.Attributes.Add("Class", "IconWidget")
            Controllo.Attributes.Add("OnClick", JavaScript)
        Catch Err As Exception
            Utility.LogRecord(Err, "PWNET")
        End Try
    End Sub
    ''' <summary>
    ''' Esegue il renderHTML dell'Icon Widget
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub Icon_PreRender(sender As Object, e As System.EventArgs) Handles Me.PreRender
        Controls.Add(Controllo)
    End Sub
End Class
#End Region
