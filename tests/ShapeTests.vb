''' <summary>
''' Checks the PostScript written for circles, rectangles, rounded rectangles, solid and dashed
''' lines, and ink changes. The shapes here are each wrapped in gsave/grestore. When a fill colour
''' is given, the shape is filled inside a nested gsave before its outline is stroked. Colours are
''' written in the model last set on the PSColor: GR for gray, CL for RGB and CM for CMYK, with each
''' byte divided by 255.
''' </summary>
Public Class ShapeTests

    <Fact, CommaDecimals>
    Sub ShapesAreWrittenWithTheirInks()
        Dim body As String = PageBody(WriteOnePage(
            Sub(d)
                ' The three-argument colour gives 0 0 0 CL, while PSColor(0) gives 0 GR.
                d.DrawCircle(New PointS(70, 525), 2, 15, New PSColor(0, 0, 0))
                ' RGB 255, 0, 51 becomes 1 0 0.2, since 51 / 255 = 0.2.
                d.DrawCircle(New PointS(110, 525), 2, 15, New PSColor(0), New PSColor(255, 0, 51))
                ' A round join is written as setlinejoin 1 and a bevel join as 2.
                d.DrawRectangle(New PointS(50, 580), 200, 10, 1, PSDocument.LineJoin.Round, 10, New PSColor(0))
                ' Gray 191 becomes 0.749, since 191 / 255 = 0.74902.
                d.DrawRectangle(New PointS(50, 555), 200, 10, 1, PSDocument.LineJoin.Bevel, 10, New PSColor(0), New PSColor(191))
                d.DrawRdRectangle(New PointS(380, 405), 50, 200, 2, 3, New PSColor(0))
                ' CMYK 0, 255, 0, 51 becomes 0 1 0 0.2 CM, and the 10.5 roundbox operand keeps its
                ' decimal.
                d.DrawRdRectangle(New PointS(380, 200), 50, 200, 2, 10.5, New PSColor(0), New PSColor(0, 255, 0, 51))
            End Sub))

        Assert.Contains("gsave 0 0 0 CL newpath 2 setlinewidth 70 525 15 0 360 arc stroke grestore" & vbLf, body)
        Assert.Contains("gsave 0 GR newpath 2 setlinewidth 110 525 15 0 360 arc gsave 1 0 0.2 CL fill grestore stroke grestore" & vbLf, body)
        Assert.Contains("gsave 0 GR 1 setlinewidth 1 setlinejoin 10 setmiterlimit newpath 50 580 moveto 200 0 rlineto 0 10 rlineto 200 neg 0 rlineto closepath stroke grestore" & vbLf, body)
        Assert.Contains("2 setlinejoin 10 setmiterlimit newpath 50 555 moveto 200 0 rlineto 0 10 rlineto 200 neg 0 rlineto closepath gsave 0.749 GR fill grestore stroke grestore" & vbLf, body)
        Assert.Contains("gsave 2 setlinewidth 0 GR 380 405 50 200 3 roundbox stroke grestore" & vbLf, body)
        Assert.Contains("gsave 2 setlinewidth 0 GR 380 200 50 200 10.5 roundbox gsave 0 1 0 0.2 CM fill grestore stroke grestore" & vbLf, body)
    End Sub

    <Fact>
    Sub SolidLinesTakeEachCap()
        Dim body As String = PageBody(WriteOnePage(
            Sub(d)
                ' Butt, Round and ProjectingSquare caps are written as setlinecap 0, 1 and 2.
                d.DrawSolidLine(New PointS(10, 1), New PointS(582, 1), 4, PSDocument.LineCap.Butt, New PSColor(0))
                d.DrawSolidLine(New PointS(10, 2), New PointS(582, 2), 4, PSDocument.LineCap.Round, New PSColor(0))
                d.DrawSolidLine(New PointS(10, 3), New PointS(582, 3), 4, PSDocument.LineCap.ProjectingSquare, New PSColor(0))
            End Sub))
        Assert.Contains("gsave newpath 0 GR 0 setlinecap 4 setlinewidth 10 1 moveto 582 1 lineto stroke grestore", body)
        Assert.Contains("1 setlinecap 4 setlinewidth 10 2 moveto", body)
        Assert.Contains("2 setlinecap 4 setlinewidth 10 3 moveto", body)
    End Sub

    <Fact>
    Sub DashedLinesFollowTheDashRules()
        Dim doc As PSDocument = NewDocument()
        StartDocument(doc)
        doc.StartPage()
        ' Gray 198 becomes 0.7765, and the arguments 2, 4, 4 give the dash array [2 4] with offset
        ' 4.
        doc.DrawDashedLine(New PointS(10, 414), New PointS(582, 414), 4, New PSColor(198), 2, 4, 4)
        doc.DrawDashedLine(New PointS(10, 400), New PointS(582, 400), 1, New PSColor(0), 5, 5, 0)
        ' A zero first dash length, a negative second length and a negative offset are each
        ' refused.
        Assert.Throws(Of ArgumentOutOfRangeException)(Sub() doc.DrawDashedLine(New PointS(0, 0), New PointS(1, 1), 1, New PSColor(0), 0, 4, 0))
        Assert.Throws(Of ArgumentOutOfRangeException)(Sub() doc.DrawDashedLine(New PointS(0, 0), New PointS(1, 1), 1, New PSColor(0), 2, -4, 0))
        Assert.Throws(Of ArgumentOutOfRangeException)(Sub() doc.DrawDashedLine(New PointS(0, 0), New PointS(1, 1), 1, New PSColor(0), 2, 4, -1))
        doc.EndPage()
        doc.EndDoc()
        Dim body As String = PageBody(ReadPS(doc))

        Assert.Contains("gsave newpath 0.7765 GR [2 4] 4 setdash 0 setlinecap 4 setlinewidth 10 414 moveto 582 414 lineto stroke grestore" & vbLf, body)
        ' Equal on and off lengths take a one-number array.
        Assert.Contains("[5] 0 setdash", body)
        ' Only the two accepted lines reach the page; the refused calls write nothing.
        Assert.Equal(2, body.Split({"setdash"}, StringSplitOptions.None).Length - 1)
    End Sub

    <Fact>
    Sub ChangeInkWritesTheColourModelThatWasSetLast()
        ' Gray 128 becomes 0.502, since 128 / 255 = 0.50196.
        Dim colour As New PSColor(128)
        Dim body As String = PageBody(WriteOnePage(
            Sub(d)
                d.ChangeInk(colour)
                ' Switching the colour to RGB resets Gray to 0.
                colour.SetRGBColor(255, 0, 51)
                Assert.Equal(CByte(0), colour.Gray)
                d.ChangeInk(colour)
                colour.SetCMYKColor(0, 255, 0, 51)
                d.ChangeInk(colour)
                colour.SetGrayColor(0)
                d.ChangeInk(colour)
                ' A null colour is refused both for ChangeInk and as a shape's outline or fill.
                Assert.Throws(Of ArgumentNullException)(Sub() d.ChangeInk(Nothing))
                Assert.Throws(Of ArgumentNullException)(Sub() d.DrawCircle(New PointS(1, 1), 1, 1, Nothing))
                Assert.Throws(Of ArgumentNullException)(Sub() d.DrawRdRectangle(New PointS(1, 1), 1, 1, 1, 1, New PSColor(0), Nothing))
            End Sub))
        ' The colour code ends in its own line break, so each ink is followed by an empty line.
        Assert.Contains("%%EndPageSetup" & vbLf & "0.502 GR" & vbLf & vbLf & "1 0 0.2 CL" & vbLf & vbLf & "0 1 0 0.2 CM" & vbLf & vbLf & "0 GR" & vbLf & vbLf & "gsave", body)
    End Sub

End Class
