' Builds a web control that turns series, category and threshold data into an XML string for a
' client-side chart and emits the script that renders it. The settings are held in private fields
' behind properties, and the constructor gives them defaults. On PreRender, ValidationData checks
' the data against the chosen chart type. The graph-level attributes are then written, and the
' CategoriesToXML, SerieToXML or SerieMultipleToXML, CombinedSeriesToXML and ThresholdToXML
' helpers each append their part in that order to one shared string. Finally SceltaGraficoFlash
' picks the chart file from the type, style and 3D flag, and a DIV and a SCRIPT element are added
' as children.
Imports System.Drawing
Imports System.Security
Imports System.Web
Imports System.Web.UI

''' <summary>
''' The constructor needs a login value plus an ID and an optional parent ID. No output is produced
''' until the PreRender handler runs.
''' </summary>
Public Class Chart
    Inherits Control

#Region "Attributes"
    ''' <summary>
    ''' Created in the constructor from Login. Each catch block in this class passes its exception
    ''' to Utility.LogRecord instead of rethrowing it.
    ''' </summary>
    Private Utility As TelnoVan.TelnoVan
    Private Login As TelnoVan.TelnoVan.StrutturaLogin
    '------------------------
    Private ElencoSerie As ArrayList
    ''' <summary>
    ''' Flat list of Serie values, one per category, used only for the combined chart type.
    ''' ValidationData requires it to have as many items as the first inner list of the series.
    ''' </summary>
    Private SerieCombinata As ArrayList
    ''' <summary>
    ''' Holds Categoria values. They are read only for the multi-series, stacked and combined types,
    ''' never for the single-series type.
    ''' </summary>
    Private Categorie As ArrayList
    Private TipoGrafico As TipologiaGrafico
    Private StileGrafico As ComposizioneGrafico
    Private SeparatoreDecimale As String
    Private SeparatoreMigliaia As String
    ''' <summary>
    ''' Holds Soglia values. If it is Nothing or empty, no trendlines block is written.
    ''' </summary>
    Private LineeDiSoglia As ArrayList
    Private NomiRuotati As Boolean
    Private NomiRipetibili As Boolean
    Private SuffissoNumero As String
    Private PrefissoNumero As String
    Private Stile3D As Boolean
    ''' <summary>
    ''' Used for the client-side chart id (ControlloID &amp; "-Chart") and for the render target
    ''' (ControlloID &amp; "-Container").
    ''' </summary>
    Private ControlloID As String
    ''' <summary>
    ''' The ID given to the DIV that the script renders into. For ID "c1" it is "c1-Container",
    ''' whatever the parent ID.
    ''' </summary>
    Private ContainerID As String
    Private Larghezza As Short
    Private Altezza As Short
    Private TitoloGrafico As String
    Private TitoloAsseX As String
    Private TitoloAsseY As String
    Private VisualizzaValori As Boolean
    Private VisualizzaNomi As Boolean
    Private PrecisioneDecimale As Short
    Private SfondoGrafico As Color
    Private TrasparenzaSfondo As Short
#End Region


#Region "Properties"
    'Repeatable names series (TRUE: repeatable | FALSE: do not repeat (set blank))
    Public Property RepeatableNames() As Boolean
        Get
            ' When True, CategoriesToXML and SerieToXML add showNames='0' to an item whose name
            ' differs from the item before it. A run of equal names gets the attribute only on its
            ' first item.
            Return NomiRipetibili
        End Get
        Set(value As Boolean)
            NomiRipetibili = value
        End Set
    End Property
    'Alpha background (def: 0)
    Public Property AlphaBackGround() As Short
        Get
            Return TrasparenzaSfondo
        End Get
        Set(value As Short)
            ' Clamps the value into 0..100 before storing it. For example, 150 is stored as 100
            ' and -5 as 0.
            If value < 0 Then
                value = 0
            End If
            If value > 100 Then
                value = 100
            End If

            ' Always written as the bgAlpha attribute of the graph node, even when it is 0.
            TrasparenzaSfondo = value
        End Set
    End Property
    'Horizontal name rotation on X axis (TRUE: rotated | FALSE: horizontal)
    Public Property RotateNames() As Boolean
        Get
            Return NomiRuotati
        End Get
        Set(value As Boolean)
            NomiRuotati = value
        End Set
    End Property
    'Threshold lines list
    Public Property Threshold() As ArrayList
        Get
            ' Returns the same ArrayList the field holds, so a caller that adds Soglia items to it
            ' changes the chart directly.
            Return LineeDiSoglia
        End Get
        Set(value As ArrayList)
            ' Setting Nothing is allowed; PreRender then skips the trendlines block.
            LineeDiSoglia = value
        End Set
    End Property
    'Number prefix (def: blank)
    Public Property NumberPrefix() As String
        Get
            ' Nothing omits the numberPrefix attribute. An empty string, which is the default,
            ' still writes numberPrefix=''.
            Return PrefissoNumero
        End Get
        Set(value As String)
            PrefissoNumero = value
        End Set
    End Property
    'Number suffix (def: blank)
    Public Property NumberSuffix() As String
        Get
            Return SuffissoNumero
        End Get
        Set(value As String)
            SuffissoNumero = value
        End Set
    End Property
    'Background Color
    Public Property BackGroundChart() As Color
        Get
            ' Color.Transparent, the default, means no bgcolor attribute is written. The check
            ' uses Color.Equals, so another color with zero alpha still writes bgcolor.
            Return SfondoGrafico
        End Get
        Set(value As Color)
            SfondoGrafico = value
        End Set
    End Property
    'Decimal precision (def: 0)
    Public Property DecimalPrecision() As Short
        Get
            Return PrecisioneDecimale
        End Get
        Set(value As Short)
            ' No range check is made here; the value is written as it is into the decimalPrecision
            ' attribute.
            PrecisioneDecimale = value
        End Set
    End Property
    'Show all names (TRUE: show | FALSE: hide) (def: TRUE)
    Public Property ShowNames() As Boolean
        Get
            Return VisualizzaNomi
        End Get
        Set(value As Boolean)
            ' Controls the showNames attribute of the graph node. It is separate from the per-item
            ' showNames='0' that RepeatableNames adds.
            VisualizzaNomi = value
        End Set
    End Property
    'Show all values (TRUE: show | FALSE: hide) (def: TRUE)
    Public Property ShowValues() As Boolean
        Get
            Return VisualizzaValori
        End Get
        Set(value As Boolean)
            VisualizzaValori = value
        End Set
    End Property
    'Title Y axis (def: Blank)
    Public Property CaptionYAxis() As String
        Get
            Return TitoloAsseY
        End Get
        Set(value As String)
            ' Nothing, the default, leaves out yAxisName. An empty string writes an empty
            ' attribute instead.
            TitoloAsseY = value
        End Set
    End Property
    'Title X axis (def: Blank)
    Public Property CaptionXAxis() As String
        Get
            Return TitoloAsseX
        End Get
        Set(value As String)
            TitoloAsseX = value
        End Set
    End Property
    'Title (def: Blank)
    Public Property Caption() As String
        Get
            Return TitoloGrafico
        End Get
        Set(value As String)
            ' Escaped with SecurityElement.Escape before it goes into the caption attribute.
            ' Nothing leaves the attribute out.
            TitoloGrafico = value
        End Set
    End Property
    'Height (def: 100)
    Public Property Height() As Short
        Get
            Return Altezza
        End Get
        Set(value As Short)
            ' Not checked; it is passed as text to the chart constructor in the script, as is
            ' Width.
            Altezza = value
        End Set
    End Property
    'Width (def: 100)
    Public Property Width() As Short
        Get
            Return Larghezza
        End Get
        Set(value As Short)
            Larghezza = value
        End Set
    End Property
    '3D Style (TRUE: 3D | FALSE: 2D) (def: FALSE)
    Public Property [Style3D]() As Boolean
        Get
            Return Stile3D
        End Get
        Set(value As Boolean)
            Stile3D = value
        End Set
    End Property
    'Thousand separator
    Public Property ThousandSeparator() As String
        Get
            Return SeparatoreMigliaia
        End Get
        Set(value As String)
            ' Escaped and written as thousandSeparator; Nothing leaves it out. The numbers
            ' themselves are always written with '.' as the decimal point.
            SeparatoreMigliaia = value
        End Set
    End Property
    'Decimal separator
    Public Property DecimalSeparator() As String
        Get
            Return SeparatoreDecimale
        End Get
        Set(value As String)
            SeparatoreDecimale = value
        End Set
    End Property
    'Tipologia del grafico (def: SerieSingola)
    Public Property CharType() As TipologiaGrafico
        Get
            Return TipoGrafico
        End Get
        Set(ByVal value As TipologiaGrafico)
            ' Together with ChartStyle and Style3D, this decides the chart file, which helpers
            ' build the XML and which checks ValidationData runs.
            TipoGrafico = value
        End Set
    End Property
    'Stile del grafico (def: Istogramma)
    Public Property ChartStyle() As ComposizioneGrafico
        Get
            Return StileGrafico
        End Get
        Set(ByVal value As ComposizioneGrafico)
            StileGrafico = value
        End Set
    End Property
    'Elenco delle serie di dati del grafico (es: {{serie 1},{serie 2} ... {serie n}}, valore=Serie) 
    Public Property Series() As ArrayList
        Get
            ' Each item must itself be an ArrayList of Serie. The single-series type requires
            ' exactly one such list.
            Return ElencoSerie
        End Get
        Set(ByVal value As ArrayList)
            ' Setting Nothing makes ValidationData fail for every chart type, so nothing is
            ' rendered.
            ElencoSerie = value
        End Set
    End Property
    'Categorie del grafico (es: {categoria 1,categoria 2 ... categoria n}, valore=Categoria) 
    Public Property Categories() As ArrayList
        Get
            Return Categorie
        End Get
        Set(ByVal value As ArrayList)
            ' Items must be Categoria values; the For Each in CategoriesToXML converts each item
            ' to that structure.
            Categorie = value
        End Set
    End Property
    'Elenco delle serie di dati combinate (es: {{serie 1},{serie 2} ... {serie n}}, valore=Serie->String) 
    Public Property CombinedSeries() As ArrayList
        Get
            Return SerieCombinata
        End Get
        Set(ByVal value As ArrayList)
            ' Items must be Serie values. The name and color of the first item label the whole
            ' combined dataset.
            SerieCombinata = value
        End Set
    End Property
#End Region


#Region "Enumarations"
    ''' <summary>
    ''' Selects the data layout. The single type uses one list of named points, while the others
    ''' share a categories block and write one dataset per inner series list.
    ''' </summary>
    Public Enum TipologiaGrafico
        SerieSingola = 0                                            'Mono serie
        SerieConfronti = 1                                          'Multi serie a confronto
        SerieComulativa = 2                                         'Multi serie di incremento
        ''' <summary>
        ''' Writes the extra dataset with parentYAxis='S', which is only supported with the column
        ''' style.
        ''' </summary>
        SerieCombinata = 3                                          'Serie combinata (3D con due assi indipendenti)
    End Enum
    ''' <summary>
    ''' Pie and doughnut are accepted only with the single-series type; SceltaGraficoFlash throws
    ''' for them with any other type.
    ''' </summary>
    Public Enum ComposizioneGrafico
        Istogramma = 0                                              'Istogramma (colonne)
        Torta = 1                                                   'Grafico a torta
        Linea = 2                                                   'Grafico a linea
        Ciambella = 3                                               'Grafico a ciambella
        Barre = 4                                                   'Grafico a barre
        Area = 5                                                    'Grafico ad area
    End Enum
    ''' <summary>
    ''' One data point. In the multi-series types only Valore is written per point, while Nome and
    ''' Colore of the first point name and color the whole dataset.
    ''' </summary>
    Public Structure Serie
        Public Nome As String
        Public Valore As Double
        Public Colore As Color
    End Structure
    ''' <summary>
    ''' One trend line. Valore is written as startValue, Colore as a six-digit hex color and Nome,
    ''' escaped, as displayValue.
    ''' </summary>
    Public Structure Soglia
        Public Valore As Double
        Public Colore As Color
        Public Nome As String
    End Structure
    ''' <summary>
    ''' Nome becomes the category name. Descrizione is written as hoverText only when it is not
    ''' blank.
    ''' </summary>
    Public Structure Categoria
        Public Nome As String
        Public Descrizione As String
    End Structure
#End Region


#Region "Constructors"
    'Costruttore di default
    Public Sub New(ByVal LoginValue As TelnoVan.TelnoVan.StrutturaLogin, ByVal ID As String, ByVal ParentID As String)
        Login = LoginValue
        ' Created outside the Try, so a failure here is not caught by the logging below.
        Utility = New TelnoVan.TelnoVan(Login)

        Try
            'Istanziazione delle ArrayList
            ContainerID = ID & "-Container"
            ' A blank or Nothing ParentID leaves ControlloID equal to ID. Otherwise ID "c1" with
            ' ParentID "p" gives "p_c1".
            If Not ParentID Is Nothing AndAlso ParentID.Trim <> "" Then
                ControlloID = ParentID & "_" & ID
            Else
                ControlloID = ID
            End If
            ' The lists start empty, not as Nothing, so callers can add to the Series, Categories
            ' and CombinedSeries getters right away.
            ElencoSerie = New ArrayList
            Categorie = New ArrayList
            SerieCombinata = New ArrayList

            'Imposta i valori di default
            StileGrafico = ComposizioneGrafico.Istogramma
            Stile3D = False
            LineeDiSoglia = New ArrayList
            Larghezza = 100
            Altezza = 100
            TitoloGrafico = Nothing
            TitoloAsseX = Nothing
            TitoloAsseY = Nothing
            VisualizzaValori = True
            VisualizzaNomi = True
            PrecisioneDecimale = 0
            ' Keeping this default makes PreRender leave out bgcolor.
            SfondoGrafico = Color.Transparent
            TipoGrafico = TipologiaGrafico.SerieSingola
            ' Defaults to comma decimals and dot thousands. These only fill the graph attributes;
            ' values are always sent with '.'.
            SeparatoreDecimale = ","
            SeparatoreMigliaia = "."
            SuffissoNumero = ""
            PrefissoNumero = ""
            NomiRuotati = False
            NomiRipetibili = False
            TrasparenzaSfondo = 0
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
        End Try
    End Sub
#End Region


#Region "Private Methods"
    'Con questa funzione si sceglie il grafico da visualizzare
    Private Function SceltaGraficoFlash() As String
        Try
            ' Starts empty, so a TipoGrafico value outside the four known cases returns "".
            SceltaGraficoFlash = ""

            ' The 3D flag changes only the column, pie and combined choices. The other styles map
            ' to the same files as in 2D.
            If Stile3D Then
                'ChartTyp = Mono Serie
                If TipoGrafico = TipologiaGrafico.SerieSingola Then
                    'Sceglie il tipo di chart in base allo stile
                    Select Case StileGrafico
                        Case ComposizioneGrafico.Istogramma
                            SceltaGraficoFlash = "FCF_Column3D.swf"
                        Case ComposizioneGrafico.Linea
                            ' The single-series line uses this same file in the 3D branch and in
                            ' the 2D branch.
                            SceltaGraficoFlash = "FCF_Line.swf"
                        Case ComposizioneGrafico.Torta
                            SceltaGraficoFlash = "FCF_Pie3D.swf"
                        Case ComposizioneGrafico.Ciambella
                            SceltaGraficoFlash = "FCF_Doughnut2D.swf"
                        Case ComposizioneGrafico.Barre
                            SceltaGraficoFlash = "FCF_Bar2D.swf"
                        Case ComposizioneGrafico.Area
                            SceltaGraficoFlash = "FCF_Area2D.swf"
                    End Select
                    'ChartType = Comulative
                ElseIf TipoGrafico = TipologiaGrafico.SerieComulativa Then    'ChartType = Stacked
                    'Sceglie il tipo di chart in base allo stile
                    Select Case StileGrafico
                        Case ComposizioneGrafico.Istogramma
                            SceltaGraficoFlash = "FCF_StackedColumn3D.swf"
                        Case ComposizioneGrafico.Linea
                            ' Combinations the chart files do not support throw here. The Catch
                            ' below logs them and returns Nothing instead of a file name.
                            Throw New Exception("Cannot make line chart for stacked type.")
                        Case ComposizioneGrafico.Torta
                            Throw New Exception("Cannot make pie chart for stacked type.")
                        Case ComposizioneGrafico.Ciambella
                            Throw New Exception("Cannot make doughnut chart for stacked type.")
                        Case ComposizioneGrafico.Barre
                            SceltaGraficoFlash = "FCF_StackedBar2D.swf"
                        Case ComposizioneGrafico.Area
                            SceltaGraficoFlash = "FCF_StackedArea2D.swf"
                    End Select
                    'ChartType = Multi
                ElseIf TipoGrafico = TipologiaGrafico.SerieConfronti Then
                    'Sceglie il tipo di chart in base allo stile
                    Select Case StileGrafico
                        Case ComposizioneGrafico.Istogramma
                            SceltaGraficoFlash = "FCF_MSColumn3D.swf"
                        Case ComposizioneGrafico.Linea
                            SceltaGraficoFlash = "FCF_MSLine.swf"
                        Case ComposizioneGrafico.Torta
                            Throw New Exception("Cannot make pie chart for multiseries type.")
                        Case ComposizioneGrafico.Ciambella
                            Throw New Exception("Cannot make doughnut chart for multiseries type.")
                        Case ComposizioneGrafico.Barre
                            SceltaGraficoFlash = "FCF_MSBar2D.swf"
                        Case ComposizioneGrafico.Area
                            SceltaGraficoFlash = "FCF_MSArea2D.swf"
                    End Select
                    'ChartType = Combined
                ElseIf TipoGrafico = TipologiaGrafico.SerieCombinata Then
                    'Sceglie il tipo di chart in base allo stile
                    Select Case StileGrafico
                        Case ComposizioneGrafico.Istogramma
                            ' The only combined combination accepted is column. With Stile3D True
                            ' it picks the 3D column file with a line on a second axis.
                            SceltaGraficoFlash = "FCF_MSColumn3DLineDY.swf"
                        Case ComposizioneGrafico.Linea
                            Throw New Exception("Cannot make line chart for combined type.")
                        Case ComposizioneGrafico.Torta
                            Throw New Exception("Cannot make pie chart for combined type.")
                        Case ComposizioneGrafico.Ciambella
                            Throw New Exception("Cannot make doughnut chart for combined type.")
                        Case ComposizioneGrafico.Barre
                            Throw New Exception("Cannot make bar chart for combined type.")
                        Case ComposizioneGrafico.Area
                            Throw New Exception("Cannot make area chart for combined type.")
                    End Select
                End If
            Else
                'ChartTyp = Mono Serie
                If TipoGrafico = TipologiaGrafico.SerieSingola Then
                    'Sceglie il tipo di chart in base allo stile
                    Select Case StileGrafico
                        Case ComposizioneGrafico.Istogramma
                            SceltaGraficoFlash = "FCF_Column2D.swf"
                        Case ComposizioneGrafico.Linea
                            ' Example for 2D: SerieSingola with Linea gives FCF_Line.swf, and
                            ' SerieConfronti with Linea gives FCF_MSLine.swf.
                            SceltaGraficoFlash = "FCF_Line.swf"
                        Case ComposizioneGrafico.Torta
                            SceltaGraficoFlash = "FCF_Pie2D.swf"
                        Case ComposizioneGrafico.Ciambella
                            SceltaGraficoFlash = "FCF_Doughnut2D.swf"
                        Case ComposizioneGrafico.Barre
                            SceltaGraficoFlash = "FCF_Bar2D.swf"
                        Case ComposizioneGrafico.Area
                            SceltaGraficoFlash = "FCF_Area2D.swf"
                    End Select
                    'ChartType = Comulative
                ElseIf TipoGrafico = TipologiaGrafico.SerieComulativa Then    'ChartType = Stacked
                    'Sceglie il tipo di chart in base allo stile
                    Select Case StileGrafico
                        Case ComposizioneGrafico.Istogramma
                            SceltaGraficoFlash = "FCF_StackedColumn2D.swf"
                        Case ComposizioneGrafico.Linea
                            Throw New Exception("Cannot make line chart for stacked type.")
                        Case ComposizioneGrafico.Torta
                            Throw New Exception("Cannot make pie chart for stacked type.")
                        Case ComposizioneGrafico.Ciambella
                            Throw New Exception("Cannot make doughnut chart for stacked type.")
                        Case ComposizioneGrafico.Barre
                            SceltaGraficoFlash = "FCF_StackedBar2D.swf"
                        Case ComposizioneGrafico.Area
                            SceltaGraficoFlash = "FCF_StackedArea2D.swf"
                    End Select
                    'ChartType = Multi
                ElseIf TipoGrafico = TipologiaGrafico.SerieConfronti Then
                    'Sceglie il tipo di chart in base allo stile
                    Select Case StileGrafico
                        Case ComposizioneGrafico.Istogramma
                            SceltaGraficoFlash = "FCF_MSColumn2D.swf"
                        Case ComposizioneGrafico.Linea
                            SceltaGraficoFlash = "FCF_MSLine.swf"
                        Case ComposizioneGrafico.Torta
                            Throw New Exception("Cannot make pie chart for multiseries type.")
                        Case ComposizioneGrafico.Ciambella
                            Throw New Exception("Cannot make doughnut chart for multiseries type.")
                        Case ComposizioneGrafico.Barre
                            SceltaGraficoFlash = "FCF_MSBar2D.swf"
                        Case ComposizioneGrafico.Area
                            SceltaGraficoFlash = "FCF_MSArea2D.swf"
                    End Select
                    'ChartType = Combined
                ElseIf TipoGrafico = TipologiaGrafico.SerieCombinata Then
                    'Sceglie il tipo di chart in base allo stile
                    Select Case StileGrafico
                        Case ComposizioneGrafico.Istogramma
                            SceltaGraficoFlash = "FCF_MSColumn2DLineDY.swf"
                        Case ComposizioneGrafico.Linea
                            Throw New Exception("Cannot make line chart for combined type.")
                        Case ComposizioneGrafico.Torta
                            Throw New Exception("Cannot make pie chart for combined type.")
                        Case ComposizioneGrafico.Ciambella
                            Throw New Exception("Cannot make doughnut chart for combined type.")
                        Case ComposizioneGrafico.Barre
                            Throw New Exception("Cannot make bar chart for combined type.")
                        Case ComposizioneGrafico.Area
                            Throw New Exception("Cannot make area chart for combined type.")
                    End Select
                End If
            End If

        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            ' Nothing signals an unsupported combination to PreRender, which still builds the
            ' script with an empty file name after encoding.
            SceltaGraficoFlash = Nothing
        End Try

        ' The function name serves as the local result, so this returns whatever the branches
        ' above assigned.
        Return SceltaGraficoFlash
    End Function
    'Converte l'array di categorie in XML
    Private Sub CategoriesToXML(ByRef XML As String)
        ' XML is passed ByRef because strings are immutable. Appending in place is what lets
        ' PreRender's string grow across the helpers.
        Try
            XML &= "<categories> "

            Dim NomeAttuale As String = ""
            For Each Categoria As Categoria In Categorie
                'Imposta i valori nel nodo SET della categoria corrente
                XML &= "<category "
                ' Concatenating with "" turns a Nothing name into an empty string before escaping.
                XML &= "name='" & SecurityElement.Escape(Categoria.Nome & "") & "' "
                ' A Nothing or blank description writes no hoverText at all.
                If Not Categoria.Descrizione Is Nothing AndAlso Categoria.Descrizione.Trim <> "" Then
                    XML &= "hoverText='" & SecurityElement.Escape(Categoria.Descrizione) & "' "
                End If
                ' NomeAttuale remembers the previous category name. For the names A, A, B with
                ' RepeatableNames True, only the first A and the B get showNames='0'.
                If NomeAttuale <> (Categoria.Nome & "") Then
                    NomeAttuale = Categoria.Nome & ""
                    'Se i nomi sono ripetibili allora non va visualizzato il diritto
                    If NomiRipetibili Then
                        XML &= "showNames='0' "
                    End If
                End If
                XML &= "/> "
            Next

            ' If an item throws, the Catch logs it and this closing tag is not written. PreRender
            ' still appends the rest of the XML.
            XML &= "</categories> "
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
        End Try
    End Sub
    'Converte l'array delle serie in XML in singola serie
    Private Sub SerieToXML(ByRef XML As String)
        Try
            ' Only the first inner list is read. ValidationData has already required exactly one
            ' list for this type.
            Dim Serie As ArrayList = ElencoSerie.Item(0)
            Dim NomeAttuale As String = ""
            For Each Oggetto As Serie In Serie
                'Imposta i valori nel nodo SET della categoria corrente
                XML &= "<set "
                XML &= "name='" & SecurityElement.Escape(Oggetto.Nome & "") & "' "
                ' Double.ToString follows the current culture. Replacing ',' with '.' makes 1234.5
                ' under a comma culture become "1234.5"; the default format has no group
                ' separators to mix up.
                XML &= "value='" & Oggetto.Valore.ToString.Replace(",", ".") & "' "
                ' ToArgb in hex gives AARRGGBB, and Remove(0, 2) drops the alpha digits. For
                ' example, Color.Red gives ffff0000, which becomes ff0000. "x8" keeps leading
                ' zeros, so this lines up for any alpha.
                XML &= "color='" & Oggetto.Colore.ToArgb.ToString("x8").Remove(0, 2) & "' "
                ' Same previous-name check as in CategoriesToXML, applied to the point names.
                If NomeAttuale <> Oggetto.Nome Then
                    NomeAttuale = Oggetto.Nome
                    'Se i nomi sono ripetibili allora non va visualizzato il diritto
                    If NomiRipetibili Then
                        XML &= "showNames='0' "
                    End If
                End If
                XML &= "/> "
            Next

        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
        End Try
    End Sub
    'Converte l'array delle serie in XML in serie multiple
    Private Sub SerieMultipleToXML(ByRef XML As String)
        Try
            ' Writes one dataset per inner list, in list order. The points of each list are
            ' expected to line up with the categories by position.
            For Conta As Integer = 0 To ElencoSerie.Count - 1
                ' Reads the name and color from item 0, so an empty inner list throws here. The
                ' exception is logged and the XML keeps whatever was already appended.
                XML += "<dataset seriesName='" + SecurityElement.Escape(CType(ElencoSerie(Conta)(0), Chart.Serie).Nome & "") + "' color='" + CType(ElencoSerie(Conta)(0), Chart.Serie).Colore.ToArgb.ToString("x8").Remove(0, 2) + "'> "
                Dim Serie As ArrayList = ElencoSerie.Item(Conta)
                For Each Oggetto As Serie In Serie
                    'Imposta i valori nel nodo SET della categoria corrente
                    XML &= "<set value='" & Oggetto.Valore.ToString.Replace(",", ".") & "'/> "
                Next
                ' Points carry only value; names come from the categories block written earlier.
                XML &= "</dataset> "
            Next

        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
        End Try
    End Sub
    'Converte l'array delle linee soglia in XML
    Private Sub ThresholdToXML(ByRef XML As String)
        Try
            XML &= "<trendlines> "

            'Cicla tutte le linee disponibili
            For Each LineaSoglia As Soglia In LineeDiSoglia
                ' Written with the same culture-independent decimal point and six-digit color as
                ' the data points, and showOnTop='1' on each line.
                XML &= "<line startValue='" & LineaSoglia.Valore.ToString.Replace(",", ".") & "' color='" & LineaSoglia.Colore.ToArgb.ToString("x8").Remove(0, 2) & "' displayValue='" & SecurityElement.Escape(LineaSoglia.Nome & "") & "' showOnTop='1'/> "
            Next

            XML &= "</trendlines> "

        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
        End Try
    End Sub
    'Converte l'array delle serie combinate in XML
    Private Sub CombinedSeriesToXML(ByRef XML As String)
        Try
            ' Depends on SerieCombinata being non-empty, which ValidationData enforces through its
            ' count check. parentYAxis='S' sends this dataset to the secondary axis.
            XML += "<dataset seriesName='" + SecurityElement.Escape(CType(SerieCombinata(0), Chart.Serie).Nome & "") + "' color='" + CType(SerieCombinata(0), Chart.Serie).Colore.ToArgb.ToString("x8").Remove(0, 2) + "' parentYAxis='S'> "

            'Cicla tutte le serie combinate disponibili
            For Each ValoreSerie As Serie In SerieCombinata
                ' One set per combined value, matched to the categories by position.
                XML &= "<set value='" & ValoreSerie.Valore.ToString.Replace(",", ".") & "'/> "
            Next


            XML &= "</dataset> "
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
        End Try
    End Sub
    'Verifica la coerenza dei dati inseriti
    Private Function ValidationData() As Boolean
        Try
            ' Types outside the four cases pass without checks.
            Select Case TipoGrafico
                Case TipologiaGrafico.SerieSingola
                    ' Example: two inner lists with the single-series type fail here, and so does
                    ' an empty Series.
                    If (ElencoSerie Is Nothing) OrElse (Not ElencoSerie.Count = 1) Then
                        Throw New Exception("Data into [Series] are not well formatted.")
                    End If
                Case TipologiaGrafico.SerieConfronti, TipologiaGrafico.SerieComulativa
                    ' Requires at least one category and at least one series list. The lengths of
                    ' the inner lists are not compared.
                    If (Categorie Is Nothing) OrElse (Categorie.Count <= 0) OrElse (ElencoSerie Is Nothing) OrElse (Not ElencoSerie.Count > 0) Then
                        Throw New Exception("Data into [Categories] or [Series] are not well formatted.")
                    End If
                Case TipologiaGrafico.SerieCombinata
                    ' The length check uses the first inner list only. A first series of 4 points
                    ' with 3 combined values fails.
                    If (Categorie Is Nothing) OrElse (Categorie.Count <= 0) OrElse (ElencoSerie Is Nothing) OrElse (ElencoSerie.Count <= 0) OrElse (SerieCombinata Is Nothing) OrElse (SerieCombinata.Count <> ElencoSerie.Item(0).count) Then
                        Throw New Exception("Data into [Categories] or [Series] or [CombinedSeries] are not well formatted.")
                    End If
            End Select

            ValidationData = True
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            ' Failure is logged and reported as False. PreRender then throws, so neither the DIV
            ' nor the script is added.
            ValidationData = False
        End Try

        Return ValidationData
    End Function


#End Region


#Region "Events"
    'Imposta i parametri visuali del Chart
    Private Sub Chart_PreRender(sender As Object, e As EventArgs) Handles Me.PreRender
        Try
            ' Validation runs first so no markup is emitted for bad data. The Catch at the end
            ' logs the failure.
            If Not ValidationData Then Throw New Exception("Error in data.")

            'Rende la stringa dei parametri grafici del chart
            Dim XML As String = "<graph formatNumber='1' "
            ' Each optional text attribute is escaped and written only when its field is not
            ' Nothing. The XML uses single quotes, so escaping quotes in values matters.
            If Not TitoloGrafico Is Nothing Then XML &= "caption='" & SecurityElement.Escape(TitoloGrafico) & "' "
            If NomiRuotati Then XML &= "rotateNames='1' "
            If Not SeparatoreDecimale Is Nothing Then XML &= "decimalSeparator='" & SecurityElement.Escape(SeparatoreDecimale) & "' "
            If Not SeparatoreMigliaia Is Nothing Then XML &= "thousandSeparator='" & SecurityElement.Escape(SeparatoreMigliaia) & "' "
            If Not SuffissoNumero Is Nothing Then XML &= "numberSuffix='" & SecurityElement.Escape(SuffissoNumero) & "' "
            If Not PrefissoNumero Is Nothing Then XML &= "numberPrefix='" & SecurityElement.Escape(PrefissoNumero) & "' "
            If Not TitoloAsseX Is Nothing Then XML &= "xAxisName='" & SecurityElement.Escape(TitoloAsseX) & "' "
            If Not TitoloAsseY Is Nothing Then XML &= "yAxisName='" & SecurityElement.Escape(TitoloAsseY) & "' "
            ' Both flags are always written as '1' or '0', so the chart's own defaults never
            ' apply.
            If VisualizzaNomi Then XML &= "showNames='1' " Else XML &= "showNames='0' "
            If VisualizzaValori Then XML &= "showValues='1' " Else XML &= "showValues='0' "
            XML &= "decimalPrecision='" & PrecisioneDecimale.ToString & "' "
            XML &= "bgAlpha='" & TrasparenzaSfondo.ToString & "' "
            ' The color is trimmed to six hex digits by dropping the alpha digits from ToArgb, as
            ' for the data points.
            If Not SfondoGrafico.Equals(Color.Transparent) Then XML &= "bgcolor='" & SfondoGrafico.ToArgb.ToString("x8").Remove(0, 2) & "' "
            ' The helper calls below must keep this order: categories, datasets, the combined
            ' dataset, then trendlines. Each one appends to the same string.
            XML &= "> "

            'Converte le categorie in XML (se presenti)
            If TipoGrafico = TipologiaGrafico.SerieCombinata OrElse TipoGrafico = TipologiaGrafico.SerieConfronti OrElse TipoGrafico = TipologiaGrafico.SerieComulativa Then CategoriesToXML(XML)
            'Converte le serie in XML (soggetto a scelta di tipo->multi o mono)
            If TipoGrafico = TipologiaGrafico.SerieCombinata OrElse TipoGrafico = TipologiaGrafico.SerieConfronti OrElse TipoGrafico = TipologiaGrafico.SerieComulativa Then SerieMultipleToXML(XML) Else If TipoGrafico = TipologiaGrafico.SerieSingola Then SerieToXML(XML)
            'Converte la serie combinata (solo se di tipo combinato)
            If TipoGrafico = TipologiaGrafico.SerieCombinata Then CombinedSeriesToXML(XML)
            'Converte tutte le linee di soglia (se sono impostate, lo sono automaticamente tutte quante)
            If Not LineeDiSoglia Is Nothing AndAlso LineeDiSoglia.Count > 0 Then ThresholdToXML(XML)

            ' The closing tag is written even when a helper failed partway, so the result can be
            ' incomplete XML.
            XML &= "</graph>"

            'Crea il contenitore del chart flash
            Dim FlashContainer As New HtmlControls.HtmlGenericControl("DIV")
            ' The DIV's ID comes from ContainerID. The script below targets ControlloID &
            ' "-Container"; both are "c1-Container" when no parent ID was given.
            FlashContainer.ID = ContainerID
            FlashContainer.Attributes.Add("align", "center")
            ' This placeholder text stays visible when the script does not replace the DIV's
            ' content.
            FlashContainer.InnerHtml = "Error rendering chart."
            ' Added before the script so the DIV comes first in the markup and exists when the
            ' inline script runs.
            Controls.Add(FlashContainer)

            'Controllo che creerà il grafico dinamico e lo inserirà dentro al contenitore stabilito successivamente
            Dim Script As New HtmlControls.HtmlGenericControl("SCRIPT")
            ' Chosen after the XML is built. An unsupported combination yields Nothing and still
            ' produces a script.
            Dim ChartFlash As String = SceltaGraficoFlash()
            ' Each inserted value is passed through JavaScriptStringEncode so quotes in it cannot
            ' end the script strings. Width and height are sent as text.
            Script.InnerHtml = "var Chart = new FusionCharts('Applications/ControlliGrafici/Charts/" & HttpUtility.JavaScriptStringEncode(ChartFlash) & "', '" & HttpUtility.JavaScriptStringEncode(ControlloID) & "-Chart', '" & Larghezza.ToString & "', '" & Altezza.ToString & "');"
            ' The whole XML is embedded in a double-quoted script string; encoding escapes its
            ' quotes and angle brackets.
            Script.InnerHtml &= "Chart.setDataXML(""" & HttpUtility.JavaScriptStringEncode(XML) & """);"
            Script.InnerHtml &= "Chart.setTransparent(true);"
            ' Renders into the element whose id is ControlloID followed by "-Container".
            Script.InnerHtml &= "Chart.render('" & HttpUtility.JavaScriptStringEncode(ControlloID) & "-Container');"

            Controls.Add(Script)
        Catch ex As Exception
            ' Any failure here is only logged, so the page still renders without the chart.
            Utility.LogRecord(ex, "PWNET")
        End Try
    End Sub
#End Region

End Class
