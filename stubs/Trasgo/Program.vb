' Stand-in for the logistics warehouse's order intake (Trasgo), the outside server to which eCommerce.svc's
' SendShippingPreparation(s)ToWarehouse post a sales preparation. Started by scripts/start.sh with the site's web.config:
' it listens on TRASGO_URL, takes Basic credentials TRASGO_USER / TRASGO_PASSWORD (else 401), reads the posted preparation
' (a JSON text holding the ShippingPreparationHead) and answers the BONuovoOrdineResult the code reads: accepted when the
' preparation has rows, refused with a description otherwise.
Imports System.Net
Imports System.Web.Script.Serialization

Module Program
    Sub Main(Args As String())
        Dim Cfg = XDocument.Load(Args(0)).Descendants("appSettings").Elements("add").ToDictionary(Function(A) A.@key, Function(A) A.@value)
        Dim Url As New Uri(Cfg("TRASGO_URL"))
        Dim Auth = "Basic " & Convert.ToBase64String(Text.Encoding.UTF8.GetBytes(Cfg("TRASGO_USER") & ":" & Cfg("TRASGO_PASSWORD")))
        Dim Listener As New HttpListener
        Listener.Prefixes.Add(Url.GetLeftPart(UriPartial.Authority) & "/")
        Listener.Start()
        Console.WriteLine("Trasgo stand-in on " & Url.ToString())
        Dim Json As New JavaScriptSerializer With {.MaxJsonLength = Integer.MaxValue}
        Do
            Dim C = Listener.GetContext()
            Try
                If C.Request.Url.AbsolutePath <> Url.AbsolutePath OrElse C.Request.HttpMethod <> "POST" Then
                    C.Response.StatusCode = 404
                ElseIf C.Request.Headers("Authorization") <> Auth Then
                    C.Response.StatusCode = 401
                Else
                    Dim Body = New IO.StreamReader(C.Request.InputStream, Text.Encoding.UTF8).ReadToEnd()
                    ' the code posts the preparation serialized twice: a JSON string holding its JSON
                    Dim Prep As Object = Json.DeserializeObject(Body)
                    If TypeOf Prep Is String Then Prep = Json.DeserializeObject(Prep)
                    Dim Head = TryCast(Prep, Dictionary(Of String, Object)), Rows As Object = Nothing
                    Dim Num = If(Head IsNot Nothing AndAlso Head.ContainsKey("PreparationNumber"), Head("PreparationNumber"), "")
                    Dim Ok = Head IsNot Nothing AndAlso Head.TryGetValue("Rows", Rows) AndAlso TypeOf Rows Is Object() AndAlso CType(Rows, Object()).Length > 0
                    Dim Answer = Json.Serialize(New Dictionary(Of String, Object) From {{"Esito", Ok}, {"EsitoDescrizione", If(Ok, "Preparazione " & Num & " accettata", "Preparazione " & Num & " senza righe")}})
                    Console.WriteLine(Answer)
                    Dim B = Text.Encoding.UTF8.GetBytes(Answer)
                    C.Response.ContentType = "application/json; charset=utf-8"
                    C.Response.OutputStream.Write(B, 0, B.Length)
                End If
            Catch E As Exception
                Console.WriteLine(E)
                C.Response.StatusCode = 400
            End Try
            C.Response.Close()
        Loop
    End Sub
End Module
