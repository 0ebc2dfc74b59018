' Stand-in for the Crystal Reports run time (CRAXDRT): lays a report's sections out in pages and
' writes them as a PDF file, an Excel (XML spreadsheet) file or the text of a print job.
Option Compare Text
Option Strict Off
Option Explicit On

Imports System.IO
Imports System.Xml.Linq

Namespace CRAXDRT

    Friend Module Output
        Const Margin As Integer = 720
        Const LineHeight As Integer = 240

        ''' <summary>A text or a picture on a page, in twips. Drill is what a double click on it
        ''' opens in the viewer: a group's value or a subreport.</summary>
        Friend Class PageItem
            Public Text As String
            Public Picture As Object
            Public Left, Top, Width, Height As Integer
            Public Drill As Object
        End Class

        Friend Class Page
            Public ReadOnly Items As New List(Of PageItem)

            ''' <summary>The page as text, a line for each row of items, pictures as their box (an
            ''' "empty" box when no picture was set).</summary>
            Public Function Text() As String
                Dim sb As New System.Text.StringBuilder
                For Each line In Items.GroupBy(Function(i) i.Top).OrderBy(Function(g) g.Key)
                    sb.AppendLine(String.Join("  ", From i In line Order By i.Left
                                                    Select If(i.Text, If(i.Picture Is Nothing, "[empty ", "[picture ") & i.Width & "x" & i.Height & " at " & i.Left & "," & i.Top & "]")))
                Next
                Return sb.ToString()
            End Function
        End Class

        Friend Class Layout
            Public ReadOnly Pages As New List(Of Page)
            Private ReadOnly Report As Report
            Private ReadOnly Size As Size
            Private Y As Integer

            Public Sub New(ByVal Report As Report, ByVal Size As Size)
                Me.Report = Report
                Me.Size = Size
                NewPage()
            End Sub

            Private Sub NewPage()
                Pages.Add(New Page)
                Y = Margin
                If Pages.Count = 1 Then
                    ' The report title is printed at the top of the first page regardless of the
                    ' report's design; Crystal prints the title only where the design places a
                    ' text object or the special field for it.
                    Pages(0).Items.Add(New PageItem With {.Text = Report.ReportTitle, .Left = Margin, .Top = Y, .Width = Size.Width - 2 * Margin, .Height = LineHeight})
                    Y += 2 * LineHeight
                End If
                For Each a As Area In Report.Areas
                    If a.Name Like "PH*" Then a.Sections.ForEach(Sub(s) PlaceSection(s, Nothing, Nothing, False))
                Next
            End Sub

            Public Sub Place(ByVal Areas As IEnumerable(Of Area), ByVal Row As Dictionary(Of String, Object), ByVal Drill As Object)
                For Each a In Areas
                    For Each s In a.Sections
                        PlaceSection(s, Row, Drill, True)
                    Next
                Next
            End Sub

            ''' <summary>Gives the section's objects the record's values, raises Format, then places
            ''' the objects as the handlers left them, on a new page when they do not fit.</summary>
            Private Sub PlaceSection(ByVal s As Section, ByVal Row As Dictionary(Of String, Object), ByVal Drill As Object, ByVal Breakable As Boolean)
                For Each o As ReportObject In s.ReportObjects
                    o.Reset()
                    If TypeOf o Is FieldObject Then CType(o, FieldObject).Value = Report.FieldValue(Row, CType(o, FieldObject).Field.Name)
                    If TypeOf o Is BlobFieldObject Then CType(o, BlobFieldObject).Value = Report.FieldValue(Row, CType(o, BlobFieldObject).Field.Name)
                Next
                s.RaiseFormat()
                Dim items As New List(Of PageItem)
                For Each o As ReportObject In s.ReportObjects
                    Dim it As New PageItem With {.Left = o.Left, .Top = o.Top, .Width = o.Width, .Height = o.Height, .Drill = Drill}
                    If TypeOf o Is FieldObject Then
                        it.Text = Text(CType(o, FieldObject).Value)
                    ElseIf TypeOf o Is OleObject Then
                        it.Picture = CType(o, OleObject).FormattedPicture
                    ElseIf TypeOf o Is BlobFieldObject Then
                        it.Picture = CType(o, BlobFieldObject).Value
                    Else
                        Dim subreport As Report = CType(o, SubreportObject).OpenSubreport()
                        Dim lines = subreport.DetailLines()
                        For i As Integer = 0 To lines.Count - 1
                            items.Add(New PageItem With {.Text = lines(i), .Left = o.Left, .Top = o.Top + i * LineHeight, .Width = o.Width, .Height = LineHeight, .Drill = subreport})
                        Next
                        Continue For
                    End If
                    items.Add(it)
                Next
                Dim h As Integer = Math.Max(s.Height, If(items.Count = 0, 0, items.Max(Function(i) i.Top + i.Height)))
                If Breakable And Y + h > Size.Height - Margin And Pages(Pages.Count - 1).Items.Count > 0 Then NewPage()
                For Each it In items
                    it.Left += Margin
                    it.Top += Y
                    Pages(Pages.Count - 1).Items.Add(it)
                Next
                Y += h
            End Sub
        End Class

        ''' <summary>A value as the report shows it.</summary>
        Friend Function Text(ByVal Value As Object) As String
            If Value Is Nothing OrElse IsDBNull(Value) OrElse TypeOf Value Is Byte() Then Return ""
            ' Dates always come out as year-month-day and other values in the invariant culture;
            ' Crystal formats them from each field's format settings or the system's regional
            ' settings.
            If TypeOf Value Is Date Then Return CDate(Value).ToString(If(CDate(Value).TimeOfDay.Ticks = 0, "yyyy-MM-dd", "yyyy-MM-dd HH:mm:ss"))
            Return Convert.ToString(Value, Globalization.CultureInfo.InvariantCulture)
        End Function

        Private Function Latin(ByVal s As String) As Byte()
            Return System.Text.Encoding.GetEncoding(28591).GetBytes(s)
        End Function

        Private Function Stream(ByVal Dictionary As String, ByVal Data As Byte()) As Byte()
            Dim m As New MemoryStream
            Dim head = Latin("<< " & Dictionary & " /Length " & Data.Length & " >>" & vbLf & "stream" & vbLf)
            m.Write(head, 0, head.Length)
            m.Write(Data, 0, Data.Length)
            Dim tail = Latin(vbLf & "endstream")
            m.Write(tail, 0, tail.Length)
            Return m.ToArray()
        End Function

        ''' <summary>A picture given as an Image or as the bytes of an image file; Nothing when it
        ''' is neither.</summary>
        Private Function ToBitmap(ByVal Picture As Object) As Bitmap
            Try
                If TypeOf Picture Is Image Then Return New Bitmap(CType(Picture, Image))
                If TypeOf Picture Is Byte() Then Return New Bitmap(New MemoryStream(CType(Picture, Byte())))
            Catch ex As Exception
            End Try
            Return Nothing
        End Function

        Private Function ImageObject(ByVal b As Bitmap) As Byte()
            Dim data(b.Width * b.Height * 3 - 1) As Byte
            For y As Integer = 0 To b.Height - 1
                For x As Integer = 0 To b.Width - 1
                    Dim c As Color = b.GetPixel(x, y)
                    Dim i As Integer = (y * b.Width + x) * 3
                    data(i) = c.R : data(i + 1) = c.G : data(i + 2) = c.B
                Next
            Next
            Return Stream("/Type /XObject /Subtype /Image /Width " & b.Width & " /Height " & b.Height & " /ColorSpace /DeviceRGB /BitsPerComponent 8", data)
        End Function

        ''' <summary>A PDF file: the items of each page in Helvetica, pictures in their boxes.</summary>
        Friend Sub WritePdf(ByVal FileName As String, ByVal Pages As List(Of Page), ByVal Size As Size)
            Dim inv = Globalization.CultureInfo.InvariantCulture
            Dim objects As New List(Of Byte()) From {Nothing, Nothing, Latin("<< /Type /Font /Subtype /Type1 /BaseFont /Helvetica /Encoding /WinAnsiEncoding >>")}
            Dim kids As New List(Of String)
            Dim w As Double = Size.Width / 20, h As Double = Size.Height / 20
            For Each p In Pages
                Dim pageNo As Integer = objects.Count + 1
                objects.Add(Nothing)
                objects.Add(Nothing)
                Dim res As New System.Text.StringBuilder, cs As New System.Text.StringBuilder
                For Each it In p.Items
                    Dim x As Double = it.Left / 20, top As Double = h - it.Top / 20
                    If it.Text IsNot Nothing Then
                        Dim t As String = it.Text.Replace("\", "\\").Replace("(", "\(").Replace(")", "\)").Replace(vbCr, " ").Replace(vbLf, " ")
                        ' Every text is drawn at 9 points from the item's left edge, ignoring the
                        ' object's font, size and alignment; Crystal's PDF export keeps each
                        ' object's own font and alignment.
                        cs.AppendLine(String.Format(inv, "BT /F1 9 Tf {0:0.##} {1:0.##} Td ({2}) Tj ET", x, top - 9, t))
                    Else
                        Dim ww As Double = it.Width / 20, hh As Double = it.Height / 20
                        Dim b As Bitmap = ToBitmap(it.Picture)
                        If b IsNot Nothing Then
                            objects.Add(ImageObject(b))
                            res.Append("/Im" & objects.Count & " " & objects.Count & " 0 R ")
                            cs.AppendLine(String.Format(inv, "q {0:0.##} 0 0 {1:0.##} {2:0.##} {3:0.##} cm /Im{4} Do Q", ww, hh, x, top - hh, objects.Count))
                        End If
                        cs.AppendLine(String.Format(inv, "{0:0.##} {1:0.##} {2:0.##} {3:0.##} re S", x, top - hh, ww, hh))
                    End If
                Next
                objects(pageNo) = Stream("", Latin(cs.ToString()))
                objects(pageNo - 1) = Latin(String.Format(inv, "<< /Type /Page /Parent 2 0 R /MediaBox [0 0 {0:0.##} {1:0.##}] /Resources << /Font << /F1 3 0 R >> /XObject << {2}>> >> /Contents {3} 0 R >>", w, h, res, pageNo + 1))
                kids.Add(pageNo & " 0 R")
            Next
            objects(0) = Latin("<< /Type /Catalog /Pages 2 0 R >>")
            objects(1) = Latin("<< /Type /Pages /Kids [" & String.Join(" ", kids) & "] /Count " & kids.Count & " >>")

            Using f As New FileStream(FileName, FileMode.Create)
                Dim offsets As New List(Of Long)
                Dim put = Sub(b As Byte()) f.Write(b, 0, b.Length)
                put(Latin("%PDF-1.4" & vbLf))
                For i As Integer = 0 To objects.Count - 1
                    offsets.Add(f.Position)
                    put(Latin(i + 1 & " 0 obj" & vbLf))
                    put(objects(i))
                    put(Latin(vbLf & "endobj" & vbLf))
                Next
                Dim xref As Long = f.Position
                put(Latin("xref" & vbLf & "0 " & objects.Count + 1 & vbLf & "0000000000 65535 f " & vbLf))
                For Each o In offsets
                    put(Latin(o.ToString("0000000000") & " 00000 n " & vbLf))
                Next
                put(Latin("trailer" & vbLf & "<< /Size " & objects.Count + 1 & " /Root 1 0 R >>" & vbLf & "startxref" & vbLf & xref & vbLf & "%%EOF" & vbLf))
            End Using
        End Sub

        ''' <summary>An Excel XML spreadsheet of the detail area: the detail fields' names as the
        ''' heading row when ExcelTabHasColumnHeadings is set, then a row for each printed record.</summary>
        Friend Sub WriteXls(ByVal FileName As String, ByVal Report As Report)
            Dim ss As XNamespace = "urn:schemas-microsoft-com:office:spreadsheet"
            Dim fields = (From a As Area In Report.Areas Where a.Name Like "D*" From s In a.Sections From o In s.ReportObjects
                          Where TypeOf o Is FieldObject Select CType(o, FieldObject)).ToList()
            Dim table As New XElement(ss + "Table")
            If Report.ExportOptions.ExcelTabHasColumnHeadings Then
                table.Add(New XElement(ss + "Row", From f In fields Select New XElement(ss + "Cell", New XElement(ss + "Data", New XAttribute(ss + "Type", "String"), f.Name))))
            End If
            For Each r In Report.PrintedRows
                table.Add(New XElement(ss + "Row", From f In fields Let v = Report.FieldValue(r, f.Field.Name)
                                                   Select New XElement(ss + "Cell", New XElement(ss + "Data", New XAttribute(ss + "Type", If(IsNumeric(v) And Not TypeOf v Is String, "Number", "String")), Text(v)))))
            Next
            Dim book As New XElement(ss + "Workbook", New XAttribute(XNamespace.Xmlns + "ss", ss.NamespaceName),
                                     New XElement(ss + "Worksheet", New XAttribute(ss + "Name", Left(Report.ReportTitle, 31)), table))
            Dim doc As New XDocument(New XProcessingInstruction("mso-application", "progid=""Excel.Sheet"""), book)
            ' Crystal's Excel export writes a binary Excel workbook with the report's layout,
            ' whereas this writes a plain XML spreadsheet of the detail fields.
            doc.Save(FileName)
        End Sub
    End Module

End Namespace
