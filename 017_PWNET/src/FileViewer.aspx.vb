' Serves a file whose path arrives encrypted in the "file" query value. The "mime" and
' "contenttype" values set the response's content type and Content-Disposition. For "xml:pa" and
' "xml:pr", the XML is first transformed with AssoSoftware.xsl into an HTML file in a generated
' folder. That HTML file is then served in place of the XML. The file is written straight to the
' response, which is then ended. Other errors are logged and answered with status 500.
Imports Microsoft.VisualBasic
Imports System
Imports System.Collections.Generic
Imports System.IO
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports TelnoVan
Imports System.Xml
Imports System.Xml.Serialization
Imports System.Xml.Xsl

Imports WebWindow


Public Class FileViewer
    Inherits System.Web.UI.Page

    Private Utility As TelnoVan.TelnoVan
    Private Language As Dictionary(Of String, String)

    Private Sub Page_Init(sender As Object, e As EventArgs) Handles Me.Init
        Me.ID = "FileViewer"
    End Sub

    Protected Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load

        Utility = New TelnoVan.TelnoVan(Session("PWLOGIN"))

        Try

           
            If Session("PWLOGIN") Is Nothing Then
                Throw New Exception("er_login")
            End If

            Language = Utility.GetDictionary(Session("PWLOGIN").Lingua, Server.MapPath("Dictionary"), "application")

            Dim nomefile As String = Utility.DecryptData(Request("file"))
            ' Slashes are normalised to backslashes and the part from the last one is kept. For
            ' example, "C:/docs/a.xml" gives "\a.xml", and the leading backslash is removed below
            ' to give "a.xml".
            Dim soloNome As String = nomefile.Replace("/", "\").Substring(nomefile.Replace("/", "\").LastIndexOf("\"))
            If soloNome.StartsWith("\") Then
                soloNome = soloNome.Remove(0, 1)
            End If
            Dim Mime As String = Request("mime")
            Dim ContentType As String = String.Concat(Request("contenttype"), "")
            If ContentType.Trim = "" Then
                ContentType = "Application"
            End If
            ' Only the part of "mime" before the colon is used. For example, "xml:pa" with a blank
            ' contenttype gives "Application/xml".
            Response.ContentType = ContentType + "/" + Mime.Split(":")(0)

            Select Case Mime
                Case "download"
                    Response.AddHeader("Content-Disposition", "attachment;filename=" & soloNome)
                ' The transformed output goes to the folder returned by CreatePath, renaming
                ' "a.xml" to "a_AS.html". nomefile is then repointed so the HTML file is served
                ' instead of the source XML.
                Case "xml:pa"
                    Dim OutFileName As String = ""
                    Dim xslt As New XslCompiledTransform()
                    Dim StylePath As String = Server.MapPath("FogliDiStile") + "\" + "AssoSoftware.xsl"
                    OutFileName = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.login, "GENERIC", "", "", 0, "") + soloNome.Replace(".xml", "_AS.html")
                    ' A missing stylesheet throws FileNotFoundException, which ends in a 500
                    ' response.
                    If File.Exists(StylePath) Then
                        xslt.Load(StylePath)
                        xslt.Transform(nomefile, OutFileName)
                    Else
                        Throw New FileNotFoundException(StylePath)
                    End If
                    xslt = Nothing
                    nomefile = OutFileName
                    Response.AddHeader("Content-Disposition", "inline;filename=" & soloNome.Replace(".xml", "_AS.html"))
                    ' Overrides the content type set above, because the served file is now HTML.
                    Response.ContentType = "text/html"
                ' Does exactly what the "xml:pa" branch does.
                Case "xml:pr"
                    Dim OutFileName As String = ""

                    Dim xslt As New XslCompiledTransform()
                    Dim StylePath As String = Server.MapPath("FogliDiStile") + "\" + "AssoSoftware.xsl"

                    OutFileName = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.login, "GENERIC", "", "", 0, "") + soloNome.Replace(".xml", "_AS.html")

                    If File.Exists(StylePath) Then
                        xslt.Load(StylePath)
                        xslt.Transform(nomefile, OutFileName)
                    Else
                        Throw New FileNotFoundException(StylePath)
                    End If
                    xslt = Nothing

                    nomefile = OutFileName
                    Response.AddHeader("Content-Disposition", "inline;filename=" & soloNome.Replace(".xml", "_AS.html"))
                    Response.ContentType = "text/html"

                Case Else
                    ' HTML content types are forced to download as attachments; everything else is
                    ' shown inline.
                    If Response.ContentType.ToLower().Contains("html") Then
                        Response.AddHeader("Content-Disposition", "attachment;filename=" & soloNome)
                    Else
                        Response.AddHeader("Content-Disposition", "inline;filename=" & soloNome)
                    End If
            End Select

            ' Clear empties only the buffered body, so the headers set above are kept.
            Response.Clear()

            Response.WriteFile(nomefile)
            Response.Flush() : Response.SuppressContent = True ' Mono's End does not stop the page: nothing after the file

            ' End raises ThreadAbortException, which the empty Catch swallows so a normal finish
            ' is not logged as an error.
            Response.End()

        Catch ex As System.Threading.ThreadAbortException
        Catch ex As Exception
            ' Anything already set is wiped, and the client gets a bare 500 with no body.
            Utility.LogRecord(ex, "FileViewer")
            Response.ClearHeaders()
            Response.Clear()
            Response.StatusCode = 500
        End Try

    End Sub

 
End Class
