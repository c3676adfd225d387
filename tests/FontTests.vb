''' <summary>
''' Checks how common font names map to PostScript fonts. DefineFont points a name at a resident
''' font, while DefineEmbeddedFont and DefineEmbeddedFontCnt embed font code from a file or a
''' string. Definitions must come before StartDoc. They appear in the resource comments and as
''' prolog resources, and WriteString resolves the common name to the PostScript name. Long resource
''' lists continue on %%+ lines, and unknown names or late definitions are refused.
''' </summary>
Public Class FontTests

    <Fact>
    Sub CommonAndEmbeddedFontsAreSelectedByTheirCommonNames()
        Dim pfa As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid.ToString("N") & ".pfa")
        ' Only the definefont line of this file is expected inside the resource; the header line
        ' and the trailing comment are left out.
        File.WriteAllText(pfa, "%!PS-AdobeFont-1.0: FileFont" & vbLf & "/FileFont /Helvetica findfont definefont pop" & vbLf & "% trailing comment" & vbLf)
        Dim ps As String = WriteOnePage(
            Sub(d)
                d.WriteString(10, 20, "a", 12, "head")
                d.WriteString(10, 40, "b", 10, "body")
                d.WriteString(10, 60, "c", 8, "raw")
                d.WriteString(10, 80, "d", 9, "same")
            End Sub,
            Sub(d)
                d.DefineFont("head", "Helvetica-Bold")
                d.DefineFont("same", "Courier")
                d.DefineEmbeddedFont(pfa, "body", "FileFont")
                ' Unlike the font file, this string keeps its comment line in the resource.
                d.DefineEmbeddedFontCnt("% kept comment" & vbLf & "/TextFont /Times-Roman findfont definefont pop", "raw", "TextFont")
                ' This reuses the common name same, which DefineFont pointed at Courier.
                d.DefineEmbeddedFontCnt("/SameFont /Times-Roman findfont definefont pop", "same", "SameFont")
            End Sub)

        ' Needed resources list every font in the order defined, while supplied resources list
        ' only the embedded ones.
        Assert.Contains("%%DocumentNeededResources:  font Helvetica-Bold Courier FileFont TextFont SameFont" & vbLf, ps)
        Assert.Contains("%%DocumentSuppliedResources:  font FileFont TextFont SameFont" & vbLf, ps)
        Assert.Contains("%%BeginResource: font FileFont" & vbLf & "/FileFont /Helvetica findfont definefont pop" & vbLf & "%%EndResource", ps)
        Assert.Contains("%%BeginResource: font TextFont" & vbLf & "% kept comment" & vbLf & "/TextFont", ps)
        Assert.Contains("(a) 10 20 /Helvetica-Bold 12 SF", ps)
        Assert.Contains("(b) 10 40 /FileFont 10 SF", ps)
        Assert.Contains("(c) 10 60 /TextFont 8 SF", ps)
        ' An embedded font shadows a common font of the same common name.
        Assert.Contains("(d) 10 80 /SameFont 9 SF", ps)
    End Sub

    <Fact>
    Sub ResourceCommentsContinueOnPlusLinesPastTheirLimit()
        ' Thirty names of 14 characters each are too many for one comment line.
        Dim names As List(Of String) = Enumerable.Range(1, 30).Select(Function(i) "Font-Number-" & i.ToString("00")).ToList()
        Dim ps As String = WriteOnePage(Nothing,
            Sub(d)
                For Each name As String In names
                    d.DefineEmbeddedFontCnt("/" & name & " /Helvetica findfont definefont pop", name, name)
                Next
            End Sub)
        For Each comment As String In {"%%DocumentNeededResources:", "%%DocumentSuppliedResources:"}
            Dim lines As String() = ps.Substring(ps.IndexOf(comment)).Split({vbLf}, StringSplitOptions.None)
            ' The second line continues the list with a %%+ font prefix.
            Assert.Equal("%%+ font", lines(1).Substring(0, 8))
            ' Joined together, the two lines hold all thirty names in their original order, so no
            ' name is lost at the wrap.
            Assert.Equal(names, (lines(0) & " " & lines(1)).Split({" "c}, StringSplitOptions.RemoveEmptyEntries).Where(Function(w) w.StartsWith("Font-")).ToList())
            ' The third line starts a new comment, so each list takes exactly two lines.
            Assert.StartsWith("%%", lines(2))
            Assert.DoesNotContain("%%+", lines(2))
        Next
    End Sub

    <Fact>
    Sub UndefinedNamesLateDefinitionsAndBadSourcesAreRefused()
        Dim doc As PSDocument = NewDocument()
        ' A missing font file fails when the font is defined.
        Assert.Throws(Of FileNotFoundException)(Sub() doc.DefineEmbeddedFont(Path.Combine(Path.GetTempPath(), Guid.NewGuid.ToString("N") & ".pfa"), "x", "X"))
        Assert.Throws(Of ArgumentNullException)(Sub() doc.DefineEmbeddedFontCnt(Nothing, "x", "X"))
        ' Nothing gives ArgumentNullException, while empty font code gives ArgumentException.
        Assert.Throws(Of ArgumentException)(Sub() doc.DefineEmbeddedFontCnt("", "x", "X"))
        doc.DefineFont("known", "Helvetica")
        StartDocument(doc)
        doc.StartPage()
        ' An undefined common name in WriteString gives NotSupportedException, not an argument
        ' exception.
        Assert.Throws(Of NotSupportedException)(Sub() doc.WriteString(1, 1, "x", 10, "unknown"))
        Assert.Throws(Of NotSupportedException)(Sub() doc.DefineFont("late", "Courier"))
        Assert.Throws(Of NotSupportedException)(Sub() doc.DefineEmbeddedFontCnt("/L /Courier findfont definefont pop", "late", "L"))
        ' A late file-based definition is refused even though the file exists.
        Assert.Throws(Of NotSupportedException)(Sub() doc.DefineEmbeddedFont(doc.PSOutputFileName, "late", "L"))
        doc.WriteString(1, 1, "x", 10, "known")
        doc.EndPage()
        doc.EndDoc()
    End Sub

End Class
