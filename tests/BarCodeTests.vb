''' <summary>
''' Checks the POSTNET bar code writer on both pages and forms. It checks that the bar code font
''' resource is embedded in the prolog and that the page selects that font and shows the twelve
''' digits framed by slashes. It then renders the page and checks that the bars are the expected
''' tall and short ones. The second test checks that only twelve-digit values, with surrounding
''' spaces trimmed, are accepted before and after StartDoc.
''' </summary>
Public Class BarCodeTests

    ''' <summary>The POSTNET code of each digit, five bars from left to right: 1 tall, 0 short.</summary>
    Private Shared ReadOnly DigitBars As String() = {"11000", "00011", "00101", "00110", "01001", "01010", "01100", "10001", "10010", "10100"}

    <Fact>
    Sub BarCodeIsDrawnWithTheEmbeddedUSPSBarCodeFont()
        Dim doc As PSDocument = NewDocument()
        StartDocument(doc)
        doc.StartPage()
        doc.WritePostNetBarCode(New PointS(50, 354), 20, "123456789123")
        doc.EndPage()
        doc.EndDoc()
        Dim ps As String = ReadPS(doc)
        Dim font As String = ps.Substring(ps.IndexOf("%%BeginResource: font USPSBarCode"))
        Assert.Contains("/USPSBarCode exch definefont pop" & vbLf & "%%EndResource", font)
        ' The font resource must close before the prolog ends, because the page body selects the
        ' font by name.
        Assert.True(font.IndexOf("%%EndResource") < font.IndexOf("%%EndProlog"))
        Assert.Contains("gsave /USPSBarCode 20 selectfont (/123456789123/) 50 354 S grestore", PageBody(ps))

        ' Rendered, the page shows a frame bar, five bars a digit, and a frame bar.
        Dim page As Byte()() = RenderPages(doc.PSOutputFileName, 300)(0)
        ' Scans the 300 dpi render column by column. A column's dark count is how many of its
        ' pixels are below 128, and each run of dark columns is one bar.
        Dim heights As New List(Of Integer)
        Dim inBar As Boolean = False
        For Each dark As Integer In Enumerable.Range(0, page(0).Length).Select(Function(x) page.Count(Function(row) row(x) < 128))
            ' A dark column after a light one opens a new bar.
            If dark > 0 AndAlso Not inBar Then heights.Add(dark)
            ' The bar's height is the tallest of its columns, so softer edge columns don't shorten
            ' it.
            If dark > 0 Then heights(heights.Count - 1) = Math.Max(heights.Last(), dark)
            inBar = dark > 0
        Next
        Dim tallest As Integer = heights.Max()
        ' A bar taller than 70 % of the tallest bar counts as tall (1); any other bar counts as
        ' short (0). For example, with a tallest bar of 60 pixels, the limit is 42, so a 25-pixel
        ' bar gives 0.
        Dim bars As String = String.Concat(heights.Select(Function(h) If(h > tallest * 0.7, "1", "0")))
        ' The expected pattern is a tall frame bar, five bars per digit from DigitBars, and a
        ' closing tall bar: 1 + 12 × 5 + 1 = 62 bars in all.
        Assert.Equal("1" & String.Concat("123456789123".Select(Function(c) DigitBars(Val(c)))) & "1", bars)
        ' Short bars must average between 30 % and 50 % of the tallest bar.
        Assert.InRange(heights.Where(Function(h) h <= tallest * 0.7).Average() / tallest, 0.3, 0.5)
    End Sub

    <Fact>
    Sub OnlyTwelveDigitsAreAccepted()
        Dim doc As PSDocument = NewDocument()
        Dim form As New PSForm(doc, "f", New BoundingBox(New PointS(0, 0), 10, 10))
        ' These values are too short, too long, and twelve characters with a non-digit.
        Dim badValues As String() = {"12345", "1234567890123", "12345678901a"}
        For i As Integer = 0 To badValues.Length - 1
            Dim bad As String = badValues(i)
            ' A form refuses bad values while it is still collecting drawing code before StartDoc.
            Assert.Throws(Of ArgumentException)(Sub() form.WritePostNetBarCode(New PointS(0, 0), 20, bad))
        Next
        ' Surrounding spaces are trimmed, since the output shows exactly (/123456789012/).
        form.WritePostNetBarCode(New PointS(0, 0), 20, " 123456789012 ")
        doc.PSForms.Add(form)
        StartDocument(doc)
        doc.StartPage()
        For i As Integer = 0 To badValues.Length - 1
            Dim bad As String = badValues(i)
            ' The page writer applies the same rule as the form.
            Assert.Throws(Of ArgumentException)(Sub() doc.WritePostNetBarCode(New PointS(0, 0), 20, bad))
        Next
        doc.WritePostNetBarCode(New PointS(0, 0), 20, " 210987654321 ")
        doc.EndPage()
        doc.EndDoc()
        Dim ps As String = ReadPS(doc)
        Assert.Contains("(/123456789012/) 0 0 S", ps)
        Assert.Contains("(/210987654321/) 0 0 S", ps)
    End Sub

End Class
