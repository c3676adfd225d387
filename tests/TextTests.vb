''' <summary>
''' Checks the PostScript that PSDocument's text calls write, mostly by writing one page and
''' searching its body for exact operator lines. It covers each WriteString form and its centred,
''' right-justified and underlined variants, paragraph wrapping through BreakIntoLines, escaping by
''' CleanString, and the length at which string commands refuse their text.
''' </summary>
Public Class TextTests

    Private Shared Sub DefineHelvetica(ByVal d As PSDocument)
        d.DefineFont("sans", "Helvetica")
    End Sub

    ''' <summary>
    ''' Under CommaDecimals the spacing values 1.6, 1.4 and 0.5 must still appear with a point, so
    ''' the number formatting does not follow the thread's culture.
    ''' </summary>
    <Fact, CommaDecimals>
    Sub EachWriteStringFormWritesItsOperator()
        Dim ps As String = WriteOnePage(
            Sub(d)
                d.WriteString(10, 20, "current")
                d.WriteString(10, 20, "sized", 12, "sans")
                d.WriteString(10, 20, "mirror", New TMatrix(12, 0, 0, -12, 0, 0), "sans")
                d.WriteString(10, 20, "spaced", 12, "sans", 1.6)
                d.WriteString(10, 20, "both", 12, "sans", 1.4, 0.5)
                Assert.True(d.WriteStringCN(10, 20, "centred", 12, "sans"))
                d.WriteStringRJ(10, 20, "right", 12, "sans")
                ' With an empty font name WriteStringRJ writes nothing; the DoesNotContain check
                ' below confirms that this text never reaches the page.
                d.WriteStringRJ(10, 20, "no font", 12, "")
                d.WriteStringUL(10, 20, "under", 12, "sans")
            End Sub, AddressOf DefineHelvetica)
        Dim body As String = PageBody(ps)

        Assert.Contains("(current) 10 20 S" & vbLf, body)
        Assert.Contains("(sized) 10 20 /Helvetica 12 SF" & vbLf, body)
        Assert.Contains("(mirror) 10 20 /Helvetica [12 0 0 -12 0 0] SF" & vbLf, body)
        Assert.Contains("1.6 0 (spaced) 10 20 /Helvetica 12 SFAJ" & vbLf, body)
        Assert.Contains("1.4 0.5 (both) 10 20 /Helvetica 12 SFAJ" & vbLf, body)
        Assert.Contains("/Helvetica 12 selectfont (centred) 10 20  CS" & vbLf, body)
        Assert.Contains("/Helvetica 12 selectfont (right) 10 20 RS" & vbLf, body)
        Assert.DoesNotContain("no font", body)
        Assert.Contains("/Helvetica 12 selectfont (under) 10 20 SU" & vbLf, body)
    End Sub

    <Fact>
    Sub ParagraphIsWrappedByBreakIntoLines()
        Dim words As String = String.Join(" ", Enumerable.Range(1, 45).Select(Function(i) "w" & i.ToString))
        ' The expected text shows each number's role: 50 is the left x of every line, 700 the
        ' first baseline, 400 the width handed to BreakIntoLines and 13 the drop subtracted from
        ' yline after each line.
        Dim ps As String = WriteOnePage(Sub(d) d.WriteParagraph(50, 700, words, 400, 13, "sans", 12), AddressOf DefineHelvetica)

        Assert.Contains("/BreakIntoLines", ps)
        Assert.Contains("gsave /Helvetica 12 selectfont /yline 700 def (w1 w2 ", ps)
        ' The string is continued with a backslash after every twentieth word.
        Assert.Contains(" w20 \" & vbLf & "w21 ", ps)
        Assert.Contains(" w40 \" & vbLf & "w41 ", ps)
        Assert.Contains("w45 )" & vbLf & "400 { 50 yline moveto show /yline yline 13 sub def}" & vbLf & "BreakIntoLines grestore", ps)
    End Sub

    <Fact>
    Sub CleanStringEscapesPostScriptSpecialsAndDropsBreaks()
        Dim doc As PSDocument = NewDocument()
        ' Parentheses, backslash and percent each gain a backslash, while CR, LF, tab and form
        ' feed are dropped.
        Assert.Equal("a\(b\)\\c\%d", doc.CleanString("a(b)\c%" & vbCr & vbLf & vbTab & Chr(12) & "d"))
        Assert.Equal("", doc.CleanString(Nothing))

        Dim ps As String = WriteOnePage(Sub(d) d.WriteString(1, 2, "(50%) \ ok", 10, "sans"), AddressOf DefineHelvetica)
        Assert.Contains("(\(50\%\) \\ ok) 1 2 /Helvetica 10 SF", ps)
    End Sub

    <Fact>
    Sub StringCommandsStopBelow65533Characters()
        Dim doc As PSDocument = NewDocument()
        doc.DefineFont("sans", "Helvetica")
        StartDocument(doc)
        doc.StartPage()
        ' "(" & text & ") 0 0 S" is 8 characters longer than the text.
        doc.WriteString(0, 0, New String("x"c, 65524))
        ' 65525 characters make a 65533-character command, the first length refused; 65524 gives
        ' 65532 and is accepted.
        Assert.Throws(Of ArgumentOutOfRangeException)(Sub() doc.WriteString(0, 0, New String("x"c, 65525)))
        ' Each "(" is escaped to "\(", so 40000 input characters become 80000 in the command, past
        ' the limit although the input alone is below it.
        Assert.Throws(Of ArgumentOutOfRangeException)(Sub() doc.WriteString(0, 0, New String("("c, 40000), 10, "sans"))
        Assert.Throws(Of ArgumentOutOfRangeException)(Sub() doc.WriteStringUL(0, 0, New String("x"c, 65533), 10, "sans"))
        doc.EndPage()
        doc.EndDoc()
        Assert.Contains("(" & New String("x"c, 65524) & ") 0 0 S", ReadPS(doc))

        Dim formDoc As PSDocument = NewDocument()
        Dim onForm As New PSForm(formDoc, "f", New BoundingBox(New PointS(0, 0), 10, 10))
        onForm.WriteString(0, 0, New String("x"c, 65524))
        Assert.Throws(Of ArgumentOutOfRangeException)(Sub() onForm.WriteString(0, 0, New String("x"c, 65525)))
    End Sub

End Class
