' Checks PSForm, a cached PostScript form. Drawing calls made on a form before StartDoc are
' collected into its PaintProc and written once as a form resource in the prolog. Each WriteForm
' on a page then emits a translate and execform inside gsave/grestore. A form can also be fed from
' an EPS file, EPS text or PaintProcCode lines, and can be scaled or given a matrix. Forms must be
' in PSForms before StartDoc; after that, the drawing calls tried on them are refused, and a form
' with no drawing code makes StartDoc fail.
Imports System.Drawing

Public Class FormTests

    ''' <summary>
    ''' BoundingBox(origin, 100, 200) is written as /BBox [0 0 200 100], so the last argument gives
    ''' the right edge and the middle one the top.
    ''' </summary>
    Private Shared Function Box() As BoundingBox
        Return New BoundingBox(New PointS(0, 0), 100, 200)
    End Function

    <Fact>
    Sub FormDrawnWithMethodsIsDefinedOnceAndCalledWhereAsked()
        ' A one-pixel bitmap keeps the embedded image data to a single hex row.
        Dim dot As New PSImage(New Bitmap(1, 1), "dot")
        Dim ps As String = WriteOnePage(
            Sub(d)
                d.WriteForm("card")
                ' Without a position the form is placed at 0 0, as the first translate shows.
                d.WriteForm("card", New PointS(72, 100))
            End Sub,
            Sub(d)
                d.DefineFont("sans", "Helvetica")
                Dim form As New PSForm(d, "card", Box())
                form.WriteString(10, 80, "Title", 12, "sans")
                form.DrawCircle(New PointS(50, 50), 1.5F, 25, New PSColor(0), New PSColor(196, 124, 78))
                form.DrawRectangle(New PointS(5, 5), 190, 90, 1, PSDocument.LineJoin.Miter, 10, New PSColor(0))
                form.WriteImage(dot, New PointS(38, 25))
                form.WritePostNetBarCode(New PointS(10, 10), 20, "123456789123")
                form.WriteRaw("% raw line")
                d.PSForms.Add(form)
            End Sub)
        Dim prolog As String = ps.Substring(0, ps.IndexOf("%%EndProlog"))
        Dim definition As String = prolog.Substring(prolog.IndexOf("%%BeginResource: form card"))

        ' Image data used by the form is defined in the prolog ahead of the form resource whose
        ' PaintProc reads it.
        Assert.True(prolog.IndexOf("/dotImageData") < prolog.IndexOf("%%BeginResource: form card"))
        Assert.Contains("/card" & vbLf & "<< /FormType 1" & vbLf & "   /BBox [0 0 200 100]" & vbLf & "   /Matrix [1 0 0 1 0 0]" & vbLf & "   /PaintProc", definition)
        Assert.Contains("(Title) 10 80 /Helvetica 12 SF" & vbLf, definition)
        ' The fill colour 196, 124, 78 is written as each channel over 255, rounded to four
        ' places: 196 / 255 = 0.7686.
        Assert.Contains("50 50 25 0 360 arc gsave 0.7686 0.4863 0.3059 CL fill grestore", definition)
        Assert.Contains("5 5 moveto 190 0 rlineto", definition)
        Assert.Contains("       38 25 translate" & vbLf, definition)
        Assert.Contains("dotImageData i get", definition)
        Assert.Contains("gsave /USPSBarCode 20 selectfont (/123456789123/) 10 10 S grestore" & vbLf, definition)
        ' The collected code ends with the raw line and a blank line, then the ostate restore that
        ' pairs with the save opening the PaintProc.
        Assert.Contains("% raw line" & vbLf & vbLf & "       ostate restore", definition)
        Dim body As String = PageBody(ps)
        Assert.Contains("% Calling form: card" & vbLf & "gsave" & vbLf & "0 0 translate" & vbLf & "card execform" & vbLf & "grestore", body)
        Assert.Contains("gsave" & vbLf & "72 100 translate" & vbLf & "card execform" & vbLf & "grestore", body)
        ' The page only calls the form; its drawing code is never repeated in the page body.
        Assert.DoesNotContain("(Title)", body)
    End Sub

    <Fact>
    Sub FormsFromAnEpsFileEpsTextAndPaintProcCodeLines()
        Dim eps As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid.ToString("N") & ".eps")
        File.WriteAllText(eps, "%!PS-Adobe-3.0 EPSF-3.0" & vbLf & "%%BoundingBox: 0 0 50 50" & vbLf & "0 0 50 50 rectfill showpage" & vbLf)
        Dim doc As PSDocument = NewDocument()
        doc.PSForms.Add(New PSForm(doc, "fromfile", eps, Box()))
        Dim fromText As New PSForm(doc, "fromtext", Box())
        fromText.EPSDataString = "0 0 moveto"
        ' A second assignment to EPSDataString appends to the first, so the form holds 0 0 moveto
        ' 20 20 lineto stroke on one line.
        fromText.EPSDataString = " 20 20 lineto stroke"
        doc.PSForms.Add(fromText)
        Dim fromLines As New PSForm(doc, "fromlines", Box())
        ' This two-line array is accepted, while a one-line array is refused in the last test.
        fromLines.PaintProcCode = {"newpath", "0 0 moveto 5 5 lineto stroke"}
        doc.PSForms.Add(fromLines)
        StartDocument(doc)
        doc.StartPage()
        doc.WriteForm("fromfile")
        doc.WriteForm("fromtext", New PointS(10, 10))
        doc.WriteForm("fromlines", New PointS(20, 20))
        doc.EndPage()
        doc.EndDoc()
        Dim ps As String = ReadPS(doc)

        ' The EPS file is embedded verbatim between BeginDocument and EndDocument and closed by
        ' *EOD*. Each call rewinds the form's data and executes it.
        Assert.Contains("%%BeginDocument: (" & Path.GetFileName(eps) & ")" & vbLf & "%!PS-Adobe-3.0 EPSF-3.0" & vbLf & "%%BoundingBox: 0 0 50 50" & vbLf & "0 0 50 50 rectfill showpage" & vbLf & "%%EndDocument" & vbLf & "*EOD*", ps)
        Assert.Contains("fromfileData 0 setfileposition fromfileData cvx exec", ps)
        Assert.Contains("%%BeginDocument: (fromtext)" & vbLf & "0 0 moveto 20 20 lineto stroke" & vbLf & "%%EndDocument", ps)
        Assert.Contains("fromtextData 0 setfileposition fromtextData cvx exec", ps)
        Assert.Contains("%%Title: (Standard Form fromlines)", ps)
        Assert.Contains("            newpath" & vbLf & "            0 0 moveto 5 5 lineto stroke" & vbLf & "       ostate restore", ps)
        Dim body As String = PageBody(ps)
        Assert.Contains("fromfile execform", body)
        Assert.Contains("10 10 translate" & vbLf & "fromtext execform", body)
        Assert.Contains("20 20 translate" & vbLf & "fromlines execform", body)
        ' The EPS file's filled square paints the page's lower-left corner.
        Dim page As Byte()() = RenderPages(doc.PSOutputFileName, 10)(0)
        ' At 10 dpi the 50-point square is about 50 / 72 × 10 ≈ 7 pixels wide. So the pixel three
        ' rows up from the bottom and three columns in must be dark.
        Assert.True(page(page.Length - 3)(3) < 128)
    End Sub

    <Fact, CommaDecimals>
    Sub ScaleMatrixAndRemovedInstructionsShapeThePaintProc()
        Dim ps As String = WriteOnePage(Nothing,
            Sub(d)
                ' An origin of 0.5 0 with 100 and 200 gives /BBox [0.5 0 200 100].
                Dim form As New PSForm(d, "scaled", New BoundingBox(New PointS(0.5, 0), 100, 200))
                form.WriteRaw("% removed")
                ' Clearing removes what was written so far, and later writes are kept.
                form.RemoveAllDrawingInstructions()
                form.WriteRaw("% kept")
                form.ScaleForm(2, 0.5)
                ' A second ScaleForm replaces the first, so only 0.5 2 scale is written.
                form.ScaleForm(0.5, 2)
                form.TransformationMatrix = New TMatrix(1, 0, 0, 1, 10.5, 20)
                ' A matrix of Nothing is refused.
                Assert.Throws(Of ArgumentNullException)(Sub() form.TransformationMatrix = Nothing)
                d.PSForms.Add(form)
            End Sub)

        Assert.Contains("/BBox [0.5 0 200 100]" & vbLf & "   /Matrix [1 0 0 1 10.5 20]", ps)
        ' The scale comes right after the ostate save and before the kept drawing code.
        Assert.Contains("/ostate save def" & vbLf & "       0.5 2 scale" & vbLf & "% kept" & vbLf, ps)
        Assert.DoesNotContain("% removed", ps)
        Assert.DoesNotContain("2 0.5 scale", ps)
    End Sub

    <Fact>
    Sub FilledRoundedRectangleReachesTheFormBeforeStartDoc()
        Dim doc As PSDocument = NewDocument()
        Dim form As New PSForm(doc, "rounded", Box())
        ' Here 2 becomes the line width and 4 the last operand of roundbox.
        form.DrawRdRectangle(New PointS(10, 10), 50, 20, 2, 4, New PSColor(0), New PSColor(0, 0, 255))
        doc.PSForms.Add(form)
        StartDocument(doc)
        ' Once the document has started, the form's drawing code can no longer change.
        Assert.Throws(Of NotSupportedException)(Sub() form.DrawRdRectangle(New PointS(10, 10), 50, 20, 2, 4, New PSColor(0), New PSColor(0, 0, 255)))
        doc.EndDoc()

        Dim ps As String = ReadPS(doc)
        Dim definition As String = ps.Substring(ps.IndexOf("%%BeginResource: form rounded"))
        ' Blue 0, 0, 255 becomes 0 0 1 CL. It is filled inside a nested gsave so the fill colour
        ' does not carry over to the black stroke.
        Assert.Contains("gsave 2 setlinewidth 0 GR 10 10 50 20 4 roundbox gsave 0 0 1 CL fill grestore stroke grestore", definition.Substring(0, definition.IndexOf("%%EndResource")))
    End Sub

    <Fact>
    Sub LateFormsUnknownNamesAndLateFormCallsAreRefused()
        Dim doc As PSDocument = NewDocument()
        ' A missing EPS file fails when the form is constructed.
        Assert.Throws(Of FileNotFoundException)(Function() New PSForm(doc, "eps", Path.Combine(Path.GetTempPath(), Guid.NewGuid.ToString("N") & ".eps"), Box()))
        Dim form As New PSForm(doc, "early", Box())
        ' A one-line PaintProcCode is refused.
        Assert.Throws(Of ArgumentException)(Sub() form.PaintProcCode = {"one line"})
        form.WriteRaw("0 0 moveto")
        StartDocument(doc)
        doc.StartPage()
        ' A form that was not in PSForms when StartDoc ran is unknown to WriteForm and gives
        ' ArgumentOutOfRangeException.
        Assert.Throws(Of ArgumentOutOfRangeException)(Sub() doc.WriteForm("early"))
        doc.PSForms.Add(form)
        ' Adding the form after StartDoc still leaves it unusable, now with NotSupportedException.
        Assert.Throws(Of NotSupportedException)(Sub() doc.WriteForm("early", New PointS(1, 1)))
        ' A name never added to PSForms gives ArgumentException.
        Assert.Throws(Of ArgumentException)(Sub() doc.WriteForm("unknown"))
        doc.EndPage()
        doc.EndDoc()

        Dim started As PSDocument = NewDocument()
        Dim drawn As New PSForm(started, "drawn", Box())
        drawn.WriteRaw("0 0 moveto")
        started.PSForms.Add(drawn)
        StartDocument(started)
        Dim calls As New List(Of Action) From {
            Sub() drawn.WriteString(1, 1, "x"), Sub() drawn.WriteRaw("x"), Sub() drawn.ScaleForm(2, 2),
            Sub() drawn.RemoveAllDrawingInstructions(), Sub() drawn.DrawRdRectangle(New PointS(1, 1), 1, 1, 1, 1, New PSColor(0)),
            Sub() drawn.DrawCircle(New PointS(1, 1), 1, 1, New PSColor(0)), Sub() drawn.ChangeInk(New PSColor(0)),
            Sub() drawn.WriteImage(New PSImage(New Bitmap(1, 1), "i"), New PointS(1, 1)),
            Sub() drawn.WritePostNetBarCode(New PointS(1, 1), 20, "123456789123")}
        ' Each drawing call on a form is refused once its document has started.
        For Each c As Action In calls
            Assert.Throws(Of NotSupportedException)(c)
        Next
        started.EndDoc()

        ' A form with no drawing code cannot be written.
        Dim empty As PSDocument = NewDocument()
        empty.PSForms.Add(New PSForm(empty, "empty", Box()))
        ' StartDoc fails when it reaches a form with no drawing code.
        Assert.Throws(Of NotSupportedException)(Sub() StartDocument(empty))
    End Sub

End Class
