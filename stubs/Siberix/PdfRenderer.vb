' Stand-in for the Siberix report writer's PDF engine: lays the content out top to bottom (table cells side by side,
' text wrapped, a new page when one is full, headers, footers, page numbers and a table's divider where it breaks) and writes it with PDFsharp.
Imports PdfSharp.Drawing
Imports PdfSharp.Fonts
Imports PdfSharp.Pdf

Namespace Siberix.Report

    Friend Class PdfRenderer
        Private Class Piece
            Public X As Double, Text As String, Font As XFont, Brush As XBrush, Image As XImage, W As Double, H As Double
        End Class
        Private Class Line
            Public Height As Double, Width As Double
            Public ReadOnly Pieces As New List(Of Piece)
            ' the divider of the table whose body row the line is in: drawn at the foot of a page where that table breaks
            Public Divider As List(Of Line)
        End Class

        Private ReadOnly Measure As XGraphics
        Private ReadOnly Fonts As New Dictionary(Of String, XFont)

        Private Sub New(scratch As PdfDocument)
            Measure = XGraphics.FromPdfPage(scratch.AddPage())
        End Sub

        Friend Shared Sub Write(report As Report, stream As System.IO.Stream)
            DejaVuFontResolver.Install()
            Dim doc As New PdfDocument, r As New PdfRenderer(New PdfDocument), pageNo = 0
            For Each s In report.Sections
                pageNo = r.WriteSection(doc, s, If(s.PageNumbering IsNot Nothing AndAlso s.PageNumbering.Continue, pageNo, 0))
            Next
            If doc.PageCount = 0 Then doc.AddPage()
            doc.Save(stream, False)
        End Sub

        Private Function WriteSection(doc As PdfDocument, s As Section.ISection, firstNo As Integer) As Integer
            Dim pw = s.PageSize.Width, ph = s.PageSize.Height
            If (s.PageOrientation = PageOrientation.Landscape) = (pw < ph) Then pw = s.PageSize.Height : ph = s.PageSize.Width
            Dim m = s.PagePaddings, left = m.Left, width = pw - m.Left - m.Right
            Dim hh = RegionHeight(s.Header, left, width), fh = RegionHeight(s.Footer, left, width)
            Dim hRep = s.Header IsNot Nothing AndAlso s.Header.Repeat, fRep = s.Footer IsNot Nothing AndAlso s.Footer.Repeat
            Dim body = LayoutItems(s.Items, left, width)
            ' paginate: page 1 always has the header, later pages only a repeating one
            Dim pages As New List(Of List(Of KeyValuePair(Of Double, Line)))
            Dim y = 0.0, bottom = 0.0, page As List(Of KeyValuePair(Of Double, Line)) = Nothing
            For Each ln In body
                Dim dh = If(ln.Divider Is Nothing, 0, ln.Divider.Sum(Function(d) d.Height))
                If page Is Nothing OrElse (y + ln.Height + dh > bottom AndAlso page.Count > 0) Then
                    If page IsNot Nothing AndAlso ln.Divider IsNot Nothing AndAlso page.Last().Value.Divider Is ln.Divider Then
                        For Each d In ln.Divider
                            page.Add(New KeyValuePair(Of Double, Line)(y, d)) : y += d.Height
                        Next
                    End If
                    page = New List(Of KeyValuePair(Of Double, Line)) : pages.Add(page)
                    y = m.Top + If(pages.Count = 1 OrElse hRep, hh, 0)
                    bottom = ph - m.Bottom - If(fRep, fh, 0)
                End If
                page.Add(New KeyValuePair(Of Double, Line)(y, ln)) : y += ln.Height
            Next
            If pages.Count = 0 Then pages.Add(New List(Of KeyValuePair(Of Double, Line)))
            For i = 0 To pages.Count - 1
                Dim p = doc.AddPage()
                p.Width = XUnit.FromPoint(pw) : p.Height = XUnit.FromPoint(ph)
                Using g = XGraphics.FromPdfPage(p)
                    If i = 0 OrElse hRep Then DrawRegion(g, s.Header, left, m.Top, width)
                    For Each kv In pages(i)
                        DrawLine(g, kv.Value, kv.Key)
                    Next
                    If i = pages.Count - 1 OrElse fRep Then DrawRegion(g, s.Footer, left, ph - m.Bottom - fh, width)
                    Dim pn = s.PageNumbering
                    If pn IsNot Nothing AndAlso Not (pn.SkipFirst AndAlso i = 0) Then
                        ' layouts write the page count as {1} or as {2}
                        Dim t = String.Format(If(pn.Template, "{0}"), firstNo + i + 1, firstNo + pages.Count, firstNo + pages.Count)
                        Dim f = GetFont(pn.Style)
                        g.DrawString(t, f, GetBrush(pn.Style), left + width - g.MeasureString(t, f).Width, ph - m.Bottom - fh + pn.OffsetY, XStringFormats.TopLeft)
                    End If
                End Using
            Next
            Return firstNo + pages.Count
        End Function

        Private Function RegionHeight(region As IContainer, left As Double, width As Double) As Double
            If region Is Nothing Then Return 0
            Dim h = If(TypeOf region Is Section.IHeader, DirectCast(region, Section.IHeader).Height, DirectCast(region, Section.IFooter).Height)
            If h > 0 Then Return h
            Dim y = 0.0
            For Each p In region.Items
                Dim ls = Layout(p.Item, left, width)
                y = Math.Max(y, If(Double.IsNaN(p.Y), 0, p.Y) + ls.Sum(Function(l) l.Height))
            Next
            Return y
        End Function

        ''' <summary>Header and footer children stand where they were added (x, y from the region's corner); others flow.</summary>
        Private Sub DrawRegion(g As XGraphics, region As IContainer, left As Double, top As Double, width As Double)
            If region Is Nothing Then Return
            Dim flowY = top
            For Each p In region.Items
                Dim x = If(Double.IsNaN(p.X), 0, p.X), y = If(Double.IsNaN(p.Y), flowY, top + p.Y)
                For Each ln In Layout(p.Item, left + x, Math.Max(width - x, 20))
                    DrawLine(g, ln, y) : y += ln.Height
                Next
                If Double.IsNaN(p.Y) Then flowY = y
            Next
        End Sub

        ''' <summary>
        ''' DrawLine paints only text runs and images, so this stub draws no cell, text or page
        ''' borders and fills no backgrounds, unlike Siberix, which renders both.
        ''' </summary>
        Private Shared Sub DrawLine(g As XGraphics, ln As Line, y As Double)
            For Each pc In ln.Pieces
                If pc.Image IsNot Nothing Then
                    g.DrawImage(pc.Image, pc.X, y, pc.W, pc.H)
                Else
                    g.DrawString(pc.Text, pc.Font, pc.Brush, pc.X, y, XStringFormats.TopLeft)
                End If
            Next
        End Sub

        Private Function LayoutItems(items As List(Of Placed), x As Double, width As Double) As List(Of Line)
            Dim res As New List(Of Line)
            For Each p In items
                Dim dx = If(Double.IsNaN(p.X), 0, Math.Min(p.X, width * 0.9))
                res.AddRange(Layout(p.Item, x + dx, width - dx))
            Next
            Return res
        End Function

        Private Function Layout(item As Object, x As Double, width As Double) As List(Of Line)
            If TypeOf item Is Text.IText Then Return LayoutText(DirectCast(item, Text.IText), x, width)
            If TypeOf item Is Table.ITable Then Return LayoutTable(DirectCast(item, Table.ITable), x, width)
            If TypeOf item Is IImage Then Return LayoutImage(DirectCast(item, IImage), x, width)
            If TypeOf item Is IContainer Then Return LayoutItems(DirectCast(item, IContainer).Items, x, width)
            Return New List(Of Line)
        End Function

        Private Function LayoutText(t As Text.IText, x As Double, width As Double) As List(Of Line)
            Dim res As New List(Of Line), cur As New Line
            If t.Width IsNot Nothing Then width = Math.Min(width, t.Width.Resolve(width))
            For Each c In t.Contents
                Dim st = If(c.Value, t.Style), f = GetFont(st), b = GetBrush(st)
                Dim paras = If(c.Key, "").Replace(vbCrLf, vbLf).Replace(vbCr, vbLf).Split(CChar(vbLf))
                For pi = 0 To paras.Length - 1
                    If pi > 0 Then res.Add(cur) : cur = New Line
                    cur.Height = Math.Max(cur.Height, f.Size * 1.2)
                    For Each word In System.Text.RegularExpressions.Regex.Split(paras(pi), "(?<= )")
                        If word = "" Then Continue For
                        Dim w = Measure.MeasureString(word, f).Width
                        If cur.Width + w > width AndAlso cur.Width > 0 Then res.Add(cur) : cur = New Line With {.Height = f.Size * 1.2}
                        Dim last = cur.Pieces.LastOrDefault()
                        If last IsNot Nothing AndAlso last.Font Is f AndAlso last.Brush Is b Then
                            last.Text &= word
                        Else
                            cur.Pieces.Add(New Piece With {.X = x + cur.Width, .Text = word, .Font = f, .Brush = b})
                        End If
                        cur.Width += w
                    Next
                Next
            Next
            If cur.Pieces.Count > 0 OrElse res.Count > 0 OrElse t.Contents.Count > 0 Then res.Add(cur)
            Dim h = t.Alignment.Horizontal
            For Each ln In res
                Dim shift = If(h = Alignment.Right, width - ln.Width, If(h = Alignment.Center, (width - ln.Width) / 2, 0))
                If shift > 0 Then ln.Pieces.ForEach(Sub(pc) pc.X += shift)
            Next
            Return res
        End Function

        Private Function LayoutImage(i As IImage, x As Double, width As Double) As List(Of Line)
            Dim res As New List(Of Line)
            Try
                Dim img = XImage.FromStream(New System.IO.MemoryStream(i.Image.Data))
                Dim w = If(i.Width Is Nothing, img.PointWidth, i.Width.Resolve(width))
                Dim h = If(i.Height Is Nothing, w * img.PointHeight / Math.Max(img.PointWidth, 1), i.Height.Value)
                If w > width Then h = h * width / w : w = width
                Dim ln As New Line With {.Height = h, .Width = w}
                ln.Pieces.Add(New Piece With {.X = x, .Image = img, .W = w, .H = h})
                res.Add(ln)
            Catch ex As Exception
                ' an image PDFsharp cannot read is left out
            End Try
            Return res
        End Function

        Private Function LayoutTable(t As Table.ITable, x As Double, width As Double) As List(Of Line)
            Dim res As New List(Of Line)
            Dim w = Math.Min(If(t.Width Is Nothing, width, t.Width.Resolve(width)), width)
            x += t.Spacings.Left : w -= t.Spacings.Left + t.Spacings.Right
            If t.Spacings.Top > 0 Then res.Add(New Line With {.Height = t.Spacings.Top})
            Dim dv = LayoutRow(t.Divider, x, w)
            For Each r In {DirectCast(t.Header, Table.IRow)}.Concat(t.Rows).Concat({t.Footer})
                Dim ls = LayoutRow(r, x, w)
                If dv.Count > 0 AndAlso t.Rows.Contains(r) Then ls.ForEach(Sub(l) l.Divider = If(l.Divider, dv))
                res.AddRange(ls)
            Next
            If t.Spacings.Bottom > 0 Then res.Add(New Line With {.Height = t.Spacings.Bottom})
            Return res
        End Function

        ''' <summary>Cells side by side: the i-th lines of all cells make one line of the row.</summary>
        Private Function LayoutRow(r As Table.IRow, x As Double, width As Double) As List(Of Line)
            Dim res As New List(Of Line)
            If r.Cells.Count = 0 Then Return res
            Dim ws = r.Cells.Select(Function(c) If(c.Width Is Nothing, -1.0, c.Width.Resolve(width))).ToList()
            Dim given = ws.Where(Function(v) v >= 0).Sum(), free = ws.Where(Function(v) v < 0).Count()
            For i = 0 To ws.Count - 1
                If ws(i) < 0 Then ws(i) = Math.Max(width - given, 0) / free
            Next
            Dim total = ws.Sum(), scale = If(total > width AndAlso total > 0, width / total, 1)
            Dim cols As New List(Of List(Of Line)), cx = x
            For i = 0 To ws.Count - 1
                Dim c = r.Cells(i), cw = ws(i) * scale, pl = Math.Max(c.Paddings.Left, 2), pr = Math.Max(c.Paddings.Right, 2)
                cols.Add(LayoutItems(c.Items, cx + pl, Math.Max(cw - pl - pr, 5)))
                cx += cw
            Next
            For li = 0 To cols.Max(Function(l) l.Count) - 1
                Dim ln As New Line
                For Each col In cols
                    If li < col.Count Then ln.Pieces.AddRange(col(li).Pieces) : ln.Height = Math.Max(ln.Height, col(li).Height) : ln.Divider = If(ln.Divider, col(li).Divider)
                Next
                res.Add(ln)
            Next
            Dim minH = If(TypeOf r.Height Is FixedHeight, r.Height.Value, 0)
            For Each c In r.Cells
                If TypeOf c.Height Is FixedHeight Then minH = Math.Max(minH, c.Height.Value)
            Next
            Dim got = res.Sum(Function(l) l.Height)
            If got < minH Then res.Add(New Line With {.Height = minH - got})
            Return res
        End Function

        Private Function GetFont(st As Text.Style) As XFont
            Dim f = If(st Is Nothing OrElse st.Font Is Nothing, New Graphics.Font("Arial", 9), st.Font)
            Dim key = f.Name & "|" & f.Size & "|" & CInt(f.Style)
            If Not Fonts.ContainsKey(key) Then Fonts(key) = New XFont(If(f.Name, "Arial"), If(f.Size > 0, f.Size, 9), CType(CInt(f.Style) And 7, XFontStyleEx), XPdfFontOptions.UnicodeDefault)
            Return Fonts(key)
        End Function

        Private Shared Function GetBrush(st As Text.Style) As XBrush
            Dim b = If(st Is Nothing, Nothing, TryCast(st.Brush, Graphics.SolidColorBrush))
            If b Is Nothing OrElse b.Color Is Nothing Then Return XBrushes.Black
            Return New XSolidBrush(XColor.FromArgb(b.Color.R, b.Color.G, b.Color.B))
        End Function
    End Class

    ''' <summary>Any font name maps to DejaVu Sans (Debian fonts-dejavu-core) or, failing that, another TrueType file
    ''' found under the system font folders; with none, PDFsharp's own platform resolver is asked.</summary>
    Friend Class DejaVuFontResolver
        Implements IFontResolver
        Private Shared ReadOnly Files As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Private Shared ReadOnly Lock As New Object

        Friend Shared Sub Install()
            SyncLock Lock
                If GlobalFontSettings.FontResolver IsNot Nothing Then Return
                For Each d In {"/usr/share/fonts", "/usr/local/share/fonts", Environment.GetFolderPath(Environment.SpecialFolder.Fonts)}
                    Try
                        If d <> "" AndAlso System.IO.Directory.Exists(d) Then
                            For Each f In System.IO.Directory.GetFiles(d, "*.ttf", System.IO.SearchOption.AllDirectories)
                                If Not Files.ContainsKey(System.IO.Path.GetFileNameWithoutExtension(f)) Then Files(System.IO.Path.GetFileNameWithoutExtension(f)) = f
                            Next
                        End If
                    Catch ex As Exception
                    End Try
                Next
                Try
                    GlobalFontSettings.FontResolver = New DejaVuFontResolver
                Catch ex As InvalidOperationException ' fonts already in use in this process: PDFsharp keeps the resolver it has
                End Try
            End SyncLock
        End Sub

        Public Function ResolveTypeface(familyName As String, bold As Boolean, italic As Boolean) As FontResolverInfo Implements IFontResolver.ResolveTypeface
            Dim face = "DejaVuSans" & If(bold, "-Bold", "") & If(italic, If(bold, "Oblique", "-Oblique"), "")
            If Files.ContainsKey(face) Then Return New FontResolverInfo(face)
            Dim any = If(Files.ContainsKey("DejaVuSans"), "DejaVuSans", Files.Keys.FirstOrDefault())
            If any IsNot Nothing Then Return New FontResolverInfo(any, bold, italic)
            Return PlatformFontResolver.ResolveTypeface(familyName, bold, italic)
        End Function

        Public Function GetFont(faceName As String) As Byte() Implements IFontResolver.GetFont
            Dim f As String = Nothing
            Return If(Files.TryGetValue(faceName, f), System.IO.File.ReadAllBytes(f), Nothing)
        End Function
    End Class

End Namespace
