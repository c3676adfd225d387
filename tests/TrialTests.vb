''' <summary>
''' Checks the trial notice that StartDoc shows and the marks it adds to pages. The first test reads
''' the dialog's controls from the timer callback while the modal dialog is still open, then checks
''' the state after Close is pressed; the second writes two pages and checks that each carries the
''' watermark block and a centred footer.
''' </summary>
Public Class TrialTests

    <Fact>
    Sub StartDocShowsTheTrialNoticeUntilItIsClosed()
        Dim shown As fReg = Nothing
        Dim logo As Drawing.Image = Nothing
        Dim info As String = "", website As Object = Nothing, report As Object = Nothing
        Dim doc As PSDocument = NewDocument()
        ' The callback copies the controls' values while the dialog is still shown, because the
        ' assertions run only after StartDoc returns.
        Using CloseTrialDialogWhenShown(Sub(dialog)
                                            shown = dialog
                                            logo = CType(dialog.Controls("picLogo"), PictureBox).Image
                                            info = dialog.Controls("lblInfo").Text
                                            website = CType(dialog.Controls("lnkFracturedWebsite"), LinkLabel).Links(0).LinkData
                                            report = CType(dialog.Controls("lnkIllegal"), LinkLabel).Links(0).LinkData
                                        End Sub)
            doc.StartDoc(PSDocument.DocumentOrientation.Portrait)
        End Using

        Assert.NotNull(shown)
        Assert.False(shown.Visible)
        Assert.Equal("WARNING: Trial Version Only - Do Not Redistribute", shown.Text)
        Assert.Equal(New Drawing.Size(160, 64), logo.Size)
        Assert.StartsWith("This software is using an unlicensed trial edition of PSWriteNetLib", info)
        Assert.Equal("www.brightline.example", website)
        Assert.Equal("mailto:help@brightline.example?Subject=Report Illegal Software", report)
        ' The header is complete before the dialog opens, and writing is allowed once it closes.
        Assert.True(doc.DocumentInProgress)
        doc.EndDoc()
    End Sub

    <Fact, CommaDecimals>
    Sub EveryPageCarriesTheWatermarkAndFooter()
        Dim doc As PSDocument = NewDocument()
        StartDocument(doc, pageSize:=PSDocument.PaperSize.A4)
        doc.StartPage()
        doc.EndPage()
        ' The footer x is half the page width: A4 is 595 points wide in portrait, giving 297.5,
        ' and 842 in landscape, giving 421.
        doc.StartPage(True, PSDocument.DocumentOrientation.Landscape)
        ' Only the first page's expected ending has restore before showpage; this page, ended with
        ' False, goes straight from %EndPage to showpage.
        doc.EndPage(False)
        doc.EndDoc()
        Dim pages() As String = PageBody(ReadPS(doc)).Split({"%%Page: "}, StringSplitOptions.RemoveEmptyEntries)

        Assert.Equal(2, pages.Length)
        For Each page As String In pages
            Assert.Contains("gsave" & vbLf & "/Helvetica-Bold 30 selectfont" & vbLf & "0.95 GR" & vbLf, page)
            Assert.Equal(5, page.Split({vbLf}, StringSplitOptions.None).Count(Function(l) l.EndsWith(" S") AndAlso l.StartsWith("(")))
        Next
        Assert.Contains("0.820 GR" & vbLf & "(www.contoso-software.example) 297.5 10 CS" & vbLf & "grestore" & vbLf & "%EndPage: 1" & vbLf & "restore" & vbLf & "showpage", pages(0))
        Assert.Contains("(www.contoso-software.example) 421 10 CS" & vbLf & "grestore" & vbLf & "%EndPage: 2" & vbLf & "showpage", pages(1))
    End Sub

End Class
