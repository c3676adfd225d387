''' <summary>
''' Runs the bundled example program under mono from the test output folder and checks the
''' PostScript file it writes. That one four-page document covers bar codes, embedded fonts, a
''' cached form, images, a pie chart and letter-spaced text. Finally the file is rendered to confirm
''' that it really has four pages.
''' </summary>
Public Class ExampleTests

    <Fact>
    Sub ExampleWritesItsFourPageDocument()
        ' The example runs as its users run it, from its own folder, which the build copies here.
        Dim folder As String = AppDomain.CurrentDomain.BaseDirectory
        Dim output As String = Path.Combine(folder, "UsePSWriteLib.ps")
        ' Deleting any earlier output ensures the checks read the file written by this run.
        File.Delete(output)
        Dim info As New Diagnostics.ProcessStartInfo("mono", "ConsoleApplication1.exe") With {
            .WorkingDirectory = folder, .UseShellExecute = False, .RedirectStandardError = True}
        ' MONO_IOMAP set to all lets mono resolve file paths that differ in case or separator from
        ' the files on disk.
        info.EnvironmentVariables("MONO_IOMAP") = "all"
        Using example As Diagnostics.Process = Diagnostics.Process.Start(info)
            ' Standard error is read asynchronously so that a full pipe cannot stall the program
            ' while the loop below waits on it.
            Dim errors As Threading.Tasks.Task(Of String) = example.StandardError.ReadToEndAsync()
            ' The user closes the trial dialog with Enter, its Close button being the default one.
            For attempt As Integer = 1 To 30
                ' Each second the program is still running, xdotool sends Return to the trial
                ' dialog, for up to 30 tries.
                If example.WaitForExit(1000) Then Exit For
                Dim key As New Diagnostics.ProcessStartInfo("xdotool", "search --onlyvisible --name ""Trial Version Only"" windowfocus key Return") With {.UseShellExecute = False}
                Diagnostics.Process.Start(key).WaitForExit()
            Next
            ' After the key presses, the program gets ten more seconds to exit.
            Assert.True(example.WaitForExit(10000))
            ' Mono cannot hand a document to a viewer: the final Process.Start throws there.
            Assert.True(example.ExitCode = 0 OrElse errors.Result.Contains("System.ComponentModel.Win32Exception"), errors.Result)
        End Using

        ' CRLF line ends are turned into LF so the assertions can use vbLf throughout.
        Dim ps As String = File.ReadAllText(output).Replace(vbCrLf, vbLf)
        Assert.Contains("%%Pages: 4" & vbLf & "%%EOF", ps)
        Assert.Contains("%%BeginResource: font USPSBarCode", ps)
        ' The Tahoma resource is built on Helvetica.
        Assert.Contains("%%BeginResource: font Tahoma" & vbLf & "/Helvetica findfont", ps)
        Assert.Contains("   /BBox [0 0 612 792]", ps)
        Assert.Contains("(Using A Cached PostScript Form Object) 80 740 /Helvetica-Bold 18 SF", ps)
        Assert.Contains("/flowersImageData", ps)
        Assert.Contains("/geekImageData", ps)
        Assert.Contains("%%BeginResource: procset piechart_ops 1.0 0", ps)
        Assert.Contains("1.6 0 (This string of text is spaced wider than the text above.) 50 710 /Tahoma 10 SFAJ", ps)
        ' Page 2 runs from its %%Page comment up to page 3's.
        Dim page2 As String = ps.Substring(ps.IndexOf("%%Page: 2 2"), ps.IndexOf("%%Page: 3 3") - ps.IndexOf("%%Page: 2 2"))
        Assert.Contains("test execform", page2)
        Assert.Contains("] 440 734 50 DrawPieChart", page2)
        Assert.Equal(4, RenderPages(output, 10).Count)
    End Sub

End Class
