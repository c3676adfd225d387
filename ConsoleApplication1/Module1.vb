Imports System.Windows.Forms
Imports PSWriteNetLib

''' <summary>
''' Main runs in a fixed sequence: define fonts, the form and the pie chart style, then
''' StartDoc, four StartPage/EndPage pairs, EndDoc, and finally open the written file.
''' </summary>
Module Module1

    ''' <summary>
    ''' STAThread puts the main thread in a single-threaded apartment, which Windows Forms types
    ''' such as Application expect.
    ''' </summary>
    <STAThread()> _
    Sub Main()

        Console.WriteLine("Creating example PostScript page description. Please wait...")
        Console.WriteLine()
        Console.WriteLine("Look at UsePSWriteLib.ps file in a text editor to see the PostScript that was written.")
        Console.WriteLine()
        Console.WriteLine("If GhostView and GhostScript is installed, you can see your document onscreen.")

        ' x and y are a running text cursor in points, and y is mostly decreased because the
        ' PostScript origin is the bottom-left corner of the page.
        Dim x As Single
        Dim y As Single

        ' The output path must match the one passed to Process.Start at the end, or the viewer
        ' opens a stale or missing file.
        Dim MyDoc As New PSWriteNetLib.PSDocument(Application.StartupPath & "\UsePSWriteLib.ps")

        With MyDoc

            'Create font names...
            .DefineFont("header", "Helvetica-Bold")
            ' Reads tahoma.pfa from the startup folder; "norm" is the name every later
            ' WriteString uses to select this font, so the two strings must match.
            .DefineEmbeddedFont(Application.StartupPath & "\tahoma.pfa", "norm", "Tahoma")

            'Create form object example...

            'Name of form
            Dim PSF As PSWriteNetLib.PSForm
            ' The form is registered under the name "test", which WriteForm on page two uses
            ' to draw it. Its bounding box, 792 points high and 612 wide, is US Letter at 72
            ' points per inch.
            PSF = New PSWriteNetLib.PSForm(MyDoc, "test", New PSWriteNetLib.BoundingBox(New PointS(0, 0), 792, 612))
            With PSF

                .WriteString(80, 740, "Using A Cached PostScript Form Object", 18, "header")
                .WriteString(20, 700, "You can use a form object in PostScript that is a cached object. This saves memory in the", 10, "norm")
                ' These lines leave out the size and font arguments and use the shorter
                ' overload.
                .WriteString(20, 690, "PostScript interpreter, and file sizes are smaller and more efficient.")

                .WriteString(20, 670, "To create the text or graphics of the form, just call the methods on the form object just")
                .WriteString(20, 660, "like you would on the document itself. Form objects can also display the contents of")
                .WriteString(20, 650, "EPS files. Just pass in the file name and path of the EPS file you want the form to")
                .WriteString(20, 640, "display when you create the object.")

                .WriteString(20, 630, "EPS files overwrite the code in the raw PaintProc property of the document object and the graphics ")
                .WriteString(20, 620, "and string writing methods. You can't use both EPS and method calls on the same form object.")

                .WriteString(20, 600, "You can call the graphics methods to draw on the virtual form as well as write text.")
                .DrawCircle(New PointS(250, 565), 1.5F, 25, New PSWriteNetLib.PSColor(0, 0, 0), New PSWriteNetLib.PSColor(196, 124, 78))

                .WriteString(20, 497, "You can embed images in forms. Every time you call the form, the image will draw to. ")
                .WriteString(20, 487, "Hosting images in forms is more efficient than placing them in the document.")
                Dim PSImg1 As New PSWriteNetLib.PSImage(IO.Path.Combine(Application.StartupPath, "flowers.jpg"), "flowers")
                ' The image position is given in the form's own coordinates, inside the
                ' bounding box above.
                .WriteImage(PSImg1, New PSWriteNetLib.PointS(38, 25))

            End With

            ' The form goes into the document's PSForms collection before StartDoc, alongside
            ' the font and pie chart definitions.
            .PSForms.Add(PSF)


            'Create a pie chart style...
            Dim PC As PSWriteNetLib.PSDocument.PieChart
            ' PC is declared without New yet its fields are assigned, so PieChart is a
            ' structure. A class here would throw a NullReferenceException.
            PC.LabelFontName = "Helvetica"
            PC.LabelFontSz = 10
            PC.TitleFontName = "Helvetica-Bold"
            PC.TitleFontSz = 12
            PC.Title = "PSWriteNetLib Market Percentage"
            ' The style registered here is the one the later DrawPieChart call on page two
            ' relies on.
            .DefinePieChart(PC)


            'Start the document true value for Optimize means line wrap will be attempted
            'when strings hit page margins. False means that no string wrap will occur and
            'the string will write over the page margin when it wrtites the string.
            .StartDoc(PSDocument.DocumentOrientation.Portrait, True, "Using PSWriteLib", PSWriteNetLib.PSDocument.PaperSize.NONE, _
                      "Plain", True, True, 1, "(Generic PostScript Device) (0) 0")

            x = 210
            y = 760

            'Start a page. True value for SuppressShowpage means no showpage command will be issued
            .StartPage(True)

            'Simple strings to a page...

            .WriteString(x, y, "Using PSWrite Library", 18, "header")

            x = 50
            ' The heading sits at y 760, so the first body line lands at 730.
            y -= 30

            'Write normal text...
            .WriteString(x, y, "This is a sring of ordinary text. Each letter is drawn at its default width and height.", 10, "norm")

            'Write another text sample to the page
            y -= 20
            .WriteString(x, y, "This string of text is spaced wider than the text above.", 10, "norm", 1.6)

            'Write colored text to the page
            y -= 20

            ' Ink stays purple-blue until the ChangeInk call two lines down resets it to
            ' black; without that reset all later text would be colored. This long string is
            ' where the wrapping flag passed to StartDoc matters.
            .ChangeInk(New PSColor(&H53, &H25, &HA6))
            .WriteString(x, y, "This text is a purple-blue color. To change ink color, create a new PSColor object and pass it to the ChangeInk() method.")
            .ChangeInk(New PSColor(0, 0, 0))
            'Write vertical and horiz. spaced text to the page...
            y -= 20
            .WriteString(x, y, _
            "You can also add vertical spacing to the characters in strings. Look at the line below:", 10, _
            "norm")
            y -= 30
            .WriteString(x, y, "Asending", 10, "norm", 1.4, 1.4)

            'Draw Rectangles and circles...
            y -= 40
            .WriteString(x, y, "You can draw simple objects such as rectangles and circles.")
            ' Tracing y from 730 down by 20, 20, 20, 30, 40 and 20 puts the filled rectangle
            ' at 580, the outline one at 555 and the circles at 525.
            y -= 20
            'Creates a rectangle with 1 point linewidth and miter joint. Draw filled and outline.
            .DrawRectangle(New PointS(x, y), 200, 10, 1, PSDocument.LineJoin.Miter, 10, _
            New PSColor(0), New PSColor(&HBF))
            'Draw one not filled
            y -= 25
            ' This call is the same as the filled rectangle above but without the second
            ' color.
            .DrawRectangle(New PointS(x, y), 200, 10, 1, PSDocument.LineJoin.Miter, 10, _
            New PSColor(0))

            'Draw circles
            y -= 30
            ' The two circles are 40 points apart horizontally, at x 70 and 110.
            .DrawCircle(New PointS(x + 20, y), 2, 15, New PSColor(0, 0, 0), New PSColor(&H19, &HBB, &HFB))
            .DrawCircle(New PointS(x + 60, y), 2, 15, New PSColor(&HE3))
            'Being drawing solid and dashed lines
            y -= 40
            .WriteString(x, y, _
            "You can also draw lines from any point on the document to any other point.")
            y -= 11
            .WriteString(x, y, _
            "Lines are useful for creating statements and other documents. You can draw dashed and solid lines.")
            y -= 20
            'Draw solid line in black
            .DrawSolidLine(New PointS(10, y), New PointS(.PageWidth - 30, y), 4, PSDocument.LineCap.ProjectingSquare, _
            New PSColor(0, 0, 0))
            y -= 20
            'Draw dashed line
            .DrawDashedLine(New PointS(10, y), New PointS(.PageWidth - 30, y), 4, New PSColor(&HC6), 2, 4, 4)

            'Write some barcode to the page
            y -= 50
            .WriteString(x, y, _
            "You can easily create Postal Bar Codes if you know the 12 digits that make up the code:")

            ' The barcode baseline ends up at y 354 after the 50 and 30 point steps from the
            ' dashed line at 434.
            y -= 30
            'Write a Postal Bar Code with a height of 20 points. Once you know the 12 digits that make up
            'a postal bar code, you can pass them in and the line will be drawn for you.
            .WritePostNetBarCode(New PointS(x, y), 20, "123456789123")


            'We'll pass in a GIF from a file
            Dim PSImg As New PSImage(IO.Path.Combine(Application.StartupPath, "geek.gif"), "geek")

            'Pass a relative point to the document. WriteImage will determine how wide and high the 
            'image is and place it below the point. Note that the image is 72 DPI, so no
            'scaling routines are performed. Other DPI images call an automatic-scaling routine which
            'can address scaled drawn images in retail printers.
            .WriteImage(PSImg, New PointS(50, 233))

            'Use a matrix to create reverse text (mirror text)...

            'Note that using a matrix to scale or rotate text does not capture the original point size
            'for text, but width and height. So a 24 point string scaled down to 12 points will appear
            'as if drawn to be 12 points wide and high. So scaling text can make it look small or try to bleed
            'through characters. So for the normal string the point of origin for the string so you can
            'place a matrix written string onto the same place on the string.
            x = 147
            ' y is set to an absolute value here rather than stepped, so this block's place on
            ' the page does not depend on the cursor trail above.
            y = 304
            'Write normal text...
            .WriteString(x, y, "This is mirror text in 12 point tahoma.", 12, "norm")
            'Move down place one unit...
            y -= 1
            ' In six-number PostScript matrix form, 12 and -12 scale glyphs to 12 points and
            ' flip them vertically. The text hangs upside down below its baseline, which is
            ' why y was lowered one point from the normal copy.
            Dim ML As New TMatrix(12, 0, 0, -12, 0, 0)
            .WriteString(x, y, "This is mirror text in 12 point tahoma.", ML, "norm")
            .EndPage(True)

            'End page one
            'Start the second page...
            .StartPage(True)


            'Write a form to the page...
            .WriteForm("test")

            ' PieChartSlice is also a structure. New PieChartSlice(1) {} makes an array with
            ' upper bound 1, so it has exactly the two slots 0 and 1.
            Dim Slice1 As PSDocument.PieChartSlice
            Dim Slice2 As PSDocument.PieChartSlice
            Dim SliceArray As PSDocument.PieChartSlice() = New PSDocument.PieChartSlice(1) {}

            Slice1.Label = "85% PSWriteNetLib"
            Slice1.Percentage = 85.0
            ' The two percentages sum to 100, matching a full pie.
            Slice2.Percentage = 15.0
            Slice2.Label = "15% Other Tools"


            ' Assigning a structure copies it, so changing Slice1 or Slice2 after these lines
            ' would not change the array entries.
            SliceArray(0) = Slice1
            SliceArray(1) = Slice2

            'Draw the pie chart...
            .DrawPieChart(New PointS(440, 734), SliceArray, 50, False)

            ' y 775 sits above the form's heading at 740, so the two do not overlap.
            .WriteStringUL(32, 775, "You can underline text by calling WriteStringUL().", 11, "norm")

            .WriteStringCN(100, 734, "Text centered on a point. 100w 734h.", 10, "norm")

            .EndPage(True)

            'End the second page...
            'Start the third page...
            .StartPage(True)
            x = 135
            y = 700
            ' The heading uses its own x of 180 instead of the column cursor x.
            .WriteString(180, y, "Creating Right-Justified Text", 18, "header")

            ' The first currency row starts at y 600. Over 31 rows stepping 10 points, the
            ' last row prints at 300.
            y = 600

            'Write right-justified text. 

            'Right-justified text is written so that the last character of the string fits on the
            'next point to be written. In other words, you pass the last point that you want the 
            'string to be justified to. The string is justified --> to the left, not <-- to the right.

            Dim z As Single
            ' These are Single values: near 61123 a Single can only step in units of 2^-8,
            ' about 0.0039. Repeatedly adding 0.026F to a therefore rounds every time, and the
            ' printed cents may drift from exact arithmetic.
            Dim a As Single
            Dim b As Single
            Dim c As Integer

            z = 1123.25
            a = 61123.27
            b = 2136.56

            'Write three columns of 31 currency values to the page...

            'Currency is a format type as is "Number". They take a single value parameter object as their
            'representation for .ToString

            For c = 0 To 30

                ' WriteStringRJ ends each string at the given x, so the columns align on their
                ' right edges at 135, 235 and 335. ToString("C") formats with the current
                ' culture's currency symbol and decimals.
                .WriteStringRJ(x, y, z.ToString("C"), 10, "norm")

                ' z falls 1.25 per row, so the last row printed shows 1123.25 - 30 × 1.25 =
                ' 1085.75.
                z = z - 1.25

                .WriteStringRJ(x + 100, y, a.ToString("C"), 10, "norm")

                a = a + 0.026F

                .WriteStringRJ(x + 200, y, b.ToString("C"), 10, "norm")

                ' b falls 2.25 per row, so the last printed value is 2136.56 - 30 × 2.25 =
                ' 2069.06.
                b = b - 2.25

                y = y - 10

            Next

            .DrawRdRectangle(New PointS(380, 405), 50, 200, 2, 3, New PSColor(0))

            ' This call has the same position width, height and line setting as the rectangle
            ' above except for the fifth argument. It also adds a fill color.
            .DrawRdRectangle(New PointS(380, 200), 50, 200, 2, 10.5, New PSColor(0), New PSColor(&H42, &H84, &HB0))

            .EndPage(True)

            'End the third page and start the fourth page...
            .StartPage(True)

            ' The whole paragraph is passed as one concatenated string, and breaking it into
            ' lines is left to WriteParagraph.
            .WriteParagraph(50, 700, _
                "In every period there have been better or worse types employed in better or worse ways. " & _
                "The better types employed in better ways have been used by the educated printer acquainted " & _
                "with standards and history, directed by taste and a sense of the fitness of things, and facing " & _
                "the industrial conditions and the needs of his time. Such men have made of printing an art. " & _
                "The poorer types and methods have been employed by printers ignorant of standards and caring " & _
                "alone for commercial success. To these, printing has been simply a trade. The typography of a " & _
                "nation has been good or bad as one or other of these classes had the supremacy. And to-day any " & _
                "intelligent printer can educate his taste, so to choose types for his work and so to use them, " & _
                "that he will help printing to be an art rather than a trade. -Daniel Berkeley Updike.", _
            400, 13, "norm", 12)

            .EndPage(True)

            'End the document
            .EndDoc()

        End With

        ' Process.Start with a file path opens it with the program associated with the .ps
        ' extension. If no program is registered, the call throws.
        Process.Start(Application.StartupPath & "\UsePSWriteLib.ps")

    End Sub

End Module
