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
    Sub StartDocument(ByVal doc As PSDocument, Optional ByVal orient As PSDocument.DocumentOrientation = PSDocument.DocumentOrientation.Portrait, Optional ByVal usePJL As Boolean = False)
        Using CloseTrialDialogWhenShown()
            doc.StartDoc(orient, usePJL)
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

    ''' <summary>The text between StartDoc's prolog end and the trailer: what the pages hold.</summary>
    Function PageBody(ByVal ps As String) As String
        Dim start As Integer = ps.IndexOf("%%Page: 1 1")
        Return ps.Substring(start, ps.IndexOf("%%Trailer") - start)
    End Function

End Module
