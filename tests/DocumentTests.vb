''' <summary>
''' Drives PSDocument through StartDoc, StartPage/EndPage pairs and EndDoc. It checks the structure
''' comments, the PJL wrapper, the page device setup, the events, and the refusals when calls come
''' out of order. Settings chosen at StartDoc (paper, orientation, copies, duplex) reach the header
''' bounding box and setpagedevice. A paper source change made during a page is written only at the
''' next StartPage. PJL lines given before StartDoc are written only when StartDoc asks for PJL, and
''' no more can be added once the document has started.
''' </summary>
Public Class DocumentTests

    <Fact>
    Sub WritesHeaderPagesAndTrailer()
        Dim doc As PSDocument = NewDocument()
        StartDocument(doc, usePJL:=True)
        doc.StartPage()
        doc.WriteRaw("(Hello) 72 700 S")
        doc.EndPage()
        doc.EndDoc()
        Dim ps As String = ReadPS(doc)

        ' With PJL on, the file opens with the escape-prefixed exit sequence, the job name lines
        ' and the switch to PostScript, all before the PostScript header.
        Assert.StartsWith(Chr(27) & "%-12345X@PJL JOB NAME=""PSWriteNetLib""" & vbLf & "@PJL COMMENT DSSC JOB NAME=""PSWriteNetLib""" & vbLf & "@PJL ENTER LANGUAGE = POSTSCRIPT" & vbLf & "%!PS-Adobe-3.0" & vbLf & "%%Title: Test", ps)
        Assert.Contains("%%BoundingBox: 0 0 612 792", ps)
        ' Each page body sits between save and restore, so state changed on one page does not
        ' carry into the next.
        Assert.Contains("%%Page: 1 1" & vbLf & "%%BeginPageSetup" & vbLf & "save" & vbLf & "%%EndPageSetup" & vbLf & "(Hello) 72 700 S", ps)
        Assert.Contains("%EndPage: 1" & vbLf & "restore" & vbLf & "showpage", ps)
        ' The trailer reports the page count, and PJL ends the job after %%EOF.
        Assert.EndsWith("%%Trailer" & vbLf & "%%Pages: 1" & vbLf & "%%EOF" & vbLf & Chr(27) & "%-12345X@PJL EOJ" & vbLf & Chr(27) & "%-12345X", ps)
    End Sub

    <Fact>
    Sub PaperSizeOrientationCopiesAndDuplexReachTheHeaderAndSetup()
        Dim doc As PSDocument = NewDocument()
        StartDocument(doc, PSDocument.DocumentOrientation.Landscape, pageSize:=PSDocument.PaperSize.A4, duplex:=True, numCopies:=2)
        doc.EndDoc()
        Dim ps As String = ReadPS(doc)
        ' Landscape A4 is written as 842 by 595 points in both the bounding box and the page size.
        Assert.Contains("%%BoundingBox: 0 0 842 595", ps)
        Assert.Contains("%%Orientation: Landscape", ps)
        ' With duplex and two copies asked for, the setup writes /NumCopies 2, /Duplex true and
        ' /Tumble true, and MediaType is Plain when no paper source is set.
        Assert.Contains("<< /NumCopies 2 /Duplex true /Tumble true /PageSize[842 595] /MediaType (Plain) >> setpagedevice", ps)
        ' Without usePJL, no escape character appears anywhere in the file.
        Assert.DoesNotContain(ChrW(27).ToString, ps)

        ' NONE takes Letter's size, the library's default paper.
        doc = NewDocument()
        StartDocument(doc, pageSize:=PSDocument.PaperSize.NONE)
        Assert.Equal(612.0F, doc.PageWidth)
        Assert.Equal(792.0F, doc.PageHeight)
        doc.EndDoc()
    End Sub

    <Fact>
    Sub LandscapePageAndPaperSourceChangeApplyOnTheNextPage()
        Dim doc As PSDocument = NewDocument()
        StartDocument(doc)
        doc.StartPage()
        doc.ChangePaperSource("Tray2")
        doc.EndPage()
        doc.StartPage(True, PSDocument.DocumentOrientation.Landscape)
        doc.EndPage()
        doc.EndDoc()
        Dim ps As String = ReadPS(doc)
        ' Page 1 runs from its %%Page comment up to page 2's; page 2 runs to the end of the file.
        Dim page1 As String = ps.Substring(ps.IndexOf("%%Page: 1 1"), ps.IndexOf("%%Page: 2 2") - ps.IndexOf("%%Page: 1 1"))
        Dim page2 As String = ps.Substring(ps.IndexOf("%%Page: 2 2"))

        ' The paper source change made while page 1 is open is not written into page 1.
        Assert.DoesNotContain("Tray2", page1)
        ' At the next StartPage the source change is written with the current settings: one copy,
        ' no duplex, portrait Letter at 612 by 792, and MediaType set to the tray name.
        Assert.Contains("%Changing Paper Source: Tray2" & vbLf & "<< /NumCopies 1 /Duplex false /Tumble false /PageSize[612 792] /MediaType (Tray2) >> setpagedevice", page2)
        ' The landscape page gets its own bounding box and orientation comments with the size
        ' swapped to 792 by 612. A second setpagedevice follows with that size, still on Tray2.
        Assert.Contains("%%PageBoundingBox: 0 0 792 612" & vbLf & "%%PageOrientation: Landscape", page2)
        Assert.Contains("/PageSize[792 612] /MediaType (Tray2) >> setpagedevice", page2)
        Assert.Equal("Tray2", doc.CurrentPaperSource)
    End Sub

    <Fact>
    Sub CustomPrintJobLanguageLinesAreWrittenOnlyWhenStartDocAsksForThem()
        Dim doc As PSDocument = NewDocument()
        doc.AddPrintJobLanguageInstructions({"@PJL ONE", "@PJL TWO"})
        StartDocument(doc, usePJL:=True)
        ' Once StartDoc has run, further PJL lines are refused.
        Assert.Throws(Of NotSupportedException)(Sub() doc.AddPrintJobLanguageInstructions({"@PJL X", "@PJL Y"}))
        doc.EndDoc()
        ' The custom lines open the file in place of the default escape and job name header.
        Assert.StartsWith("@PJL ONE" & vbLf & "@PJL TWO" & vbLf & "%!PS-Adobe-3.0", ReadPS(doc))

        doc = NewDocument()
        doc.AddPrintJobLanguageInstructions({"@PJL ONE", "@PJL TWO"})
        StartDocument(doc, usePJL:=False)
        doc.EndDoc()
        Assert.StartsWith("%!PS-Adobe-3.0", ReadPS(doc))
    End Sub

    <Fact>
    Sub RaisesNewPageAndDocumentCompleteWithTheirNumbers()
        Dim doc As PSDocument = NewDocument()
        Dim pages As New List(Of Integer)
        Dim total As Integer = -1
        AddHandler doc.NewPage_Created, Sub(sender, e) pages.Add(e.CurrentPageNumber)
        AddHandler doc.Document_Complete, Sub(sender, e) total = e.PageCount
        StartDocument(doc)
        doc.StartPage()
        doc.EndPage()
        doc.StartPage()
        doc.EndPage()
        ' Document_Complete has not fired yet, so total still holds its -1 starting value.
        Assert.Equal(-1, total)
        doc.EndDoc()
        ' NewPage_Created fired once for each StartPage, numbering pages from 1.
        Assert.Equal({1, 2}, pages)
        Assert.Equal(2, total)
        Assert.False(doc.DocumentInProgress)
    End Sub

    <Fact>
    Sub WriteCallsOutsideADocumentAreRefused()
        Dim doc As PSDocument = NewDocument()
        Dim calls As New List(Of Action) From {
            Sub() doc.StartPage(), Sub() doc.EndPage(), Sub() doc.EndDoc(), Sub() doc.WriteRaw("x"),
            Sub() doc.ChangePaperSource("Tray2"), Sub() doc.WriteString(1, 1, "x"),
            Sub() doc.DrawCircle(New PointS(1, 1), 1, 1, New PSColor(0)), Sub() doc.ChangeInk(New PSColor(0)),
            Sub() doc.WriteForm("f"), Sub() doc.WriteParagraph(1, 1, "x", 10, 10, "f", 10)}
        ' Before StartDoc, each of these page and drawing calls throws.
        For Each c As Action In calls
            Assert.Throws(Of NotSupportedException)(c)
        Next
        ' A comment line before StartDoc is dropped silently instead of being refused.
        doc.WriteCommentLine("dropped before StartDoc")

        StartDocument(doc)
        ' A second StartDoc while a document is in progress is refused.
        Assert.Throws(Of NotSupportedException)(Sub() doc.StartDoc(PSDocument.DocumentOrientation.Portrait))
        doc.WriteCommentLine("kept")
        doc.EndDoc()
        ' After EndDoc, the same calls are refused again.
        For Each c As Action In calls
            Assert.Throws(Of NotSupportedException)(c)
        Next
        Dim ps As String = ReadPS(doc)
        Assert.DoesNotContain("dropped", ps)
        ' A comment line is written as % followed by its text, on a line of its own.
        Assert.Contains(vbLf & "%kept" & vbLf, ps)
    End Sub

    <Fact>
    Sub OutputFolderMustExist()
        Assert.Throws(Of DirectoryNotFoundException)(Function() New PSDocument(Path.Combine(Path.GetTempPath(), Guid.NewGuid.ToString("N"), "out.ps")))
        ' An empty path also fails with DirectoryNotFoundException.
        Assert.Throws(Of DirectoryNotFoundException)(Function() New PSDocument(""))
    End Sub

End Class
