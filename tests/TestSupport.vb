<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Helpers shared by the tests. StartDoc shows the trial notice as a modal dialog; the tests
''' close it as a user would, by pressing its Close button from a Windows Forms timer that runs
''' on the test's own thread while the dialog's message loop is open.
''' </summary>
Module TestSupport

    ''' <summary>
    ''' Starts a timer that waits for the trial dialog, hands it to inspect (when given) and then
    ''' presses its Close button once.
    ''' </summary>
    Function CloseTrialDialogWhenShown(Optional ByVal inspect As Action(Of fReg) = Nothing) As Timer
        Dim t As New Timer With {.Interval = 50}
        AddHandler t.Tick, Sub()
                               Dim dialog As fReg = Application.OpenForms.OfType(Of fReg)().FirstOrDefault()
                               If dialog Is Nothing OrElse Not dialog.Visible Then Return
                               t.Stop()
                               If inspect IsNot Nothing Then inspect(dialog)
                               CType(dialog.Controls("btnClose"), Button).PerformClick()
                           End Sub
        t.Start()
        Return t
    End Function

    ''' <summary>A new document whose output file lies in a fresh temporary folder.</summary>
    Function NewDocument() As PSDocument
        Dim folder As String = Path.Combine(Path.GetTempPath(), "pswrite-" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(folder)
        Return New PSDocument(Path.Combine(folder, "out.ps"))
    End Function

    ''' <summary>Calls StartDoc with the given arguments and closes its trial dialog.</summary>
    Sub StartDocument(ByVal doc As PSDocument,
                      Optional ByVal orient As PSDocument.DocumentOrientation = PSDocument.DocumentOrientation.Portrait,
                      Optional ByVal usePJL As Boolean = False,
                      Optional ByVal pageSize As PSDocument.PaperSize = PSDocument.PaperSize.Letter,
                      Optional ByVal duplex As Boolean = False,
                      Optional ByVal numCopies As Integer = 1)
        Using CloseTrialDialogWhenShown()
            doc.StartDoc(orient, usePJL, "Test", pageSize, "Plain", duplex, duplex, numCopies)
        End Using
    End Sub

    ''' <summary>
    ''' Writes a one-page document: define runs before StartDoc, draw on the page. Returns the
    ''' file's text.
    ''' </summary>
    Function WriteOnePage(ByVal draw As Action(Of PSDocument), Optional ByVal define As Action(Of PSDocument) = Nothing) As String
        Dim doc As PSDocument = NewDocument()
        If define IsNot Nothing Then define(doc)
        StartDocument(doc)
        doc.StartPage()
        If draw IsNot Nothing Then draw(doc)
        doc.EndPage()
        doc.EndDoc()
        Return ReadPS(doc)
    End Function

    ''' <summary>The written file's text with every line ending made a plain line feed.</summary>
    Function ReadPS(ByVal doc As PSDocument) As String
        Return File.ReadAllText(doc.PSOutputFileName).Replace(vbCrLf, vbLf)
    End Function

    ''' <summary>
    ''' Renders a PostScript file with Ghostscript into 8-bit gray pages, fails on any PostScript
    ''' error, and returns each page as rows of gray values (0 black, 255 white).
    ''' </summary>
    Function RenderPages(ByVal psFile As String, ByVal resolution As Integer) As List(Of Byte()())
        Dim folder As String = Path.Combine(Path.GetTempPath(), "gs-" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(folder)
        Dim info As New Diagnostics.ProcessStartInfo("gs", String.Format("-q -dBATCH -dNOPAUSE -dSAFER -sDEVICE=pgmraw -r{0} -sOutputFile=""{1}"" ""{2}""", resolution, Path.Combine(folder, "page%03d.pgm"), psFile)) With {
            .UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}
        Using gs As Diagnostics.Process = Diagnostics.Process.Start(info)
            Dim errors As Threading.Tasks.Task(Of String) = gs.StandardError.ReadToEndAsync()
            Dim output As String = gs.StandardOutput.ReadToEnd() & errors.Result
            gs.WaitForExit()
            Assert.True(gs.ExitCode = 0 AndAlso Not output.Contains("Error"), output)
        End Using
        Dim pages As New List(Of Byte()())
        For Each pageFile As String In Directory.GetFiles(folder, "page*.pgm").OrderBy(Function(f) f)
            ' A raw PGM file: header lines with "P5", width, height and maximum value, between
            ' which # lines are comments, then the pixels.
            Dim data As Byte() = File.ReadAllBytes(pageFile)
            Dim tokens As New List(Of String), start As Integer = 0
            Do While tokens.Count < 4
                Dim lineEnd As Integer = Array.IndexOf(data, CByte(10), start)
                Dim line As String = Text.Encoding.ASCII.GetString(data, start, lineEnd - start)
                If Not line.StartsWith("#") Then tokens.AddRange(line.Split({" "c}, StringSplitOptions.RemoveEmptyEntries))
                start = lineEnd + 1
            Loop
            Dim width As Integer = CInt(tokens(1)), height As Integer = CInt(tokens(2))
            pages.Add(Enumerable.Range(0, height).Select(Function(y) data.Skip(start + y * width).Take(width).ToArray()).ToArray())
        Next
        Return pages
    End Function

    ''' <summary>The text between StartDoc's prolog end and the trailer: what the pages hold.</summary>
    Function PageBody(ByVal ps As String) As String
        Dim start As Integer = ps.IndexOf("%%Page: 1 1")
        Return ps.Substring(start, ps.IndexOf("%%Trailer") - start)
    End Function

End Module

''' <summary>
''' Runs a test under German formatting, whose decimal separator is a comma: every number that the
''' test expects with a point shows that the PostScript is the same under any culture.
''' </summary>
Public Class CommaDecimalsAttribute
    Inherits Sdk.BeforeAfterTestAttribute

    Private saved As Globalization.CultureInfo

    Public Overrides Sub Before(ByVal methodUnderTest As Reflection.MethodInfo)
        saved = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
    End Sub

    Public Overrides Sub After(ByVal methodUnderTest As Reflection.MethodInfo)
        Threading.Thread.CurrentThread.CurrentCulture = saved
    End Sub

End Class
