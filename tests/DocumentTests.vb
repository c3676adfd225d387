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

        Assert.StartsWith(Chr(27) & "%-12345X@PJL JOB NAME=""PSWriteNetLib""", ps)
        Assert.Contains("%!PS-Adobe-3.0", ps)
        Assert.Contains("%%BoundingBox: 0 0 612 792", ps)
        Assert.Contains("%%Page: 1 1", ps)
        Assert.Contains("(Hello) 72 700 S", ps)
        Assert.Contains("showpage", ps)
        Assert.Contains("%%Trailer" & vbLf & "%%Pages: 1" & vbLf & "%%EOF", ps)
        Assert.EndsWith(Chr(27) & "%-12345X@PJL EOJ" & vbLf & Chr(27) & "%-12345X", ps)
    End Sub

End Class
