''' <summary>
''' Checks pie charts. DefinePieChart, called before StartDoc, writes the piechart_ops procset with
''' the title and label fonts. Each DrawPieChart writes the title, the two font sizes, the slices as
''' label and fraction pairs, then the centre and radius before calling DrawPieChart. Both calls are
''' refused once the document has started.
''' </summary>
Public Class PieChartTests

    Private Shared Sub DefineShareChart(ByVal d As PSDocument)
        ' PieChart is a structure, so its fields can be set without New.
        Dim chart As PSDocument.PieChart
        chart.Title = "Share (%)"
        chart.TitleFontName = "Helvetica-Bold"
        chart.TitleFontSz = 12
        chart.LabelFontName = "Helvetica"
        chart.LabelFontSz = 10
        d.DefinePieChart(chart)
    End Sub

    <Fact, CommaDecimals>
    Sub SlicesAreWrittenAsFractionsAndZeroSlicesSuppressedOnRequest()
        Dim slices(2) As PSDocument.PieChartSlice
        ' Percentages are written as fractions, so 85 becomes 0.85.
        slices(0).Label = "A" : slices(0).Percentage = 85
        ' Parentheses in labels are escaped with backslashes, and the % in the title is escaped
        ' too.
        slices(1).Label = "B (b)" : slices(1).Percentage = 15
        slices(2).Label = "C" : slices(2).Percentage = 0
        Dim ps As String = WriteOnePage(
            Sub(d)
                d.DrawPieChart(New PointS(440, 734), slices, 50)
                ' Passing True leaves out the zero slice C.
                d.DrawPieChart(New PointS(100, 100), slices, 40, True)
            End Sub, AddressOf DefineShareChart)

        Assert.Contains("%%BeginResource: procset piechart_ops 1.0 0", ps)
        Assert.Contains("/Helvetica-Bold findfont titleps scalefont setfont", ps)
        Assert.Contains("/Helvetica findfont labelps scalefont setfont", ps)
        Dim body As String = PageBody(ps)
        ' The 12 and 10 after the title are the title and label font sizes.
        Assert.Contains("%Drawing pie chart" & vbLf & "(Share \(\%\)) 12 10" & vbLf & "[ [(A) 0.85 ]" & vbLf & "[(B \(b\)) 0.15 ]" & vbLf & "[(C) 0 ]" & vbLf & "] 440 734 50 DrawPieChart", body)
        Assert.Contains("[ [(A) 0.85 ]" & vbLf & "[(B \(b\)) 0.15 ]" & vbLf & "] 100 100 40 DrawPieChart", body)
    End Sub

    <Fact>
    Sub PieChartsMustBeDefinedBeforeStartDoc()
        Dim slices() As PSDocument.PieChartSlice = {New PSDocument.PieChartSlice With {.Label = "A", .Percentage = 100}}
        Dim ps As String = WriteOnePage(
            Sub(d)
                ' Drawing is refused without a prior definition.
                Assert.Throws(Of NotSupportedException)(Sub() d.DrawPieChart(New PointS(1, 1), slices, 10))
                ' Defining after StartDoc is refused as well.
                Assert.Throws(Of NotSupportedException)(Sub() DefineShareChart(d))
            End Sub)
        ' Neither refused call leaves anything in the file.
        Assert.DoesNotContain("piechart_ops", ps)
        Assert.DoesNotContain("DrawPieChart", ps)
    End Sub

End Class
